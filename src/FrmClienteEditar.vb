''' <summary>
''' Edits the Cliente passed to the constructor: the constructor fills the controls from it, and
''' Guardar validates the input, writes it back into that same object and saves it through
''' ClientesRepo. The selected emisor decides which fantasía options are offered. Changing desde or
''' the frecuencia proposes a new hasta and refreshes the label that shows the period after this
''' one. BuscarEnArca can fill razón social, domicilio, localidad and IVA condition from the ARCA
''' padrón. _cargando keeps the handlers from acting while the constructor loads values, and
''' _buscando prevents two lookups from overlapping.
''' </summary>
Public Class FrmClienteEditar

    Public ReadOnly Property Cliente As Cliente

    ''' <summary>
    ''' Stays True while the constructor loads values, so the Leave lookup and ProponerHasta do
    ''' nothing until the constructor clears it at the end.
    ''' </summary>
    Private _cargando As Boolean = True

    Public Sub New(c As Cliente)
        ' Guardar changes this same instance, so after the dialog returns OK the caller reads the
        ' edited data from Cliente.
        _Cliente = c
        ' An Id of 0 marks a client that has not been saved yet.
        Text = If(c.Id = 0, "Nuevo cliente", "Modificar cliente")
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(640, 652)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim pnlPeriodo As New FlowLayoutPanel() With {
            .AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        pnlPeriodo.Controls.Add(dtpDesde)
        pnlPeriodo.Controls.Add(New Label() With {.Text = "al", .AutoSize = True,
                                                   .Margin = New Padding(6, 7, 6, 3)})
        pnlPeriodo.Controls.Add(dtpHasta)

        'Número de documento, con botón para ir a buscarlo en ARCA
        Dim pnlDoc As New Panel() With {.Height = 26}
        txtNroDoc.Dock = DockStyle.Fill
        pnlDoc.Controls.Add(txtNroDoc)
        pnlDoc.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() BuscarEnArca(False)

        AddHandler txtNroDoc.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Stops the Enter keystroke from going on to the
                                              ' text box after it has started the lookup.
                                              e.SuppressKeyPress = True
                                              BuscarEnArca(False)
                                          End If
                                      End Sub
        AddHandler txtNroDoc.Leave, Sub()
                                        ' The automatic lookup runs only after loading, only while
                                        ' razón social is empty and only for type 80, the type
                                        ' Guardar checks as CUIT. It passes True so that problems
                                        ' show only in lblArca.
                                        If Not _cargando AndAlso txtRazon.Text.Trim() = "" _
                                           AndAlso CInt(Ui.ValorCombo(cbTipoDoc)) = 80 Then BuscarEnArca(True)
                                    End Sub

        Dim t = Ui.NuevaTabla()
        Ui.Fila(t, "Se le factura desde", cbEmisor)
        Ui.Fila(t, "Nombre de fantasía", cbFantasia)
        Ui.Fila(t, "Tipo de documento", cbTipoDoc)
        Ui.Fila(t, "Número (sin guiones) *", pnlDoc)
        ' The empty-caption row holds the lookup status written by BuscarEnArca.
        Ui.Fila(t, "", lblArca)
        Ui.Fila(t, "Razón social / Nombre *", txtRazon)
        Ui.Fila(t, "Condición frente al IVA", cbCondIva)
        Ui.Fila(t, "Domicilio", txtDomicilio)
        Ui.Fila(t, "Localidad", txtLocalidad)
        Ui.Fila(t, "Email (varios con ;)", txtEmail)
        Ui.Fila(t, "WhatsApp (área + número)", txtWhatsapp)
        Ui.Fila(t, "Observaciones", txtObs)
        Ui.Fila(t, "Frecuencia de facturación", cbFrecuencia)
        Ui.Fila(t, "Próximo período a facturar", pnlPeriodo)
        Ui.Fila(t, "", lblPeriodo)

        ' Guardar reports each validation failure by throwing an exception whose text is the
        ' message meant for the user.
        Dim btnGuardar = Ui.Boton("Guardar", AddressOf Guardar, 110)
        ' Cancel closes the dialog through DialogResult without writing anything into Cliente.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel}
        Controls.Add(t)
        Controls.Add(Ui.PanelBotones(btnCancelar, btnGuardar))
        CancelButton = btnCancelar

        'Empresa predeterminada: la del cliente o la principal
        Dim empId = c.EmisorId
        ' EmisorId 0 means no emisor is assigned, so the principal one is used. If there is none,
        ' the first item is chosen below.
        If empId = 0 Then
            Dim principal = EmisoresRepo.Principal()
            If principal IsNot Nothing Then empId = principal.Id
        End If
        Ui.SeleccionarCombo(cbEmisor, empId)
        If cbEmisor.SelectedIndex < 0 AndAlso cbEmisor.Items.Count > 0 Then cbEmisor.SelectedIndex = 0
        ' The fantasías are loaded before the handler is attached, so the client's stored
        ' FantasiaId is kept. After that, each change of emisor asks for option 0.
        CargarFantasias(c.FantasiaId)
        AddHandler cbEmisor.SelectedIndexChanged, Sub() CargarFantasias(0)

        'Cargar datos
        txtRazon.Text = c.RazonSocial
        Ui.SeleccionarCombo(cbTipoDoc, c.TipoDoc)
        ' A NroDoc of 0 is shown as an empty box rather than "0".
        txtNroDoc.Text = If(c.NroDoc = 0, "", c.NroDoc.ToString())
        Ui.SeleccionarCombo(cbCondIva, c.CondicionIva)
        txtDomicilio.Text = c.Domicilio
        txtLocalidad.Text = c.Localidad
        txtEmail.Text = c.Email
        txtWhatsapp.Text = c.Whatsapp
        txtObs.Text = c.Observaciones
        Ui.SeleccionarCombo(cbFrecuencia, c.Frecuencia)

        If c.ProximoDesde.HasValue Then
            dtpDesde.Value = c.ProximoDesde.Value
            ' When hasta is missing, it is desde plus the frecuencia in months, with a minimum of
            ' 1. For example, 15/03 with frecuencia 0 gives 15/04, and with 3 it gives 15/06.
            dtpHasta.Value = If(c.ProximoHasta.HasValue, c.ProximoHasta.Value,
                                c.ProximoDesde.Value.AddMonths(Math.Max(1, c.Frecuencia)))
        Else
            dtpDesde.Value = Date.Today
            dtpHasta.Value = Date.Today.AddMonths(Math.Max(1, c.Frecuencia))
        End If

        ' These handlers are attached only after the dates are loaded, so the stored hasta is not
        ' replaced by a proposed one.
        AddHandler dtpDesde.ValueChanged, Sub() ProponerHasta()
        AddHandler cbFrecuencia.SelectedIndexChanged, Sub() ProponerHasta()
        AddHandler dtpHasta.ValueChanged, Sub() MostrarSiguiente()
        _cargando = False
        ' Called directly because the ValueChanged handler did not exist while the dates were
        ' being set.
        MostrarSiguiente()
    End Sub

    Private Sub CargarFantasias(seleccionar As Integer)
        ' With no emisor selected, the options are requested for emisor 0.
        Dim empId = CInt(If(Ui.ValorCombo(cbEmisor), 0))
        cbFantasia.Items.Clear()
        For Each op In EmisoresRepo.OpcionesFantasia(empId)
            cbFantasia.Items.Add(op)
        Next
        Ui.SeleccionarCombo(cbFantasia, seleccionar)
        ' Falls back to the first option when the requested value is not in the list.
        If cbFantasia.SelectedIndex < 0 Then cbFantasia.SelectedIndex = 0
        ' The combo is enabled only when there is more than one option to choose from.
        cbFantasia.Enabled = cbFantasia.Items.Count > 1
    End Sub

    Private ReadOnly Property Meses As Integer
        Get
            ' The value of the frecuencia combo is read as a number of months.
            Return CInt(Ui.ValorCombo(cbFrecuencia))
        End Get
    End Property

    Private Sub ProponerHasta()
        If _cargando Then Exit Sub
        ' Whenever desde or frecuencia changes, any hasta the user typed is replaced. For example,
        ' desde 01/05 with 2 months gives 01/07.
        dtpHasta.Value = dtpDesde.Value.Date.AddMonths(Meses)
        ' Called directly because, if hasta already had the proposed value, its ValueChanged event
        ' does not fire.
        MostrarSiguiente()
    End Sub

    Private Sub MostrarSiguiente()
        ' The code uses sig(0) and sig(1) as the start and end of the following period.
        Dim sig = Cliente.SiguientePeriodo(dtpDesde.Value.Date, dtpHasta.Value.Date, Meses)
        lblPeriodo.Text = "Después de facturarlo, el siguiente será del " & sig(0).ToString("dd/MM/yyyy") _
            & " al " & sig(1).ToString("dd/MM/yyyy")
    End Sub

    Private Sub Guardar()
        If txtRazon.Text.Trim() = "" Then Throw New Exception("Ingresá la razón social.")

        Dim tipoDoc = CInt(Ui.ValorCombo(cbTipoDoc))
        Dim nro As Long = 0
        ' Dashes, dots and spaces are removed, so "20-12345678-9" parses as 20123456789.
        Dim nroTxt = txtNroDoc.Text.Replace("-", "").Replace(".", "").Replace(" ", "")
        ' For type 99 no number is required, and nro stays 0.
        If tipoDoc <> 99 Then
            If Not Long.TryParse(nroTxt, nro) OrElse nro <= 0 Then
                Throw New Exception("Número de documento inválido.")
            End If
            ' Types 80 and 86 must also pass the check-digit test in CuitValido.
            If (tipoDoc = 80 OrElse tipoDoc = 86) AndAlso Not Catalogos.CuitValido(nro) Then
                Throw New Exception("El CUIT/CUIL no es válido (dígito verificador).")
            End If
        End If

        ' Desde and hasta may be the same day. Only a hasta before desde is rejected.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Throw New Exception("El período es inválido: 'hasta' es anterior a 'desde'.")
        End If

        Dim iva = CInt(Ui.ValorCombo(cbCondIva))
        ' The question is skipped for condition 5 or type 80. If the user answers no, Guardar
        ' returns and the dialog stays open with nothing saved.
        If iva <> 5 AndAlso tipoDoc <> 80 Then
            If Not Ui.Confirmar("Para esa condición de IVA normalmente se usa CUIT. ¿Guardar igual?", "Confirmar") Then Exit Sub
        End If

        If cbEmisor.Items.Count = 0 Then
            Throw New Exception("Primero cargá tu CUIT en Configuración → Emisores (o con el asistente de ARCA).")
        End If
        Me.Cliente.EmisorId = CInt(If(Ui.ValorCombo(cbEmisor), 0))
        Me.Cliente.FantasiaId = CInt(If(Ui.ValorCombo(cbFantasia), 0))
        Me.Cliente.RazonSocial = txtRazon.Text.Trim()
        Me.Cliente.TipoDoc = tipoDoc
        Me.Cliente.NroDoc = nro
        Me.Cliente.CondicionIva = iva
        Me.Cliente.Domicilio = txtDomicilio.Text.Trim()
        Me.Cliente.Localidad = txtLocalidad.Text.Trim()
        Me.Cliente.Email = txtEmail.Text.Trim()
        Dim wa = txtWhatsapp.Text.Trim()
        ' An empty WhatsApp is accepted. A non-empty one is rejected when NormalizarNumero returns
        ' "", and the trimmed text as typed is what gets stored.
        If wa <> "" AndAlso WhatsappService.NormalizarNumero(wa) = "" Then
            Throw New Exception("El WhatsApp no parece válido. Cargalo con código de área y número, sin 0 ni 15 (ej. 11 5555 1234 o 351 555 1234).")
        End If
        Me.Cliente.Whatsapp = wa
        Me.Cliente.Observaciones = txtObs.Text.Trim()
        Me.Cliente.Frecuencia = Meses
        Me.Cliente.ProximoDesde = dtpDesde.Value.Date
        Me.Cliente.ProximoHasta = dtpHasta.Value.Date
        ClientesRepo.Guardar(Me.Cliente)
        ' Setting DialogResult to OK after saving tells the caller to reload the edited Cliente.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Set for the whole time a lookup is in progress, so a second click, Enter or Leave returns at
    ''' once.
    ''' </summary>
    Private _buscando As Boolean

    ''' <summary>Consulta el padrón de ARCA por CUIT y, una vez que el usuario confirma,
    ''' completa razón social, domicilio, localidad y condición frente al IVA. Se ejecuta en
    ''' un hilo aparte para no congelar la pantalla.</summary>
    Private Async Sub BuscarEnArca(automatico As Boolean)
        Dim cuit As Long
        Dim cfg As Configuracion
        If _buscando Then Exit Sub
        ' The number is cleaned the same way as in Guardar. An invalid CUIT is reported only when
        ' the user asked for the lookup.
        If Not Long.TryParse(txtNroDoc.Text.Replace("-", "").Replace(".", "").Replace(" ", ""), cuit) _
           OrElse Not Catalogos.CuitValido(cuit) Then
            If Not automatico Then Ui.Info("Ingresá un CUIT válido (11 dígitos, sin guiones).")
            Exit Sub
        End If
        Try
            cfg = Configuracion.Cargar()
        Catch ex As Exception
            If Not automatico Then Ui.MostrarError(ex)
            Exit Sub
        End Try
        ' The query needs the emisor's CUIT and a certificate path from the configuration.
        If cfg.CuitEmisor = 0 OrElse cfg.CertificadoPath = "" Then
            If Not automatico Then Ui.Info("Para consultar ARCA primero completá la configuración (CUIT y certificado).")
            Exit Sub
        End If

        ' The busy state set here is undone in Finally, whether the query succeeds or fails.
        _buscando = True
        btnBuscar.Enabled = False
        btnBuscar.Text = "Buscando..."
        lblArca.ForeColor = Color.DimGray
        lblArca.Text = "Consultando el padrón de ARCA..."
        UseWaitCursor = True

        Dim d As DatosPadron
        Try
            ' Task.Run moves the padrón query off the UI thread. Await then resumes on the UI
            ' thread, so the controls below are updated there.
            d = Await Task.Run(Function() New Padron(cfg).Consultar(cuit))
            ' No confirmation when razón social is still empty (an automatic lookup starts only
            ' then). Otherwise the user must accept the replacement.
            If txtRazon.Text.Trim() = "" OrElse
               Ui.Confirmar("Datos en ARCA:" & vbCrLf & vbCrLf & d.RazonSocial & vbCrLf &
                            d.Domicilio & vbCrLf & d.Localidad & vbCrLf & Catalogos.NombreCondicionIva(d.CondicionIva) & vbCrLf & vbCrLf &
                            "¿Reemplazar los datos cargados?", "Padrón ARCA") Then
                ' When the data is accepted, the type is set to 80 and the box is rewritten with
                ' the cleaned digits.
                Ui.SeleccionarCombo(cbTipoDoc, 80)
                txtNroDoc.Text = cuit.ToString()
                ' Empty fields from the padrón leave the typed values in place, while the IVA
                ' condition is always set from the padrón.
                If d.RazonSocial <> "" Then txtRazon.Text = d.RazonSocial
                If d.Domicilio <> "" Then txtDomicilio.Text = d.Domicilio
                If d.Localidad <> "" Then txtLocalidad.Text = d.Localidad
                Ui.SeleccionarCombo(cbCondIva, d.CondicionIva)
            End If
            'la condición frente al IVA no siempre viene del padrón (autónomos, por ej.)
            'y varía según cada cliente: se avisa si hay que revisarla
            lblArca.ForeColor = If(d.Avisos = "", Color.DarkGreen, Color.DarkOrange)
            ' Without warnings, the label turns green and reminds the user to check the IVA
            ' condition. Warnings turn it orange, with their line breaks joined by " | ".
            lblArca.Text = "Datos obtenidos de ARCA" & If(d.Avisos = "", " ✓  (revisá la condición de IVA)", "  ⚠ " & d.Avisos.Replace(vbCrLf, " | "))
        Catch ex As Exception
            lblArca.ForeColor = Color.DarkRed
            lblArca.Text = "No se pudo consultar ARCA. Podés cargar los datos a mano."
            ' A failed automatic lookup is shown only in lblArca.
            If Not automatico Then Ui.MostrarError(ex)
        Finally
            _buscando = False
            btnBuscar.Enabled = True
            btnBuscar.Text = "Buscar en ARCA"
            UseWaitCursor = False
        End Try
    End Sub

End Class
