''' <summary>Alta de un cobro (pago / seña / a cuenta) para una factura.</summary>
Public Class FrmRegistrarCobro
    Inherits Form

    ''' <summary>
    ''' Set in Guardar once CobrosRepo.Registrar succeeds; callers can read it after the dialog
    ''' returns OK.
    ''' </summary>
    Public Property CobroId As Integer

    Private ReadOnly _f As Factura
    ''' <summary>
    ''' Outstanding balance read once in the constructor. It becomes both the default and the
    ''' maximum of numImporte.
    ''' </summary>
    Private ReadOnly _saldo As Decimal
    Private ReadOnly dtpFecha As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 130}
    Private ReadOnly numImporte As New NumericUpDown() With {.DecimalPlaces = 2, .Maximum = 999999999, .Width = 160,
                                                            .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right,
                                                            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)}
    Private ReadOnly cboForma As ComboBox = Ui.Combo(CobrosRepo.FormasPago())
    Private cboCuenta As ComboBox = Ui.Combo(CobrosRepo.OpcionesCuentas())
    Private ReadOnly txtBanco As New TextBox() With {.Width = 260}
    Private ReadOnly txtOperacion As New TextBox() With {.Width = 260}
    Private ReadOnly numCuotas As New NumericUpDown() With {.Minimum = 1, .Maximum = 48, .Value = 1, .Width = 70}
    Private ReadOnly txtObs As New TextBox() With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly chkEnviar As New CheckBox() With {.AutoSize = True}
    Private ReadOnly chkAbrir As New CheckBox() With {.Text = "Abrir el recibo al terminar", .AutoSize = True}
    ''' <summary>
    ''' Holds the installments control; SegunForma enables it only for CREDITO.
    ''' </summary>
    Private ReadOnly filaCuotas As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
    Private _tabla As TableLayoutPanel

    ''' <summary>
    ''' Throws before building any UI for credit notes or when the balance is at most 0.009 (under
    ''' one cent). For example, a balance of 0.005 counts as fully paid. The calling form catches
    ''' the exception and shows it.
    ''' </summary>
    Public Sub New(facturaId As Integer)
        _f = FacturasRepo.Obtener(facturaId)
        _saldo = CobrosRepo.Saldo(facturaId)
        If _f.EsNotaCredito Then Throw New Exception("Las notas de crédito no se cobran.")
        If _saldo <= 0.009D Then Throw New Exception("Esta factura ya está cobrada por completo.")

        Text = "Registrar cobro"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(900, 470)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.White

        ' ---- franja izquierda: a quién se le cobra y el saldo ----
        Dim franja As New Panel() With {.Dock = DockStyle.Left, .Width = 290, .BackColor = Color.FromArgb(242, 246, 251),
                                        .Padding = New Padding(20, 18, 16, 10)}
        Dim lblDatos As New Label() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.0F)}
        ' Amount already paid = total − current balance − credit notes. For example, total 1000,
        ' credit notes 200 and balance 300 give yaCobrado 500. The repository is queried again
        ' here rather than reusing _saldo.
        Dim yaCobrado As Decimal = _f.Total - CobrosRepo.Saldo(facturaId) - FacturasRepo.TotalAcreditado(facturaId)
        lblDatos.Text = Catalogos.NombreComprobante(_f.TipoCbte) & vbCrLf &
                        _f.NumeroFormateado & vbCrLf & vbCrLf &
                        _f.RazonSocial & vbCrLf & vbCrLf &
                        "Fecha: " & _f.Fecha.ToString("dd/MM/yyyy") & vbCrLf &
                        If(_f.FchVtoPago.HasValue, "Vencimiento: " & _f.FchVtoPago.Value.ToString("dd/MM/yyyy") & vbCrLf, "") & vbCrLf &
                        "Total: " & Ui.Moneda(_f.Total) & vbCrLf &
                        If(FacturasRepo.TotalAcreditado(facturaId) > 0D, "Notas de crédito: " & Ui.Moneda(FacturasRepo.TotalAcreditado(facturaId)) & vbCrLf, "") &
                        If(yaCobrado > 0D, "Ya cobrado: " & Ui.Moneda(yaCobrado) & vbCrLf, "")
        Dim lblSaldo = New Label() With {.Dock = DockStyle.Bottom, .Height = 60, .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold),
                                         .ForeColor = Ui.ColorAcento, .Text = "Saldo: " & Ui.Moneda(_saldo),
                                         .TextAlign = ContentAlignment.MiddleLeft}
        franja.Controls.Add(lblDatos)
        franja.Controls.Add(lblSaldo)

        _tabla = Ui.NuevaTabla()
        _tabla.Padding = New Padding(18, 14, 18, 6)
        dtpFecha.Value = Date.Today
        ' Value is set while Maximum is still 999999999, so it cannot exceed the limit. Maximum is
        ' then lowered to the balance, allowing partial payments but never more than what is owed.
        numImporte.Value = _saldo
        numImporte.Maximum = _saldo

        ' Each Fila call adds one row from 0: Fecha 0, Importe 1, Forma 2, Cuenta 3, Banco 4, Nº
        ' de operación 5. SegunForma relabels rows 3–5 by those indices, so inserting a row above
        ' them would relabel the wrong rows.
        Ui.Fila(_tabla, "Fecha de pago", dtpFecha)
        Ui.Fila(_tabla, "Importe", numImporte)
        Ui.Fila(_tabla, "Forma de pago", cboForma)
        Dim filaCuenta As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
        cboCuenta.Width = 260
        filaCuenta.Controls.Add(cboCuenta)
        filaCuenta.Controls.Add(Ui.Boton("Cuentas...", AddressOf EditarCuentas, 0))
        Ui.Fila(_tabla, "Cuenta", filaCuenta)
        Ui.Fila(_tabla, "Banco / tarjeta", txtBanco)
        Ui.Fila(_tabla, "Nº de operación", txtOperacion)
        filaCuotas.Controls.Add(numCuotas)
        Ui.Fila(_tabla, "Cuotas", filaCuotas)
        Ui.Fila(_tabla, "Observaciones", txtObs)
        ' The caption shows the customer's address, or notes that there is none. The address
        ' itself is reviewed in FrmConfirmacionPago.
        chkEnviar.Text = "Enviar confirmación de pago por mail" & If(String.IsNullOrWhiteSpace(_f.Email), " (el cliente no tiene email: lo podés escribir)", " a " & _f.Email) & " — se revisa antes de enviar"
        ' The default comes from the last saved choice, and is checked when the setting has never
        ' been stored ("1").
        chkEnviar.Checked = (Configuracion.Cargar().Obtener("ConfirmarPagoPorMail", "1") = "1")
        Ui.Fila(_tabla, "", chkEnviar)
        Ui.Fila(_tabla, "", chkAbrir)

        AddHandler cboForma.SelectedIndexChanged, Sub() SegunForma()

        Dim btnRegistrar = Ui.Boton("Registrar cobro", AddressOf Guardar, 150)
        btnRegistrar.BackColor = Ui.ColorAcento : btnRegistrar.ForeColor = Color.White
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        CancelButton = btnCancelar

        Dim barraBot = Ui.PanelBotones(btnCancelar, btnRegistrar)
        barraBot.BackColor = Color.FromArgb(242, 246, 251)
        Controls.Add(_tabla)
        Controls.Add(franja)
        Controls.Add(barraBot)

        ' Precargar con lo último usado.
        Dim cfg = Configuracion.Cargar()
        ' Preloads the last form of payment (TRANSFERENCIA if none was saved) and the last
        ' account. A non-numeric stored account leaves ult at 0. If no item matches, the first
        ' account is selected. SegunForma is then called explicitly so the labels match even if
        ' the selection did not fire the change event.
        Ui.SeleccionarCombo(cboForma, cfg.Obtener("UltimaFormaPago", "TRANSFERENCIA"))
        Dim ult As Integer
        Integer.TryParse(cfg.Obtener("UltimaCuentaCobro", "0"), ult)
        Ui.SeleccionarCombo(cboCuenta, ult)
        If cboCuenta.SelectedIndex < 0 Then cboCuenta.SelectedIndex = 0
        SegunForma()
    End Sub

    ' Adapta las etiquetas y los campos a la forma de pago elegida.
    Private Sub SegunForma()
        ' Defaults used for any form of payment not listed below.
        Dim etCuenta As String = "Cuenta de destino"
        Dim etBanco As String = "Banco / tarjeta"
        Dim etOp As String = "Nº de operación"
        Select Case CStr(Ui.ValorCombo(cboForma))
            Case "EFECTIVO"
                etCuenta = "Caja" : etOp = "Nº de comprobante"
            Case "TRANSFERENCIA"
                etCuenta = "Cuenta donde entró" : etBanco = "Banco de origen" : etOp = "Nº de transferencia"
            Case "DEPOSITO"
                etCuenta = "Cuenta donde se depositó" : etOp = "Nº de boleta"
            Case "DEBITO", "CREDITO"
                etCuenta = "Cuenta de acreditación" : etBanco = "Tarjeta (Visa, Master...)" : etOp = "Nº de cupón / lote"
            Case "MERCADOPAGO"
                etCuenta = "Cuenta" : etBanco = "Billetera" : etOp = "Nº de operación"
            Case "CHEQUE"
                etCuenta = "Cuenta donde se depositó" : etBanco = "Banco emisor" : etOp = "Nº de cheque"
        End Select
        CambiarEtiqueta(3, etCuenta)
        CambiarEtiqueta(4, etBanco)
        CambiarEtiqueta(5, etOp)
        ' Installments apply only to CREDITO, and the bank field is disabled for EFECTIVO. Guardar
        ' then stores an empty bank for cash payments.
        filaCuotas.Enabled = (CStr(Ui.ValorCombo(cboForma)) = "CREDITO")
        txtBanco.Enabled = (CStr(Ui.ValorCombo(cboForma)) <> "EFECTIVO")
    End Sub

    ''' <summary>
    ''' Changes the caption label in column 0 of the given row; a missing control is silently
    ''' skipped.
    ''' </summary>
    Private Sub CambiarEtiqueta(fila As Integer, texto As String)
        Dim ctl = _tabla.GetControlFromPosition(0, fila)
        If ctl IsNot Nothing Then ctl.Text = texto
    End Sub

    ''' <summary>
    ''' After the accounts dialog closes, the combo is rebuilt from a fresh query. DataSource is
    ''' cleared first because WinForms does not allow editing Items while the combo is bound. The
    ''' previous account is reselected; if it no longer exists, the last item is chosen.
    ''' </summary>
    Private Sub EditarCuentas()
        Using f As New FrmCuentasCobro()
            f.ShowDialog(Me)
        End Using
        Dim sel = Ui.ValorCombo(cboCuenta)
        cboCuenta.DataSource = Nothing : cboCuenta.Items.Clear()
        For Each o In CobrosRepo.OpcionesCuentas() : cboCuenta.Items.Add(o) : Next
        Ui.SeleccionarCombo(cboCuenta, sel)
        If cboCuenta.SelectedIndex < 0 Then cboCuenta.SelectedIndex = cboCuenta.Items.Count - 1
    End Sub

    Private Sub Guardar()
        Dim forma = CStr(Ui.ValorCombo(cboForma))
        ' An empty account selection becomes 0, which is stored as Nothing in CuentaId.
        Dim cuentaId As Integer = CInt(If(Ui.ValorCombo(cboCuenta), 0))
        Dim c As New Cobro() With {.FacturaId = _f.Id, .Fecha = dtpFecha.Value.Date, .Importe = numImporte.Value,
                                   .FormaPago = forma, .CuentaId = If(cuentaId <> 0, CType(cuentaId, Integer?), Nothing),
                                   .Banco = If(txtBanco.Enabled, txtBanco.Text.Trim(), ""), .NumeroOperacion = txtOperacion.Text.Trim(),
                                   .Cuotas = If(forma = "CREDITO", CType(numCuotas.Value, Integer?), Nothing), .Observaciones = txtObs.Text.Trim()}
        ' Checked before anything is saved, so a future date records nothing and leaves the dialog
        ' open.
        If c.Fecha > Date.Today Then Throw New Exception("La fecha de pago no puede ser posterior a hoy.")

        ' Last-used settings are saved only after the payment is registered, so a failed Registrar
        ' does not overwrite them.
        CobroId = CobrosRepo.Registrar(c)
        Dim cfg = Configuracion.Cargar()
        cfg.Establecer("UltimaFormaPago", forma)
        cfg.Establecer("UltimaCuentaCobro", cuentaId.ToString())
        cfg.Establecer("ConfirmarPagoPorMail", If(chkEnviar.Checked, "1", "0"))
        cfg.Guardar()

        If chkAbrir.Checked Then
            ' A failure to generate or open the receipt is swallowed, so a payment that is already
            ' recorded still finishes normally.
            Try
                Process.Start(CobranzaService.GenerarRecibo(CobroId))
            Catch
            End Try
        End If
        If chkEnviar.Checked Then
            ' Armamos la confirmación de pago: se muestra el mail para revisar / editar
            ' el destinatario antes de mandarlo.
            Using f As New FrmConfirmacionPago(CobroId)
                f.ShowDialog(Me)
            End Using
        Else
            ' The receipt number is zero-padded to eight digits; for example, 42 shows as
            ' "00000042".
            Ui.Info("Cobro registrado (recibo Nº " & CobrosRepo.Obtener(CobroId).ReciboNumero.ToString("00000000") & ").")
        End If
        ' Returning OK makes FrmCobranzas reload the grid and reselect the invoice.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
