Partial Class FrmConfirmacionPago
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtPara As New TextBox
    Private ReadOnly txtAsunto As New TextBox
    Private ReadOnly txtCuerpo As New TextBox With {.Multiline = True, .Height = 210, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly chkRecibo As New CheckBox With {.AutoSize = True, .Checked = True}

End Class
