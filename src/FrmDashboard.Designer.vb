Partial Class FrmDashboard
    Inherits Form

    Private ReadOnly cboEmisor As ComboBox = Ui.Combo(EmisoresRepo.Opciones(True))
    Private ReadOnly cboAnio As New ComboBox With {
        .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90, .Font = New Font("Segoe UI", 10.5F)}
    Private ReadOnly grafMes As New GraficoBarras With {.Dock = DockStyle.Fill}
    Private ReadOnly grafAnio As New GraficoBarras With {.Dock = DockStyle.Fill, .Titulo = "Facturación por año"}
    Private ReadOnly grillaTop As New DataGridView With {.Dock = DockStyle.Fill}
    Private ReadOnly lblTop As New Label With {
        .Dock = DockStyle.Top, .Height = 30, .Font = New Font("Segoe UI", 11, FontStyle.Bold),
        .ForeColor = Color.FromArgb(11, 42, 91), .TextAlign = ContentAlignment.MiddleLeft}

End Class
