Partial Class FrmConfiguracion
    Inherits System.Windows.Forms.Form

    Private ReadOnly dgvEmisores As New DataGridView With {.Dock = DockStyle.Fill}
    Private ReadOnly lblTitulo As New Label With {.Dock = DockStyle.Top, .Height = 58,
                                                  .Font = New Font("Segoe UI", 17.0!, FontStyle.Bold), .ForeColor = Ui.ColorAcento,
                                                  .TextAlign = ContentAlignment.BottomLeft, .Padding = New Padding(26, 0, 0, 6)}
    Private ReadOnly lblDescripcion As New Label With {.Dock = DockStyle.Top, .Height = 34, .ForeColor = Color.DimGray,
                                                       .Padding = New Padding(28, 2, 26, 0)}

End Class
