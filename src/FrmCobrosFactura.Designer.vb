Partial Class FrmCobrosFactura
    Inherits System.Windows.Forms.Form

    Private ReadOnly dgv As New DataGridView
    Private ReadOnly lblResumen As New Label With {
        .Dock = DockStyle.Top, .Height = 52, .Padding = New Padding(14, 8, 14, 0), .Font = New Font("Segoe UI", 10.5F)}

End Class
