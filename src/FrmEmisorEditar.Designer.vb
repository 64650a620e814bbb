Imports System.Windows.Forms

Partial Class FrmEmisorEditar
    Inherits Form

    Private ReadOnly txtCuit As New TextBox
    Private ReadOnly txtRazon As New TextBox
    Private ReadOnly txtDom As New TextBox
    Private ReadOnly cboCond As ComboBox = Ui.Combo(New List(Of Opcion) From {
        New Opcion("MONO", "Responsable Monotributo (Factura C)"),
        New Opcion("RI", "Responsable Inscripto (Factura A / B)"),
        New Opcion("EXENTO", "IVA Exento (Factura C)")})
    Private ReadOnly txtIibb As New TextBox
    Private ReadOnly txtInicio As New TextBox
    Private ReadOnly txtLogo As New TextBox
    Private ReadOnly numPv As New NumericUpDown With {.Minimum = 1, .Maximum = 99998, .Width = 100}
    Private ReadOnly rbCertPrincipal As New RadioButton With {.Text = "Usar el certificado del CUIT principal (servicio delegado en ARCA)", .AutoSize = True}
    Private ReadOnly rbCertPropio As New RadioButton With {.Text = "Certificado propio de este CUIT", .AutoSize = True}
    Private ReadOnly txtCert As New TextBox
    Private ReadOnly txtClave As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly dgvFantasia As New DataGridView With {.Dock = DockStyle.Fill}
End Class
