Partial Class FrmItemEditar
    Inherits Form

    Private ReadOnly txtDesc As New TextBox() With {.Multiline = True, .Height = 54}
    Private ReadOnly numCant As New NumericUpDown() With {.DecimalPlaces = 2, .Minimum = 0.01D,
                                                          .Maximum = 999999, .Value = 1D}
    Private ReadOnly numPrecio As New NumericUpDown() With {.DecimalPlaces = 2, .Minimum = 0,
                                                            .Maximum = 999999999D, .ThousandsSeparator = True}
    Private ReadOnly cbIva As ComboBox = Ui.Combo(Catalogos.Alicuotas())
    Private ReadOnly rbMensual As New RadioButton() With {.Text = "Mensual: se factura todos los meses", .AutoSize = True, .Checked = True}
    Private ReadOnly rbUnaVez As New RadioButton() With {.Text = "Solo en la próxima factura (después se borra)", .AutoSize = True}
    Private ReadOnly lblSubtotal As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}

End Class
