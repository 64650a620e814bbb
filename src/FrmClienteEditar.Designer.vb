Partial Class FrmClienteEditar
    Inherits Form

    Private ReadOnly txtRazon As New TextBox()
    Private ReadOnly cbTipoDoc As ComboBox = Ui.Combo(Catalogos.TiposDoc())
    Private ReadOnly txtNroDoc As New TextBox()
    Private ReadOnly cbCondIva As ComboBox = Ui.Combo(Catalogos.CondicionesIva())
    Private ReadOnly txtDomicilio As New TextBox()
    Private ReadOnly txtLocalidad As New TextBox()
    Private ReadOnly txtEmail As New TextBox()
    Private ReadOnly txtWhatsapp As New TextBox()
    Private ReadOnly txtObs As New TextBox() With {.Multiline = True, .Height = 60}
    Private ReadOnly cbFrecuencia As ComboBox = Ui.Combo(Catalogos.Frecuencias())
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 120}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 120}
    Private ReadOnly lblPeriodo As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray, .Margin = New Padding(10, 7, 3, 3)}
    'Se factura desde / nombre de fantasía
    Private ReadOnly cbEmisor As ComboBox = Ui.Combo(EmisoresRepo.Opciones(False))
    Private cbFantasia As ComboBox = Ui.Combo(New List(Of Opcion)())
    Private ReadOnly btnBuscar As New Button() With {.Text = "Buscar en ARCA", .Width = 130, .Dock = DockStyle.Right}
    Private ReadOnly lblArca As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray,
                                                  .Margin = New Padding(3, 0, 3, 3)}

End Class
