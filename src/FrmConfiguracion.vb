''' <summary>
''' Builds the settings dialog as a navigation column of section titles beside a content area that
''' shows one page per section. Secciones describes each page as a list of fields, action buttons or
''' a custom builder, and ArmarSeccion turns those descriptions into controls. Every editable field
''' is registered in _controles under its configuration key, so Volcar can copy all edits into the
''' shared _cfg object before saving, testing or opening the certificate wizard. The emitter page is
''' a grid filled from EmisoresRepo rather than from _cfg; it is edited through separate dialogs and
''' reloaded after each change. _cfg is re-read after the wizard runs, because the wizard writes its
''' own values to the stored configuration.
''' </summary>
Public Class FrmConfiguracion

    ''' <summary>
    ''' In-memory configuration that every editor reads from when the pages are built and that
    ''' Volcar writes back into. It is replaced after the wizard runs, so anything holding the old
    ''' instance would save stale values.
    ''' </summary>
    Private _cfg As Configuracion = Configuracion.Cargar()
    ''' <summary>
    ''' Maps each configuration key to the control that edits it: a ComboBox for "combo" fields and
    ''' a TextBox for all others. For "archivo" and "carpeta" fields this is the inner TextBox, not
    ''' its wrapper panel. Note rows use the empty key and are never added.
    ''' </summary>
    Private ReadOnly _controles As New Dictionary(Of String, Control)
    ''' <summary>
    ''' Navigation labels and content panels are parallel lists: index k in both belongs to the k-th
    ''' section returned by Secciones, which Mostrar relies on.
    ''' </summary>
    Private ReadOnly _etiquetas As New List(Of Label)
    Private ReadOnly _paneles As New List(Of Panel)

    ''' <summary>
    ''' Keys that ActualizarModoMail enables only while the send mode is "SMTP". They must match the
    ''' Clave values used in the Correo section.
    ''' </summary>
    Private Shared ReadOnly ClavesSmtp As String() = {"SmtpHost", "SmtpPort", "SmtpSsl", "SmtpUsuario", "SmtpPassword", "MailRemitente"}

    ''' <summary>
    ''' Declarative description of one row. Tipo selects the editor ("combo", "archivo", "carpeta",
    ''' "clave", "multilinea", "nota", or a plain text box for anything else). Opciones only matters
    ''' for combos and Filtro only for file pickers.
    ''' </summary>
    Private Class Campo
        Public Clave As String
        Public Etiqueta As String
        Public Tipo As String
        Public Opciones As List(Of Opcion)
        Public Filtro As String
    End Class

    ''' <summary>
    ''' One settings page. When Personalizado is set, Campos and Botones are ignored and the page is
    ''' whatever that function builds.
    ''' </summary>
    Private Class Seccion
        Public Titulo As String
        Public Descripcion As String
        Public Campos As List(Of Campo)
        Public Botones As List(Of Tuple(Of String, Action))
        Public Personalizado As Func(Of Control)
    End Class

    ''' <summary>
    ''' Shorthand for building a Campo. Tipo defaults to "texto", which falls into the plain
    ''' text-box branch of ArmarSeccion.
    ''' </summary>
    Private Shared Function C(clave As String, etiqueta As String, Optional tipo As String = "texto",
                              Optional opciones As List(Of Opcion) = Nothing, Optional filtro As String = "") As Campo
        Return New Campo With {.Clave = clave, .Etiqueta = etiqueta, .Tipo = tipo, .Opciones = opciones, .Filtro = filtro}
    End Function

    ''' <summary>
    ''' Returns a fresh list each time it is called. The constructor uses it to build labels and
    ''' pages, and Mostrar calls it again only to read titles and descriptions, so the order of the
    ''' entries must stay fixed.
    ''' </summary>
    Private Function Secciones() As List(Of Seccion)
        Return New List(Of Seccion) From {
            New Seccion With {.Titulo = "Emisores (CUIT)", .Descripcion = "Los CUIT desde los que facturás, cada uno con su certificado, punto de venta y nombres de fantasía.",
                              .Personalizado = AddressOf ArmarEmisores},
            New Seccion With {.Titulo = "Facturas y PDF", .Descripcion = "Cómo se arman los comprobantes y dónde se guardan los PDF.",
                              .Campos = New List(Of Campo) From {
                                  C("Concepto", "Concepto", "combo",
                                    New List(Of Opcion) From {New Opcion("2", "Servicios"), New Opcion("1", "Productos"), New Opcion("3", "Productos y Servicios")}),
                                  C("DiasVtoPago", "Días para vencimiento de pago"),
                                  C("CondicionVenta", "Condición de venta (texto del PDF)"),
                                  C("CarpetaPdf", "Carpeta donde guardar los PDF", "carpeta"),
                                  C("", "El logo se carga en cada emisor o en cada nombre de fantasía (Emisores).", "nota")}},
            New Seccion With {.Titulo = "Conexión con ARCA", .Descripcion = "Ambiente de ARCA. El certificado y el punto de venta se cargan en cada emisor (CUIT).",
                              .Campos = New List(Of Campo) From {
                                  C("Produccion", "Ambiente", "combo",
                                    New List(Of Opcion) From {New Opcion("1", "PRODUCCIÓN"), New Opcion("0", "Homologación (pruebas)")}),
                                  C("", "El asistente genera el certificado, te explica cómo crear el alias, vincular los servicios y dar de alta el punto de venta, y deja todo configurado. Se abre para el CUIT principal; para otro CUIT, usalo desde Emisores.", "nota")},
                              .Botones = New List(Of Tuple(Of String, Action)) From {
                                  Tuple.Create("Asistente de certificado ARCA", CType(AddressOf AbrirAsistente, Action)),
                                  Tuple.Create("Probar conexión con ARCA", CType(AddressOf ProbarArca, Action))}},
            New Seccion With {.Titulo = "Correo", .Descripcion = "Cómo se envían las facturas por mail.",
                              .Campos = New List(Of Campo) From {
                                  C("MailModo", "Enviar por", "combo",
                                    New List(Of Opcion) From {New Opcion("PELBENIA", "Servidor PelbeNia (no hay que configurar nada)"),
                                                              New Opcion("SMTP", "Servidor SMTP personalizado")}),
                                  C("MailResponderA", "Tu email (para respuestas)"),
                                  C("", "Con el Servidor PelbeNia los mails salen de una casilla de PelbeNia con el nombre de tu empresa, y cuando un cliente responde, la respuesta te llega a tu email. Necesita internet.", "nota"),
                                  C("", "SERVIDOR SMTP PERSONALIZADO", "nota"),
                                  C("SmtpHost", "Servidor SMTP"),
                                  C("SmtpPort", "Puerto"),
                                  C("SmtpSsl", "SSL / TLS", "combo",
                                    New List(Of Opcion) From {New Opcion("1", "Sí"), New Opcion("0", "No")}),
                                  C("SmtpUsuario", "Usuario"),
                                  C("SmtpPassword", "Contraseña", "clave"),
                                  C("MailRemitente", "Email remitente"),
                                  C("", "Gmail: smtp.gmail.com, puerto 587, SSL Sí, con una ""contraseña de aplicación"". Outlook/Hotmail ya no permite usuario y contraseña por SMTP.", "nota")},
                              .Botones = New List(Of Tuple(Of String, Action)) From {
                                  Tuple.Create("Enviar mail de prueba", CType(AddressOf ProbarMail, Action))}},
            New Seccion With {.Titulo = "Texto del mail", .Descripcion = "Asunto y mensaje que se proponen al enviar cada factura (se pueden cambiar antes de enviar).",
                              .Campos = New List(Of Campo) From {
                                  C("MailAsunto", "Asunto"),
                                  C("MailCuerpo", "Texto del mail", "multilinea"),
                                  C("", "Variables: {cliente} {comprobante} {periodo} {total} {vencimiento} {cae} {empresa}" & vbCrLf & "{empresa} es el nombre de fantasía con el que se factura al cliente (o la razón social).", "nota"),
                                  C("", "Al final de cada mail se agrega: ""Factura generada por PelbeNia - www.facturador.example""", "nota"),
                                  C("", "Cada factura y nota de crédito enviada por mail lleva una copia oculta (CCO) a facturacion@facturador.example.", "nota")}},
            New Seccion With {.Titulo = "WhatsApp", .Descripcion = "Enviar la factura por WhatsApp: se abre el chat del cliente con el mensaje y el PDF listo para pegar.",
                              .Campos = New List(Of Campo) From {
                                  C("WhatsappModo", "Abrir con", "combo",
                                    New List(Of Opcion) From {New Opcion("DESKTOP", "Aplicación WhatsApp de escritorio (recomendado)"),
                                                              New Opcion("WEB", "WhatsApp Web (en el navegador)")}),
                                  C("WhatsappMensaje", "Mensaje", "multilinea"),
                                  C("", "Variables: {cliente} {comprobante} {periodo} {total} {vencimiento} {cae} {empresa}", "nota"),
                                  C("", "Cómo funciona: en Comprobantes emitidos elegís las facturas y apretás ""WhatsApp..."". PelbeNia abre el chat del cliente con el mensaje ya escrito y deja el PDF copiado: lo pegás con Ctrl+V (o arrastrás la ficha del PDF) y apretás Enviar. No usa la API de Meta ni tiene costo; se envía desde tu propio WhatsApp.", "nota"),
                                  C("", "El número se carga en cada cliente: código de área + número, sin 0 ni 15 (ej. 11 5555 1234).", "nota")}},
            New Seccion With {.Titulo = "Cobranzas y recibos", .Descripcion = "Opcional: registrar los pagos, confirmar por mail que se acreditó el dinero y enviar recibos.",
                              .Campos = New List(Of Campo) From {
                                  C("UsarCobranzas", "Control de cobranzas", "combo",
                                    New List(Of Opcion) From {New Opcion("0", "No lo uso (solo facturo)"),
                                                              New Opcion("1", "Sí: registrar pagos y enviar recibos")}),
                                  C("", "Si lo activás, aparece ""Cobranzas"" en el menú principal para registrar los pagos de cada factura, ver qué falta cobrar y enviar recibos. Si no lo usás, PelbeNia sigue funcionando igual, solo para facturar.", "nota"),
                                  C("MailReciboAsunto", "Asunto de la confirmación de pago"),
                                  C("MailReciboCuerpo", "Texto de la confirmación de pago", "multilinea"),
                                  C("", "Variables: {cliente} {comprobante} {importe} {fecha} {forma} {cuenta} {operacion} {saldo} {recibo} {adjunto} {empresa}" & vbCrLf & "{adjunto} se reemplaza por ""Te adjuntamos el recibo Nº ..."" cuando va el PDF.", "nota"),
                                  C("", "El recibo es una constancia de pago (no es un comprobante fiscal): el comprobante ante ARCA es la factura.", "nota")},
                              .Botones = New List(Of Tuple(Of String, Action)) From {
                                  Tuple.Create("Cuentas de cobro (bancos, billeteras)...",
                                               CType(Sub()
                                                         ' The payment-accounts dialog is modal and disposed
                                                         ' when closed. Nothing on this form is refreshed
                                                         ' afterwards.
                                                         Using f As New FrmCuentasCobro
                                                             f.ShowDialog(Me)
                                                         End Using
                                                     End Sub, Action))}}}
    End Function

    Public Sub New()
        Text = "Configuración"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(1060, 600)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White

        ' Each Seccion in this list is turned into one navigation label and one hidden page by the
        ' loop below.
        Dim lista = Secciones()

        ' Columna de navegación (títulos de las secciones).
        Dim colNav As New FlowLayoutPanel With {
            .Dock = DockStyle.Left,
            .Width = 250,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .BackColor = Color.FromArgb(11, 42, 91),
            .Padding = New Padding(18, 22, 10, 10)
        }
        colNav.Controls.Add(New Label With {.Text = "Configuración", .AutoSize = True, .ForeColor = Color.White,
                                             .Font = New Font("Segoe UI", 12.0!, FontStyle.Bold),
                                             .Margin = New Padding(3, 0, 3, 18)})

        ' Panel de contenido (aquí va la sección seleccionada).
        Dim panelContenido As New Panel With {.Dock = DockStyle.Fill}

        ' Builds the navigation label and the page for section i together, keeping _etiquetas and
        ' _paneles index-aligned.
        For i As Integer = 0 To lista.Count - 1
            ' A VB For loop shares a single control variable across iterations, so the lambda
            ' below would see the final value of i. Copying it into idx gives each label its own
            ' index.
            Dim idx = i
            Dim lbl As New Label With {
                .Text = lista(i).Titulo, .AutoSize = False, .Width = 215, .Height = 40,
                .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0),
                .Cursor = Cursors.Hand, .Font = New Font("Segoe UI", 10.5!),
                .Margin = New Padding(0, 2, 0, 2)}
            ' Clicking a label shows the section at the same index.
            AddHandler lbl.Click, Sub() Mostrar(idx)
            _etiquetas.Add(lbl)
            colNav.Controls.Add(lbl)

            ' All pages are built up front and stacked in the same container. Only visibility
            ' changes when the user switches section, so values typed on other pages are kept.
            Dim pnl = ArmarSeccion(lista(i))
            pnl.Visible = False
            _paneles.Add(pnl)
            panelContenido.Controls.Add(pnl)
        Next

        Dim derecha As New Panel With {.Dock = DockStyle.Fill}
        derecha.Controls.Add(panelContenido)
        ' The title and description labels are shared by all pages and are filled in by Mostrar.
        derecha.Controls.Add(lblDescripcion)
        derecha.Controls.Add(lblTitulo)

        ' Guardar saves without closing the dialog. The Close button is the only way out.
        Dim btnGuardar = Ui.Boton("Guardar", AddressOf Guardar, 120)
        btnGuardar.BackColor = Ui.ColorAcento
        btnGuardar.ForeColor = Color.White
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 110, .Height = 32,
                                          .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        ' Setting DialogResult together with CancelButton lets Esc or Close dismiss the dialog
        ' without saving.
        CancelButton = btnCerrar
        Dim barraBotones = Ui.PanelBotones(btnCerrar, btnGuardar)
        barraBotones.BackColor = Color.FromArgb(242, 246, 251)

        ' The Fill panel is added first so it takes only the space left by colNav and barraBotones,
        ' which are added after it.
        Controls.Add(derecha)
        Controls.Add(colNav)
        Controls.Add(barraBotones)

        ' Runs after every page exists, so the SMTP controls and the MailModo combo are already
        ' registered in _controles.
        ActualizarModoMail()
        ' Starts on the first section, which the constructor builds as the emitter grid.
        Mostrar(0)
    End Sub

    ''' <summary>
    ''' Highlights label i and shows only panel i. i must be a valid index into both lists.
    ''' </summary>
    Private Sub Mostrar(i As Integer)
        ' A freshly built list is used only for its titles and descriptions, which match the one
        ' used in the constructor. Personalizado is not called here, so the emitter page is not
        ' rebuilt.
        Dim lista = Secciones()
        For k As Integer = 0 To _etiquetas.Count - 1
            Dim sel = (k = i)
            _etiquetas(k).BackColor = If(sel, Color.FromArgb(21, 101, 216), Color.Transparent)
            _etiquetas(k).ForeColor = If(sel, Color.White, Color.FromArgb(169, 195, 234))
            _etiquetas(k).Font = New Font("Segoe UI", 10.5!, If(sel, FontStyle.Bold, FontStyle.Regular))
            _paneles(k).Visible = sel
        Next
        lblTitulo.Text = lista(i).Titulo
        lblDescripcion.Text = lista(i).Descripcion
    End Sub

    ' Los datos del servidor SMTP solo se pueden editar cuando se envía por un servidor SMTP personalizado.
    Private Sub ActualizarModoMail()
        ' Also wired to the combo's SelectedIndexChanged. Until ArmarSeccion has created the
        ' combo, it returns without doing anything.
        Dim cbo = TryCast(If(_controles.ContainsKey("MailModo"), _controles("MailModo"), Nothing), ComboBox)
        If cbo Is Nothing Then Return
        ' Compares the stored option value, not the visible text. Selecting "PELBENIA" therefore
        ' disables every key in ClavesSmtp.
        Dim smtp = (CStr(Ui.ValorCombo(cbo)) = "SMTP")
        For Each clave In ClavesSmtp
            If _controles.ContainsKey(clave) Then
                Dim ctrl = _controles(clave)
                ctrl.Enabled = smtp
                ' Wrapper panels, such as the ones used for file and folder editors, are toggled
                ' together with their control. A TableLayoutPanel parent is left alone, so the
                ' other rows of the same table stay enabled.
                If ctrl.Parent IsNot Nothing AndAlso TypeOf ctrl.Parent Is Panel AndAlso Not TypeOf ctrl.Parent Is TableLayoutPanel Then
                    ctrl.Parent.Enabled = smtp
                End If
            End If
        Next
    End Sub

    ' Cada sección es una página: arriba lo personalizado/campos y, al final, los botones de acción.
    Private Function ArmarSeccion(s As Seccion) As Panel
        ' AutoScroll lets long field lists scroll inside the fixed-size dialog.
        Dim panel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(16, 4, 26, 10)}
        If s.Personalizado IsNot Nothing Then
            ' The custom control, the emitter grid, manages its own layout, so the page itself
            ' does not scroll.
            panel.AutoScroll = False
            panel.Controls.Add(s.Personalizado())
            Return panel
        End If
        ' Uses two columns: a fixed 250-pixel label column, and an editor column that takes the
        ' remaining width.
        Dim tbl As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(0)}
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 250.0))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0))

        For Each c As Campo In s.Campos
            ' Notes have no key and no editor. Each one gets its own auto-sized row spanning both
            ' columns, and wraps at 700 pixels.
            If c.Tipo = "nota" Then
                ' Reads the current row count before incrementing it, so the note lands in the
                ' newly added row.
                Dim fila = tbl.RowCount
                tbl.RowCount += 1
                tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                Dim nota As New Label With {.Text = c.Etiqueta, .AutoSize = True, .MaximumSize = New Size(700, 0),
                                            .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 9.0!, FontStyle.Italic),
                                            .Margin = New Padding(3, 10, 3, 4)}
                tbl.Controls.Add(nota, 0, fila)
                tbl.SetColumnSpan(nota, 2)
                Continue For
            End If
            ' The mail mode is resolved through MailService.ModoEnvio rather than read raw, so the
            ' combo shows the effective mode even when the key itself is empty.
            Dim val = If(c.Clave = "MailModo", MailService.ModoEnvio(_cfg), _cfg.Obtener(c.Clave, ""))
            ' An empty value is replaced with a default only for these keys. An empty
            ' UsarCobranzas becomes "0" so the combo selects "No lo uso". Every other key keeps
            ' its stored text, which may be empty.
            If c.Clave = "UsarCobranzas" AndAlso val = "" Then val = "0"
            ' Un mensaje vacío (primera entrada) arranca con una propuesta que se puede cambiar.
            If c.Clave = "MailReciboAsunto" AndAlso val = "" Then val = CobranzaService.AsuntoReciboDefecto
            If c.Clave = "MailReciboCuerpo" AndAlso val = "" Then val = CobranzaService.CuerpoReciboDefecto
            ' WhatsApp mode defaults to the desktop app when nothing is stored.
            If c.Clave = "WhatsappModo" AndAlso val = "" Then val = "DESKTOP"
            If c.Clave = "WhatsappMensaje" AndAlso val = "" Then val = WhatsappService.MensajeDefecto
            Select Case c.Tipo
                Case "combo"
                    ' Ui.SeleccionarCombo picks the option whose value equals val. Registering the
                    ' combo under its key lets Volcar read its value back later.
                    Dim cbo = Ui.Combo(c.Opciones)
                    Ui.SeleccionarCombo(cbo, val)
                    _controles(c.Clave) = cbo
                    ' Only the mail-mode combo triggers re-enabling of the SMTP fields when its
                    ' selection changes.
                    If c.Clave = "MailModo" Then AddHandler cbo.SelectedIndexChanged, AddressOf ActualizarModoMail
                    Ui.Fila(tbl, c.Etiqueta, cbo)
                Case "archivo", "carpeta"
                    ' The text box fills the wrapper panel and the "..." button docks to its
                    ' right.
                    Dim txtRuta = New TextBox With {.Text = val, .Dock = DockStyle.Fill}
                    Dim btn As New Button With {.Text = "...", .Width = 34, .Dock = DockStyle.Right}
                    Dim cont As New Panel With {.Height = 26}
                    cont.Controls.Add(txtRuta)
                    cont.Controls.Add(btn)
                    Dim esCarpeta = (c.Tipo = "carpeta")
                    ' Copied into locals declared inside the loop so that each row's click handler
                    ' keeps its own box, kind and filter.
                    Dim filtro = c.Filtro
                    AddHandler btn.Click, Sub() Examinar(txtRuta, esCarpeta, filtro)
                    ' The TextBox, not the wrapper panel, is registered, so Volcar reads the path
                    ' text directly.
                    _controles(c.Clave) = txtRuta
                    Ui.Fila(tbl, c.Etiqueta, cont)
                Case Else
                    Dim tb As New TextBox With {.Text = val}
                    ' "clave" masks the input. Volcar still saves the real text.
                    If c.Tipo = "clave" Then tb.UseSystemPasswordChar = True
                    If c.Tipo = "multilinea" Then
                        tb.Multiline = True
                        tb.Height = 200
                        tb.ScrollBars = ScrollBars.Vertical
                    End If
                    _controles(c.Clave) = tb
                    Ui.Fila(tbl, c.Etiqueta, tb)
            End Select
        Next

        ' Sections without action buttons get no button strip at all.
        If s.Botones IsNot Nothing AndAlso s.Botones.Count > 0 Then
            Dim fp As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = False, .Padding = New Padding(0, 12, 0, 0)}
            For Each b In s.Botones
                fp.Controls.Add(Ui.Boton(b.Item1, b.Item2, 0))
            Next
            ' The first button of each section gets the accent colour. For the ARCA section that
            ' is the certificate wizard, and for Correo the test-mail button.
            fp.Controls(0).BackColor = Ui.ColorAcento
            fp.Controls(0).ForeColor = Color.White
            panel.Controls.Add(fp)
        End If

        ' Added after the button strip. Since both are docked to the top and the last-added
        ' control is docked first, the field table sits above the buttons.
        panel.Controls.Add(tbl)
        Return panel
    End Function

    ' Grilla de emisores: CUIT, certificado, punto de venta, condición IVA y nombres de fantasía.
    Private Function ArmarEmisores() As Control
        ' Called once, from ArmarSeccion during construction. It wires events on the form's single
        ' emitter grid, so calling it again would attach duplicate handlers.
        Dim panel As New Panel With {.Dock = DockStyle.Fill}
        Ui.ConfigurarGrilla(dgvEmisores, True)
        ' Doble clic sobre un CUIT lo abre para modificar.
        AddHandler dgvEmisores.CellDoubleClick, Sub(s As Object, e As DataGridViewCellEventArgs)
                                                    ' A double-click on the header row (RowIndex -1) is
                                                    ' ignored. Ejecutar turns the "select an emitter"
                                                    ' exception into an error message instead of letting
                                                    ' it escape the event handler.
                                                    If e.RowIndex >= 0 Then Ejecutar(AddressOf ModificarEmisor)
                                                End Sub

        Dim botones As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 48, .Padding = New Padding(0, 8, 0, 0)}
        Dim bAgregar = Ui.Boton("Agregar CUIT...", AddressOf NuevoEmisor, 0)
        bAgregar.BackColor = Ui.ColorAcento
        bAgregar.ForeColor = Color.White
        botones.Controls.AddRange({bAgregar,
                                   Ui.Boton("Modificar / nombres de fantasía...", AddressOf ModificarEmisor, 0),
                                   Ui.Boton("Asistente ARCA para este CUIT...", AddressOf AsistenteEmisor, 0),
                                   Ui.Boton("Dar de baja", AddressOf BajaEmisor, 0)})

        Dim nota As New Label With {
            .Dock = DockStyle.Bottom, .Height = 40, .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 9.0!, FontStyle.Italic),
            .Text = "Plan Free: 1 CUIT · PelbeNia Pro: hasta " & Licencia.LimiteCuitsPro & " CUIT. Cada CUIT puede tener varios nombres de fantasía (uno por actividad); al cargar un cliente elegís con cuál se le factura."}

        ' The grid is added first and the two bottom-docked controls after it. The button strip,
        ' added last, ends up at the very bottom, with the note just above it.
        panel.Controls.Add(dgvEmisores)
        panel.Controls.Add(nota)
        panel.Controls.Add(botones)
        ' Fills the grid before the page is returned, so the first section already shows data when
        ' the dialog opens.
        CargarEmisores()
        Return panel
    End Function

    ''' <summary>
    ''' Runs an action and shows any exception through Ui.MostrarError. Used where no other handler
    ''' is in place, such as the grid's double-click.
    ''' </summary>
    Private Sub Ejecutar(a As Action)
        Try
            a()
        Catch ex As Exception
            Ui.MostrarError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole DataTable from the repository on every call. Any selection or sort in the
    ''' grid is lost each time.
    ''' </summary>
    Private Sub CargarEmisores()
        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("CUIT")
        dt.Columns.Add("Razón social")
        dt.Columns.Add("Condición IVA")
        dt.Columns.Add("PV", GetType(Integer))
        dt.Columns.Add("Certificado")
        dt.Columns.Add("Nombres de fantasía")
        dt.Columns.Add("Principal")
        ' One row per emitter. Its fantasy names are fetched separately and collapsed into a
        ' single text column.
        For Each e In EmisoresRepo.Listar(True)
            Dim fant = EmisoresRepo.Fantasias(e.Id, True)
            Dim lista = fant.Select(Function(x) x.Nombre).ToList()
            ' An empty certificate path is shown as "Usa el del principal", otherwise only the
            ' file name. For example, fantasy names "Norte" and "Sur" display as "Norte, Sur", and
            ' no names display as "-".
            dt.Rows.Add(e.Id, Catalogos.FormatearCuit(e.Cuit), e.RazonSocial, Catalogos.NombreCondicionEmisor(e.CondicionIva),
                        e.PuntoVenta,
                        If(e.CertificadoPath = "", "Usa el del principal", IO.Path.GetFileName(e.CertificadoPath)),
                        If(lista.Count = 0, "-", String.Join(", ", lista)),
                        If(e.Principal, "Sí", ""))
        Next
        ' Assigning a new table replaces the grid's previous data source.
        dgvEmisores.DataSource = dt
    End Sub

    ''' <summary>
    ''' Returns the Id of the selected grid row. Ui.IdSeleccionado returns 0 when there is none.
    ''' </summary>
    Private Function EmisorSeleccionado() As Integer
        Dim id = Ui.IdSeleccionado(dgvEmisores)
        ' Throws with a user-facing message rather than returning 0, because 0 passed to
        ' FrmEmisorEditar means a new emitter.
        If id = 0 Then Throw New Exception("Seleccioná un emisor (CUIT).")
        Return id
    End Function

    Private Sub NuevoEmisor()
        ' Checks the license against the count the emitters would reach after adding one. For
        ' example, with 1 active CUIT the limit is checked for 2. If the check throws, the editor
        ' never opens.
        Licencia.VerificarCantidadCuits(EmisoresRepo.CantidadActivos() + 1)
        ' Id 0 opens the editor for a new emitter. The grid is reloaded only when the dialog
        ' returns OK.
        Using f As New FrmEmisorEditar(0)
            If f.ShowDialog(Me) = DialogResult.OK Then CargarEmisores()
        End Using
    End Sub

    Private Sub ModificarEmisor()
        ' The selection is resolved before the dialog opens. With no selection it throws and no
        ' dialog is shown.
        Using f As New FrmEmisorEditar(EmisorSeleccionado())
            If f.ShowDialog(Me) = DialogResult.OK Then CargarEmisores()
        End Using
    End Sub

    ' Antes de abrir el asistente se vuelca y se guarda la configuración.
    Private Sub AsistenteEmisor()
        Dim id = EmisorSeleccionado()
        Volcar()
        _cfg.Guardar()
        Using f As New FrmAsistenteArca(id)
            f.ShowDialog(Me)
        End Using
        ' The grid is reloaded whatever the wizard's result.
        CargarEmisores()
        ' El asistente guarda el pedido de certificado en la configuración: se recarga para no pisarlo al guardar.
        _cfg = Configuracion.Cargar()
    End Sub

    Private Sub BajaEmisor()
        Dim id = EmisorSeleccionado()
        ' The emitter is loaded only to show its CUIT and company name in the confirmation.
        ' Nothing changes unless the user confirms.
        Dim e = EmisoresRepo.Obtener(id)
        If Ui.Confirmar("¿Dar de baja el CUIT " & Catalogos.FormatearCuit(e.Cuit) & " (" & e.RazonSocial & ")?" & vbCrLf &
                        "Las facturas ya emitidas no se modifican.", "Confirmar") Then
            EmisoresRepo.Baja(id)
            CargarEmisores()
        End If
    End Sub

    ' Elige una carpeta o un archivo y pone la ruta elegida en la casilla correspondiente.
    Private Sub Examinar(tb As TextBox, carpeta As Boolean, filtro As String)
        ' The folder dialog opens at the path already typed. Cancelling leaves the text box
        ' unchanged.
        If carpeta Then
            Using fb As New FolderBrowserDialog With {.SelectedPath = tb.Text}
                If fb.ShowDialog(Me) = DialogResult.OK Then tb.Text = fb.SelectedPath
            End Using
        Else
            Using ofd As New OpenFileDialog With {.Filter = filtro & "|Todos|*.*"}
                If ofd.ShowDialog(Me) = DialogResult.OK Then tb.Text = ofd.FileName
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Copies every registered editor into _cfg, including disabled SMTP fields. It does not
    ''' persist anything; callers decide whether to save.
    ''' </summary>
    Private Sub Volcar()
        For Each kv In _controles
            Dim cbo = TryCast(kv.Value, ComboBox)
            ' Combos contribute their stored option value, for example "1" rather than
            ' "PRODUCCIÓN". Text boxes contribute their trimmed text.
            Dim v = If(cbo IsNot Nothing, CStr(Ui.ValorCombo(cbo)), kv.Value.Text.Trim())
            _cfg.Establecer(kv.Key, v)
        Next
    End Sub

    ''' <summary>
    ''' Saves the current edits first so the wizard starts from them. Id 0 opens it for the main
    ''' CUIT.
    ''' </summary>
    Private Sub AbrirAsistente()
        Volcar()
        _cfg.Guardar()
        Using f As New FrmAsistenteArca(0)
            f.ShowDialog(Me)
        End Using
        CargarEmisores()
        ' Se recarga la configuración que pudo haber cambiado el asistente.
        _cfg = Configuracion.Cargar()
        ' After the reload, every editor is refilled from the new configuration so the form shows
        ' what the wizard stored. Values go through Obtener directly, without the defaults applied
        ' in ArmarSeccion.
        For Each kv In _controles
            Dim v = _cfg.Obtener(kv.Key, "")
            Dim cbo = TryCast(kv.Value, ComboBox)
            If cbo IsNot Nothing Then Ui.SeleccionarCombo(cbo, v) Else kv.Value.Text = v
        Next
    End Sub

    ''' <summary>
    ''' The dialog stays open after saving. Any exception comes from validation or from the save
    ''' itself.
    ''' </summary>
    Private Sub Guardar()
        Volcar()
        ' A CUIT of 0 skips validation. A non-zero invalid CUIT aborts before anything is written,
        ' although _cfg already holds the edited values.
        If _cfg.CuitEmisor <> 0 AndAlso Not Catalogos.CuitValido(_cfg.CuitEmisor) Then
            Throw New Exception("El CUIT del emisor no es válido.")
        End If
        _cfg.Guardar()
        Ui.Info("Configuración guardada.")
    End Sub

    Private Sub ProbarArca()
        Volcar()
        _cfg.Guardar()
        ' The cursor is restored in Finally, so a failed connection or authentication still leaves
        ' the normal cursor. The exception then propagates to the caller.
        Cursor = Cursors.WaitCursor
        Try
            Dim w As New Wsfe(_cfg)
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("Ambiente: " & If(_cfg.Produccion, "PRODUCCIÓN", "Homologación"))
            sb.AppendLine("Estado servidores: " & w.Dummy())
            ' Requests an access ticket for the "wsfe" service. Its expiration time is shown as
            ' proof that authentication worked.
            Dim t As TicketAcceso = Wsaa.ObtenerTicket(_cfg, "wsfe")
            sb.AppendLine("Autenticación (WSAA): OK — ticket válido hasta " & t.Expiracion.ToString("dd/MM/yyyy HH:mm"))
            ' An emitter of Factura C queries only that type. Otherwise types A and B are each
            ' queried, giving one "last authorised" line per type for the configured point of
            ' sale.
            Dim tipos As Integer() = If(_cfg.EmiteFacturaC, New Integer() {Cbte.FacturaC}, New Integer() {Cbte.FacturaA, Cbte.FacturaB})
            For Each ct In tipos
                sb.AppendLine("Último " & Catalogos.NombreComprobante(ct) & " en PV " & _cfg.PuntoVenta &
                              ": " & w.UltimoAutorizado(_cfg.PuntoVenta, ct))
            Next
            Ui.Info(sb.ToString())
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Copies the edits into _cfg without saving, so the test uses the values currently on screen.
    ''' </summary>
    Private Sub ProbarMail()
        Volcar()
        ' The suggested recipient is MailResponderA, with MailRemitente passed to Obtener as the
        ' fallback default.
        Dim dest = InputBox("Enviar mail de prueba a:", "Prueba de correo",
                            _cfg.Obtener("MailResponderA", _cfg.Obtener("MailRemitente", "")))
        ' InputBox returns an empty string when cancelled, which ends the test without sending.
        If dest = "" Then Return
        Cursor = Cursors.WaitCursor
        Try
            MailService.EnviarPrueba(_cfg, dest)
        Finally
            Cursor = Cursors.Default
        End Try
        ' Reached only if EnviarPrueba returned without throwing. A failure skips this message and
        ' propagates to the caller.
        Ui.Info("Mail de prueba enviado.")
    End Sub

End Class
