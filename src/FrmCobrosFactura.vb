' Shows one invoice's total and outstanding balance above a grid of the payments recorded against
' it. From that grid the user can register a new payment, void one, open its receipt, or email a
' payment confirmation. Nuevo, Enviar and Anular each finish by calling Cargar, so the summary and
' grid are rebuilt from the repositories after every change. Each action that needs a row gets it
' through CobroSeleccionado, which throws when nothing is selected.
Partial Public Class FrmCobrosFactura
    Inherits Form

    Private ReadOnly _facturaId As Integer
    Sub New(facturaId As Integer)
        _facturaId = facturaId
        Text = "Cobros y recibos"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(980, 400)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        Ui.ConfigurarGrilla(dgv, True)
        AddHandler dgv.CellDoubleClick, Sub(s, e)
                                            ' The header row reports RowIndex -1 and is ignored.
                                            ' Going through Ejecutar means a missing selection or
                                            ' a failure while building the receipt is shown by
                                            ' Ui.MostrarError instead of escaping the event
                                            ' handler.
                                            If e.RowIndex >= 0 Then Ejecutar(AddressOf VerRecibo)
                                        End Sub

        Dim btnNuevo = Ui.Boton("Registrar cobro...", AddressOf Nuevo, 0)
        btnNuevo.BackColor = Ui.ColorAcento : btnNuevo.ForeColor = Color.White
        Dim btnCerrar = New Button With {.Text = "Cerrar", .Width = 110, .Height = 32,
                                         .DialogResult = DialogResult.OK, .Margin = New Padding(4)}
        ' Escape triggers the close button, which closes the form with DialogResult.OK.
        CancelButton = btnCerrar
        Controls.Add(dgv)
        Controls.Add(lblResumen)
        Controls.Add(Ui.PanelBotones({btnCerrar, Ui.Boton("Anular cobro", AddressOf Anular, 0),
                                      Ui.Boton("Enviar confirmación por mail...", AddressOf Enviar, 0),
                                      Ui.Boton("Ver recibo", AddressOf VerRecibo, 0), btnNuevo}))
        ' Called last, after dgv and lblResumen have been added to the form.
        Cargar()
    End Sub

    Private Sub Ejecutar(a As Action)
        Try
            a.Invoke()
        Catch ex As Exception
            Ui.MostrarError(ex)
        End Try
    End Sub

    Private Sub Cargar()
        Dim f As Factura = FacturasRepo.Obtener(_facturaId)
        Dim saldo As Decimal = CobrosRepo.Saldo(_facturaId)
        lblResumen.Text =
            Catalogos.NombreComprobante(f.TipoCbte) & " " & f.NumeroFormateado & "  ·  " & f.RazonSocial & vbCrLf &
            "Total " & Ui.Moneda(f.Total) & "   ·   " &
            If(saldo <= 0.009D, "COBRADA", "Saldo pendiente " & Ui.Moneda(saldo))
        lblResumen.ForeColor = If(saldo <= 0.009D, Color.FromArgb(20, 128, 74), Color.Black)

        dgv.DataSource = CobrosRepo.ListarDeFactura(_facturaId)
        ' Pads receipt numbers to eight digits, so 42 displays as 00000042. The Contains check
        ' skips formatting when the list has no such column.
        If dgv.Columns.Contains("Recibo") Then dgv.Columns("Recibo").DefaultCellStyle.Format = "00000000"
    End Sub

    Private Function CobroSeleccionado() As Integer
        Dim id = Ui.IdSeleccionado(dgv)
        ' An id of 0 means no row is selected. The message reaches the user as an error.
        If id = 0 Then Throw New Exception("Seleccioná un cobro.")
        Return id
    End Function

    Private Sub Nuevo()
        ' Reloads whatever the dialog result was, because the dialog may have saved a payment.
        Using f As New FrmRegistrarCobro(_facturaId) : f.ShowDialog(Me) : End Using
        Cargar()
    End Sub

    Private Sub VerRecibo()
        Process.Start(CobranzaService.GenerarRecibo(CobroSeleccionado()))
    End Sub

    Private Sub Enviar()
        Dim id = CobroSeleccionado()
        ' Voided payments cannot be confirmed by email.
        If CobrosRepo.Obtener(id).Anulado Then Throw New Exception("El cobro está anulado.")
        Using f As New FrmConfirmacionPago(id) : f.ShowDialog(Me) : End Using
        Cargar()
    End Sub

    Private Sub Anular()
        Dim id = CobroSeleccionado()
        Dim c As Cobro = CobrosRepo.Obtener(id)
        ' Voiding an already voided payment does nothing, with no message.
        If c.Anulado Then Return
        If Not Ui.Confirmar("¿Anular el cobro de " & Ui.Moneda(c.Importe) & " del " &
                            c.Fecha.ToString("dd/MM/yyyy") & " (recibo Nº " & c.ReciboNumero.ToString("00000000") & ")?" & vbCrLf & vbCrLf &
                            "La factura vuelve a quedar pendiente por ese importe. El número de recibo no se reutiliza.", "Confirmar") Then Return
        CobrosRepo.Anular(id)
        Cargar()
    End Sub

End Class
