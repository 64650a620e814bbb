Partial Class FrmCuentasCobro
    Inherits System.Windows.Forms.Form

    Private ReadOnly dgv As New DataGridView

End Class
