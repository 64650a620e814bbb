' Step-by-step wizard that walks the user through getting and installing an ARCA web-service
' certificate: generating a key and signing request, registering the alias, loading the returned
' certificate, linking services, choosing a point of sale and testing the connection. The
' constructor builds a fixed shell: a left step menu, a title, a scrolling body and navigation
' buttons. It also preloads the input fields from the configuration. Mostrar then clears the body
' and calls one step builder, which composes its content through the small Parrafo, Aviso, Pasos,
' Campo and FilaBotones helpers. The input controls and _rutaCsr live in fields, so their values
' survive each rebuild, while _emisorId decides which configuration CargarCfg reads and changes
' once Generar registers a CUIT.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class FrmAsistenteArca

    ''' <summary>
    ''' Login page opened by AbrirArca, which swallows any launch failure.
    ''' </summary>
    Private Const UrlArca As String = "https://auth.afip.gob.ar/contribuyente_/login.xhtml"
    ''' <summary>
    ''' Step titles, in the same order as the Select Case in Mostrar and the fixed indices passed to
    ''' Mostrar (1 after Generar, 3 after CargarCrt, 5 at startup); the array length also sets the
    ''' menu size and the navigation bounds.
    ''' </summary>
    Private Shared ReadOnly NombresPasos() As String = {
        "Generar pedido", "Alias en ARCA", "Cargar certificado",
        "Vincular servicios", "Punto de venta", "Probar conexión"}

    ''' <summary>
    ''' Menu labels in the same order as NombresPasos, so entry n is step n; Mostrar restyles them
    ''' to mark the current step.
    ''' </summary>
    Private ReadOnly _etiquetas As New List(Of Label)
    ''' <summary>
    ''' Zero-based index of the step on screen; Anterior and Siguiente move relative to it at click
    ''' time.
    ''' </summary>
    Private _paso As Integer

    ''' <summary>
    ''' Path of the last generated .csr, or empty. It is preloaded from the configuration and
    ''' replaced by Generar; PasoAlias and CargarCrt read it.
    ''' </summary>
    Private _rutaCsr As String = ""
    ''' <summary>
    ''' Zero or less means no specific issuer, so CargarCfg reads the general configuration.
    ''' </summary>
    Private _emisorId As Integer

    Private Function CargarCfg() As Configuracion
        ' Example: opened with the default 0, this calls Cargar(); once Generar registers an
        ' issuer with Id 7, every later call goes through ParaEmisor(7, 0).
        If _emisorId <= 0 Then Return Configuracion.Cargar()
        Return Configuracion.ParaEmisor(_emisorId, 0)
    End Function

    Public Sub New(Optional ByVal emisorId As Integer = 0)
        ' Stored before the preload below, so CargarCfg already targets the requested issuer.
        _emisorId = emisorId
        Text = "Asistente de conexión con ARCA"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(1060, 640)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.White

        ' --- Menú de pasos
        Dim menu As New FlowLayoutPanel() With {
            .Dock = DockStyle.Left, .Width = 250, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False, .BackColor = Color.FromArgb(11, 42, 91),
            .Padding = New Padding(18, 22, 10, 10)}
        menu.Controls.Add(New Label() With {
            .Text = "Conexión con ARCA", .AutoSize = True, .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Margin = New Padding(3, 0, 3, 18)})
        ' One clickable label per step; its Tag holds the zero-based index, and the click handler
        ' reads it back instead of relying on a captured loop variable.
        For i = 0 To NombresPasos.Length - 1
            Dim lbl As New Label() With {
                .Text = (i + 1) & ".  " & NombresPasos(i),
                .AutoSize = False, .Width = 215, .Height = 40,
                .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0),
                .Cursor = Cursors.Hand, .Font = New Font("Segoe UI", 10.5F),
                .Margin = New Padding(0, 2, 0, 2), .Tag = i}
            AddHandler lbl.Click, Sub(s, e) Mostrar(CInt(DirectCast(s, Label).Tag))
            _etiquetas.Add(lbl)
            menu.Controls.Add(lbl)
        Next

        ' --- Contenido
        lblTitulo = New Label() With {.Dock = DockStyle.Top, .Height = 58,
            .Font = New Font("Segoe UI", 17, FontStyle.Bold), .ForeColor = Ui.ColorAcento,
            .TextAlign = ContentAlignment.BottomLeft, .Padding = New Padding(26, 0, 0, 6)}
        cuerpo = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
            .AutoScroll = True, .Padding = New Padding(26, 8, 26, 10)}

        lblResultados = New Label() With {.AutoSize = True, .MaximumSize = New Size(730, 0),
            .Font = New Font("Segoe UI", 10.5F), .Margin = New Padding(3, 10, 3, 3)}

        ' The targets are computed from _paso when clicked; Mostrar ignores out-of-range indices,
        ' so these lambdas need no bounds checks.
        btnAnterior = Ui.Boton("< Anterior", Sub() Mostrar(_paso - 1), 120)
        btnSiguiente = Ui.Boton("Siguiente >", Sub() Mostrar(_paso + 1), 120)
        btnSiguiente.BackColor = Ui.ColorAcento
        btnSiguiente.ForeColor = Color.White
        ' DialogResult.OK closes the modal dialog with no handler, and assigning it as
        ' CancelButton makes Esc close it too.
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 110, .Height = 32,
                                            .DialogResult = DialogResult.OK, .Margin = New Padding(4)}
        CancelButton = btnCerrar
        Dim botones = Ui.PanelBotones(btnCerrar, btnSiguiente, btnAnterior)
        botones.BackColor = Color.FromArgb(242, 246, 251)

        ' WinForms docks controls from the last added to the first. Adding cuerpo (Fill) before
        ' lblTitulo (Top) lets the title claim its strip first, and the body fills what remains.
        Dim derecha As New Panel() With {.Dock = DockStyle.Fill}
        derecha.Controls.Add(cuerpo)   ' Fill
        derecha.Controls.Add(lblTitulo) ' Top

        ' The same rule applies at form level: botones, added last, takes the full-width bottom
        ' strip first, then the menu takes the left edge, and derecha fills the remaining area.
        Controls.Add(derecha)   ' Fill primero
        Controls.Add(menu)      ' Left
        Controls.Add(botones)   ' Bottom

        ' --- Precarga
        Dim c = CargarCfg()
        ' Adopts the issuer id the loaded configuration reports, so later CargarCfg calls follow
        ' it even when the wizard was opened with 0.
        _emisorId = c.EmisorId
        If _emisorId > 0 Then Text &= " - CUIT " & Catalogos.FormatearCuit(c.CuitEmisor)
        ' A CUIT of 0 means none is loaded, and it shows as an empty box rather than "0".
        txtCuit.Text = If(c.CuitEmisor = 0, "", c.CuitEmisor.ToString)
        txtEmpresa.Text = c.Obtener("RazonSocialEmisor", "")
        ' Falls back to a fixed default alias; AliasCert applies the same default when the box is
        ' left blank.
        txtAlias.Text = c.Obtener("CertAlias", "pelbenia")
        ' The default output folder sits under the user's personal documents folder; step 1 lets
        ' the user pick another.
        txtCarpeta.Text = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.Personal),
            "PelbeNia - Certificado ARCA")
        _rutaCsr = c.Obtener("CertPedidoCsr", "")
        ' Keeps the stored point of sale inside 1..99998 before it reaches the control; for
        ' example, a stored 0 shows as 1.
        numPv.Value = Math.Max(1, Math.Min(99998, c.PuntoVenta))

        ' Si YA tiene un certificado válido, no hay nada que hacer antes: arranca en "Probar".
        Mostrar(If(EstadoCertificado(c) <> "", 5,
                   If(GeneradorCertificado.HayPedidoPendiente, 1, 0)))
    End Sub

    ''' <summary>
    ''' Switches to zero-based step i and ignores out-of-range values. It restyles the menu, sets
    ''' the navigation buttons and the title, then rebuilds the body with the matching builder. At
    ''' startup the constructor picks index 5 when a valid certificate exists, otherwise 1 when a
    ''' request is pending, otherwise 0.
    ''' </summary>
    Private Sub Mostrar(ByVal i As Integer)
        If i < 0 OrElse i >= NombresPasos.Length Then Exit Sub
        _paso = i
        For n = 0 To _etiquetas.Count - 1
            Dim actual = (n = i)
            _etiquetas(n).BackColor = If(actual, Color.FromArgb(21, 101, 216), Color.Transparent)
            _etiquetas(n).ForeColor = If(actual, Color.White, Color.FromArgb(169, 195, 234))
            _etiquetas(n).Font = New Font("Segoe UI", 10.5F, If(actual, FontStyle.Bold, FontStyle.Regular))
        Next
        ' Anterior is disabled on the first step, and Siguiente is hidden on the last one (index
        ' 5).
        btnAnterior.Enabled = (i > 0)
        btnSiguiente.Visible = (i < NombresPasos.Length - 1)
        lblTitulo.Text = (i + 1) & ". " & NombresPasos(i)

        ' Layout is suspended while the builder adds controls, so the flow panel recalculates only
        ' once. Clear detaches the previous step's controls, so field controls such as txtCuit can
        ' be added again by the next builder with their text intact.
        cuerpo.SuspendLayout()
        cuerpo.Controls.Clear()
        Select Case i
            Case 0 : PasoGenerar()
            Case 1 : PasoAlias()
            Case 2 : PasoCargar()
            Case 3 : PasoVincular()
            Case 4 : PasoPuntoVenta()
            Case 5 : PasoProbar()
        End Select
        cuerpo.ResumeLayout()
        ' Returns the scroll to the top, so a new step never opens partly scrolled after a long
        ' one.
        cuerpo.AutoScrollPosition = New Point(0, 0)
    End Sub

    ' -------------------- Bloques de contenido --------------------

    Private Function Parrafo(ByVal t As String, Optional ByVal color As Color = Nothing) As Label
        ' AutoSize combined with a 730-pixel width limit makes long text wrap and grow in height
        ' instead of widening the body.
        Dim l As New Label() With {.Text = t, .AutoSize = True, .MaximumSize = New Size(730, 0),
                                   .Margin = New Padding(3, 4, 3, 8)}
        ' An omitted colour arrives as an empty Color, so the label keeps the inherited text
        ' colour.
        If color <> Nothing Then l.ForeColor = color
        cuerpo.Controls.Add(l)
        Return l
    End Function

    Private Sub Aviso(ByVal t As String, Optional ByVal fondo As Color = Nothing,
                      Optional ByVal texto As Color = Nothing)
        ' Omitted colours fall back to fixed default background and text colours; callers pass
        ' their own pair for informational or success notes.
        Dim l As New Label() With {.Text = t, .AutoSize = True, .MaximumSize = New Size(720, 0),
                                   .Padding = New Padding(12, 8, 12, 8),
                                   .BackColor = If(fondo = Nothing, Color.FromArgb(255, 244, 222), fondo),
                                   .ForeColor = If(texto = Nothing, Color.FromArgb(120, 70, 0), texto),
                                   .Margin = New Padding(3, 6, 3, 10)}
        cuerpo.Controls.Add(l)
    End Sub

    ''' <summary>
    ''' Renders a numbered instruction list as a two-column table: a fixed 34-pixel column with a
    ''' number badge and an auto-sized text column. Each string adds one auto-sized row, and badges
    ''' count from 1; for example, three strings give rows 1, 2 and 3.
    ''' </summary>
    Private Sub Pasos(ByVal ParamArray lineas() As String)
        Dim tabla As New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 2,
                                                  .Margin = New Padding(0, 2, 0, 8)}
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 34))
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i = 0 To lineas.Length - 1
            ' RowCount grows with each line, so the Controls.Add(control, column, row) calls below
            ' land in an existing row.
            tabla.RowCount += 1
            tabla.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            tabla.Controls.Add(New Label() With {
                .Text = (i + 1).ToString, .Width = 26, .Height = 26,
                .TextAlign = ContentAlignment.MiddleCenter,
                .BackColor = Color.FromArgb(225, 236, 252), .ForeColor = Ui.ColorAcento,
                .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
                .Margin = New Padding(0, 4, 6, 4)}, 0, i)
            tabla.Controls.Add(New Label() With {.Text = lineas(i), .AutoSize = True,
                                                 .MaximumSize = New Size(680, 0),
                                                 .Margin = New Padding(0, 6, 0, 6)}, 1, i)
        Next
        cuerpo.Controls.Add(tabla)
    End Sub

    ''' <summary>
    ''' Lays the given buttons side by side in one non-wrapping row appended to the body, and
    ''' returns that row.
    ''' </summary>
    Private Function FilaBotones(ByVal ParamArray botones() As Button) As FlowLayoutPanel
        Dim fila As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False,
                                                .Margin = New Padding(0, 4, 0, 10)}
        fila.Controls.AddRange(botones)
        cuerpo.Controls.Add(fila)
        Return fila
    End Function

    ''' <summary>
    ''' A fixed 170-pixel caption keeps the controls of consecutive fields aligned in one column;
    ''' the control's margin is overwritten on every call.
    ''' </summary>
    Private Sub Campo(ByVal etiqueta As String, ByVal ctl As Control)
        Dim fila As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False,
                                                .Margin = New Padding(0, 2, 0, 2)}
        fila.Controls.Add(New Label() With {.Text = etiqueta, .Width = 170, .Height = 30,
                                             .TextAlign = ContentAlignment.MiddleLeft})
        ctl.Margin = New Padding(3, 4, 3, 4)
        fila.Controls.Add(ctl)
        cuerpo.Controls.Add(fila)
    End Sub

    ' -------------------- Acciones compartidas --------------------

    Private Shared Sub AbrirArca()
        Try
            ' On failure to launch, the exception is swallowed, so the wizard stays usable.
            Process.Start(UrlArca)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A file path opens Explorer with that file selected; a folder path opens the folder. Anything
    ''' else does nothing, including the empty string PasoAlias may pass, and launch errors are
    ''' swallowed.
    ''' </summary>
    Private Shared Sub AbrirCarpeta(ByVal ruta As String)
        Try
            If File.Exists(ruta) Then
                ' The path is wrapped in quotes, so folders with spaces reach Explorer as a single
                ' argument.
                Process.Start("explorer.exe", "/select,""" & ruta & """")
            ElseIf Directory.Exists(ruta) Then
                Process.Start("explorer.exe", """" & ruta & """")
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Trimmed alias from the box, or the fixed default when it is blank. Generar sends it to the
    ''' generator, and the step 2 and step 4 instructions quote it, so both show the same name.
    ''' </summary>
    Private ReadOnly Property AliasCert() As String
        Get
            Return If(txtAlias.Text.Trim <> "", txtAlias.Text.Trim, "pelbenia")
        End Get
    End Property

    ' Resumen legible del certificado ya instalado ("" si no hay / no es válido).
    Private Shared Function EstadoCertificado(ByVal cfg As Configuracion) As String
        ' Returns empty when the path is blank or missing, when the file cannot be opened with the
        ' stored password, when it has no private key, or on any other exception. Otherwise it
        ' returns the subject's simple name and the expiry date formatted as dd/MM/yyyy.
        Try
            If cfg.CertificadoPath = "" OrElse Not File.Exists(cfg.CertificadoPath) Then Return ""
            Dim cert As New X509Certificate2(cfg.CertificadoPath, cfg.CertificadoPassword)
            If Not cert.HasPrivateKey Then Return ""
            Return "Certificado configurado: " &
                   cert.GetNameInfo(X509NameType.SimpleName, False) &
                   ", vence el " & cert.NotAfter.ToString("dd/MM/yyyy") & "."
        Catch
            Return ""
        End Try
    End Function

    ' -------------------- Pasos --------------------

    Private Sub PasoGenerar()
        Parrafo("PelbeNia genera la clave privada y el pedido de certificado (archivo .csr) que se sube " &
                "a ARCA. La clave privada no sale de esta computadora: se guarda cifrada y, cuando ARCA te " &
                "dé el certificado, PelbeNia lo une con ella.")

        ' Both notices can appear together, for example when a certificate is installed and a
        ' newer request is still waiting to be loaded.
        Dim estado = EstadoCertificado(CargarCfg())
        If estado <> "" Then _
            Aviso(estado & " Generá uno nuevo solo si vence o si lo querés reemplazar.",
                  Color.FromArgb(230, 246, 238), Color.FromArgb(20, 108, 73))
        If GeneradorCertificado.HayPedidoPendiente Then _
            Aviso("Ya generaste un pedido que todavía no cargaste. Si generás otro, el anterior deja " &
                  "de servir: en ARCA tenés que subir el .csr nuevo.")

        Campo("CUIT (sin guiones)", txtCuit)
        Campo("Razón social", txtEmpresa)
        Campo("Alias del certificado", txtAlias)
        Parrafo("El alias es el nombre con el que vas a ver el certificado en ARCA. Solo letras y " &
                "números, sin espacios (por ejemplo: pelbenia).", Color.DimGray)
        ' The folder box and its browse button share one row, so Campo can treat them as a single
        ' control.
        Dim fila As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
        fila.Controls.Add(txtCarpeta)
        fila.Controls.Add(Ui.Boton("...", Sub()
                                              Using dlg As New FolderBrowserDialog()
                                                  ' The folder dialog starts at the current folder,
                                                  ' and the box changes only when the user confirms
                                                  ' with OK.
                                                  dlg.SelectedPath = txtCarpeta.Text
                                                  If dlg.ShowDialog(Me) = DialogResult.OK Then
                                                      txtCarpeta.Text = dlg.SelectedPath
                                                  End If
                                              End Using
                                          End Sub, 40))
        Campo("Guardar en", fila)

        Dim b As Button = Ui.Boton("Generar pedido de certificado", AddressOf Generar, 0)
        b.BackColor = Ui.ColorAcento
        b.ForeColor = Color.White
        b.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        FilaBotones(b)
    End Sub

    ''' <summary>
    ''' Validates the CUIT and confirms replacing any pending request. It then makes sure the CUIT
    ''' exists as an active issuer, asks the generator for the key and .csr, and moves to step 2
    ''' (index 1).
    ''' </summary>
    Private Sub Generar()
        Dim cuit As Long
        ' Dashes are removed first, so a formatted CUIT parses; any text that is not a number ends
        ' the action with an exception carrying this message.
        If Not Long.TryParse(txtCuit.Text.Replace("-", "").Trim, cuit) Then _
            Throw New Exception("Ingresá el CUIT (11 números).")

        ' AndAlso skips the prompt when nothing is pending; declining it leaves everything
        ' unchanged.
        If GeneradorCertificado.HayPedidoPendiente AndAlso
           Not Ui.Confirmar("Ya hay un pedido generado sin cargar. ¿Generar uno nuevo?", "Confirmar") Then Exit Sub

        ' The Finally below restores the cursor even when the repository or the generator throws,
        ' or when the user declines the prompt inside the Try.
        Cursor = Cursors.WaitCursor
        Dim res As GeneradorCertificado.ResultadoPedido
        Try
            ' Se registra (o reactiva) el CUIT como emisor antes de guardar claves y .csr.
            Dim em = EmisoresRepo.PorCuit(cuit)
            ' Nothing from PorCuit means the CUIT is unknown. The prompt appears only when the
            ' wizard was opened for an issuer with a different CUIT, and declining exits before
            ' anything is saved.
            If em Is Nothing AndAlso _emisorId > 0 AndAlso EmisoresRepo.Obtener(_emisorId).Cuit <> cuit Then
                ' Asistente abierto desde un emisor, para OTRO cuit: evita el certificado mezclado.
                If Not Ui.Confirmar("Ese CUIT no coincide con el emisor que estás configurando. " &
                    "¿Agregarlo como un CUIT nuevo?", "Confirmar") Then Exit Sub
            End If
            ' An unknown CUIT is saved as a new issuer with the typed company name; a known but
            ' inactive one is reactivated instead of being added again.
            If em Is Nothing Then
                em = New Emisor() With {.Cuit = cuit, .RazonSocial = txtEmpresa.Text.Trim}
                EmisoresRepo.Guardar(em)
            ElseIf Not em.Activo Then
                em.Activo = True : EmisoresRepo.Guardar(em)
            End If
            ' From here on, CargarCfg reads this issuer's configuration, and the same id is passed
            ' to GenerarPedido.
            _emisorId = em.Id
            res = GeneradorCertificado.GenerarPedido(cuit, txtEmpresa.Text, AliasCert, txtCarpeta.Text, _emisorId)
        Finally
            Cursor = Cursors.Default
        End Try
        ' Remembered so step 2 can show, open and copy the new request, and step 3's file dialog
        ' opens in its folder.
        _rutaCsr = res.RutaCsr

        Ui.Info("Pedido generado:" & vbCrLf & res.RutaCsr & vbCrLf & vbCrLf &
                "También se guardó una copia de la clave privada (" & Path.GetFileName(res.RutaClave) &
                "). Guardala en un lugar seguro y no la compartas." & vbCrLf & vbCrLf &
                "Ahora seguí con el paso 2: crear el alias en ARCA y subir el pedido.")
        ' Index 1 is "Alias en ARCA", the next step the message tells the user to follow.
        Mostrar(1)
    End Sub

    Private Sub PasoAlias()
        Dim cfg = CargarCfg()
        ' Empty when no path is known or the file no longer exists. The buttons below capture this
        ' value, so with an empty path they only report or do nothing, except Abrir ARCA.
        Dim csr As String = If(_rutaCsr <> "" AndAlso File.Exists(_rutaCsr), _rutaCsr, "")
        If csr = "" Then
            Aviso("Primero generá el pedido de certificado en el paso 1.")
        Else
            Parrafo("Archivo a subir: " & csr, Color.DimGray)
        End If

        Dim b1 As Button = Ui.Boton("Abrir ARCA", AddressOf AbrirArca, 0)
        Dim b2 As Button = Ui.Boton("Mostrar el archivo .csr", Sub() AbrirCarpeta(csr), 0)
        Dim b3 As Button = Ui.Boton("Copiar contenido del .csr", Sub()
                                                                     If csr <> "" Then
                                                                         ' Copies the whole request file as text, so it can
                                                                         ' be pasted into the testing portal's request field.
                                                                         Clipboard.SetText(File.ReadAllText(csr))
                                                                         Ui.Info("Contenido del pedido copiado al portapapeles.")
                                                                     End If
                                                                 End Sub, 0)
        FilaBotones(b1, b2, b3)

        ' The production and testing (homologation) portals use different screens, so the
        ' instructions branch on the configured environment; both quote AliasCert, so they match
        ' the alias typed in step 1.
        If cfg.Produccion Then
            Pasos("Entrá a ARCA con tu CUIT y clave fiscal (nivel 3 o superior).",
                  "Buscá el servicio ""Administración de Certificados Digitales"". Si no lo tenés: entrá a " &
                  """Administrador de Relaciones de Clave Fiscal"" → ""Adherir servicio"" → ARCA → Servicios " &
                  "interactivos → ""Administración de Certificados Digitales"" → Confirmar. Cerrá la sesión y " &
                  "volvé a entrar.",
                  "En ""Administración de Certificados Digitales"" tocá ""Agregar alias"".",
                  "En Alias escribí: " & AliasCert & "   (el mismo del paso 1).",
                  "En Archivo tocá ""Examinar"", elegí el archivo .csr que generó PelbeNia y tocá ""Agregar alias"".",
                  "En la lista, tocá ""Ver"" en el alias " & AliasCert & " y después ""Descargar"". Se baja un archivo .crt.",
                  "Guardá el .crt (por ejemplo en la misma carpeta del pedido) y pasá al paso 3.")
        Else
            Aviso("Estás en ambiente de HOMOLOGACIÓN (pruebas). Los pasos son distintos a producción.")
            Pasos("Entrá a ARCA con tu clave fiscal y abrí ""WSASS - Autogestión Certificados Homologación"" " &
                  "(si no lo tenés, adherilo desde el Administrador de Relaciones).",
                  "Tocá ""Nuevo Certificado"". En Nombre simbólico escribí: " & AliasCert & ".",
                  "Tocá ""Copiar contenido del .csr"" acá arriba y pegalo en ""Solicitud de certificado en formato PKCS#10"".",
                  "Tocá ""Crear DN y obtener certificado"".",
                  "Copiá todo el texto del certificado resultante (desde -----BEGIN CERTIFICATE-----) en un " &
                  "archivo de texto y guardalo con extensión .crt.")
        End If
        Aviso("El certificado de ARCA dura 2 años. Cuando venza, repetís estos tres primeros pasos " &
              "(podés usar el mismo alias).", Color.FromArgb(235, 242, 252), Color.FromArgb(30, 60, 110))
    End Sub

    Private Sub PasoCargar()
        Parrafo("Elegí el archivo .crt que descargaste de ARCA. PelbeNia lo une con la clave privada " &
                "generada en el paso 1, arma el certificado completo (.pfx) y lo deja configurado. " &
                "No hace falta OpenSSL ni contraseñas.")

        Dim estado = EstadoCertificado(CargarCfg())
        If estado <> "" Then _
            Aviso(estado, Color.FromArgb(230, 246, 238), Color.FromArgb(20, 108, 73))
        ' Warns when no pending request exists on this machine; the load button below stays
        ' available either way.
        If Not GeneradorCertificado.HayPedidoPendiente Then _
            Aviso("No hay un pedido pendiente en este equipo. Si el certificado lo pediste con este " &
                  "asistente en otra PC, o con OpenSSL, convertilo a .pfx y cargalo en Configuración.")

        Dim b As Button = Ui.Boton("Seleccionar certificado (.crt)...", AddressOf CargarCrt, 0)
        b.BackColor = Ui.ColorAcento
        b.ForeColor = Color.White
        b.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        FilaBotones(b)
    End Sub

    ''' <summary>
    ''' Picks the returned certificate file and passes it, with the current issuer id, to the
    ''' generator. It then shows the subject, CUIT and expiry of the result and jumps to step 4
    ''' (index 3). Cancelling the dialog leaves the step unchanged.
    ''' </summary>
    Private Sub CargarCrt()
        Dim ruta As String
        Using dlg As New OpenFileDialog()
            dlg.Title = "Certificado descargado de ARCA"
            dlg.Filter = "Certificado (*.crt;*.cer;*.pem)|*.crt;*.cer;*.pem|Todos los archivos|*.*"
            ' Opens in the request's folder when one is known; an empty InitialDirectory lets the
            ' dialog choose its own start folder.
            dlg.InitialDirectory = If(_rutaCsr <> "", Path.GetDirectoryName(_rutaCsr), "")
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ruta = dlg.FileName
        End Using

        ' There is no local Try, so a failure while loading leaves the handler before the success
        ' message and the step change.
        Dim cert = GeneradorCertificado.CargarCertificado(ruta, _emisorId)
        Ui.Info("¡Certificado instalado!" & vbCrLf & vbCrLf &
                "Titular: " & cert.GetNameInfo(X509NameType.SimpleName, False) & vbCrLf &
                "CUIT: " & GeneradorCertificado.ExtraerCuit(cert.Subject) & vbCrLf &
                "Vence: " & cert.NotAfter.ToString("dd/MM/yyyy") & vbCrLf & vbCrLf &
                "Ahora vinculá el certificado con los servicios de ARCA (paso 4).")
        Mostrar(3)
    End Sub

    Private Sub PasoVincular()
        Parrafo("El alias tiene que estar autorizado para usar dos servicios de ARCA. Se hace una vez " &
                "por cada uno:")
        FilaBotones(Ui.Boton("Abrir ARCA", AddressOf AbrirArca, 0))

        ' The environment decides again between the production relation screens and the testing
        ' portal's authorization form.
        If CargarCfg().Produccion Then
            Pasos("En ARCA entrá a ""Administrador de Relaciones de Clave Fiscal"".",
                  "Tocá ""Nueva Relación"" → ""Buscar"" → ARCA → ""WebServices"" → ""Facturación Electrónica"".",
                  "En ""Representante"" tocá ""Buscar"", elegí el computador fiscal con el alias " & AliasCert &
                  " y tocá ""Confirmar"".",
                  "Repetí desde ""Nueva Relación"" eligiendo el servicio ""Consulta de Constancia de Inscripción"" " &
                  "(ws_sr_constancia_inscripcion). Es el que completa los datos del cliente al poner el CUIT.",
                  "Para verificar: en el Administrador de Relaciones tienen que aparecer las dos relaciones " &
                  "con " & AliasCert & " como representante.")
        Else
            Pasos("En WSASS (homologación) tocá ""Crear autorización a servicio"".",
                  "Elegí el nombre simbólico " & AliasCert & ", tu CUIT como representado y el servicio " &
                  """wsfe - Facturación Electrónica"". Tocá ""Crear autorización de acceso"".",
                  "Repetí con el servicio ""ws_sr_constancia_inscripcion"".")
        End If
        Aviso("Si te olvidás de vincular un servicio, en el paso 6 la prueba te avisa cuál falta.",
              Color.FromArgb(235, 242, 252), Color.FromArgb(30, 60, 110))
    End Sub

    ''' <summary>
    ''' The "Sistema" line depends on EmiteFacturaC, the same flag that picks the voucher type the
    ''' step 6 test queries.
    ''' </summary>
    Private Sub PasoPuntoVenta()
        Dim cfg = CargarCfg()
        Parrafo("Para facturar por web service hace falta un punto de venta propio, distinto del que " &
                "usás en ""Comprobantes en línea"".")
        FilaBotones(Ui.Boton("Abrir ARCA", AddressOf AbrirArca, 0))

        Pasos("En ARCA entrá a ""Administración de puntos de venta y domicilios"" " &
              "(si no lo tenés, adherilo desde el Administrador de Relaciones).",
              "Elegí tu nombre o empresa y tocá ""A/B/M de Puntos de venta"" → ""Agregar"".",
              "Número: uno que no estés usando (por ejemplo 2). Nombre de fantasía: opcional.",
              "Sistema: " & If(cfg.EmiteFacturaC, """Factura Electrónica - Monotributo - Web Services"".",
                               """RECE para aplicativo y web services""."),
              "Elegí el domicilio y tocá ""Aceptar"".",
              "Escribí acá abajo el número de punto de venta que creaste y tocá ""Guardar"".")
        Aviso("No sirve un punto de venta de ""Comprobantes en línea"" ni de controlador fiscal: " &
              "tiene que ser uno nuevo de Web Services.")

        Dim fila As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False,
                                                .Margin = New Padding(0, 6, 0, 0)}
        fila.Controls.Add(New Label() With {.Text = "Punto de venta", .Width = 170, .Height = 34,
                                             .TextAlign = ContentAlignment.MiddleLeft})
        ' numPv is a field shared with the constructor's preload, so a value changed here persists
        ' when the user leaves the step and comes back.
        numPv.Margin = New Padding(3, 4, 10, 4)
        fila.Controls.Add(numPv)
        ' Reloads the configuration at click time, so it writes into the current issuer's settings
        ' even if _emisorId changed after the step was drawn. Only PuntoVenta is written, for
        ' example a value of 2 is stored as "2", then saved.
        fila.Controls.Add(Ui.Boton("Guardar", Sub()
                                                  Dim c = CargarCfg()
                                                  c.Establecer("PuntoVenta", Convert.ToInt32(numPv.Value).ToString)
                                                  c.Guardar()
                                                  Ui.Info("Punto de venta " & Convert.ToInt32(numPv.Value) &
                                                          " guardado en la configuración.")
                                              End Sub, 0))
        cuerpo.Controls.Add(fila)
    End Sub

    ' -------------------- Prueba --------------------

    Private Sub PasoProbar()
        ' The summary line shows a CUIT of 0 as "(sin cargar)", so the user can spot a missing
        ' CUIT before testing.
        Dim cfg = CargarCfg()
        Parrafo("Prueba todo junto: el certificado, la autorización de los dos servicios y el punto " &
                "de venta. No emite ningún comprobante.")
        Parrafo("Ambiente: " & If(cfg.Produccion, "PRODUCCIÓN", "HOMOLOGACIÓN (pruebas)") &
                "   ·   CUIT " & If(cfg.CuitEmisor = 0, "(sin cargar)", Catalogos.FormatearCuit(cfg.CuitEmisor)) &
                "   ·   Punto de venta " & cfg.PuntoVenta, Color.DimGray)

        Dim b As Button = Ui.Boton("Probar conexión ahora", AddressOf Probar, 0)
        b.BackColor = Ui.ColorAcento
        b.ForeColor = Color.White
        b.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        FilaBotones(b)

        ' The result label is reused on every visit, so clearing it keeps an earlier report from
        ' showing when the user returns to this step.
        lblResultados.Text = ""
        cuerpo.Controls.Add(lblResultados)
    End Sub

    ''' <summary>
    ''' Shared and never touches controls, because Probar runs it on a worker thread; it returns the
    ''' whole report as text. Without a valid certificate it returns a single line at once.
    ''' Otherwise it runs two independent checks, each in its own Try, so a failure in the first
    ''' does not skip the second.
    ''' </summary>
    Private Shared Function EjecutarPruebas(ByVal cfg As Configuracion) As String
        Dim sb As New StringBuilder()
        ' Turns False when either check fails, and picks the closing line of the report.
        Dim passed = True

        Dim estado = EstadoCertificado(cfg)
        If estado = "" Then
            Return "✗ No hay un certificado válido configurado. Completá los pasos 1 a 3."
        End If
        sb.AppendLine("✓ " & estado)

        ' 1) Facturación Electrónica + punto de venta
        Try
            Dim clienteWsfe As New Wsfe(cfg)
            ' The ticket for "wsfe" is requested before the point-of-sale query, so a missing
            ' service authorization fails here and the authorization line is never added.
            Wsaa.ObtenerTicket(cfg, "wsfe")
            sb.AppendLine("✓ Autorización para Facturación Electrónica")
            ' The reference type is Factura C when the issuer emits C, otherwise Factura B. For
            ' example, with EmiteFacturaC set it asks for the last authorized C number on the
            ' configured point of sale.
            Dim tipoRef = If(cfg.EmiteFacturaC, Cbte.FacturaC, Cbte.FacturaB)
            Dim ult = clienteWsfe.UltimoAutorizado(cfg.PuntoVenta, tipoRef)
            sb.AppendLine("✓ Punto de venta " & cfg.PuntoVenta & " habilitado " &
                          "(último " & Catalogos.NombreComprobante(tipoRef) & ": " & ult & ")")
        Catch ex As Exception
            passed = False
            ' Appends the inner exception's message, so text from wrapped errors is matched as
            ' well.
            Dim msg = ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message)
            ' The authorization phrases are matched after lowercasing, while "cms.cert" is matched
            ' as written. The two numeric codes or the phrase "punto de venta" point to step 5,
            ' and anything else is shown verbatim.
            If msg.ToLowerInvariant.Contains("no autorizado") OrElse msg.Contains("cms.cert") OrElse
               msg.ToLowerInvariant.Contains("not authorized") Then
                sb.AppendLine("✗ Facturación Electrónica: el alias no está vinculado al servicio. Revisá el paso 4.")
            ElseIf msg.Contains("10004") OrElse msg.Contains("10015") OrElse
                   msg.ToLowerInvariant.Contains("punto de venta") Then
                sb.AppendLine("✗ El punto de venta " & cfg.PuntoVenta & " no está habilitado para Web Services. Revisá el paso 5.")
            Else
                sb.AppendLine("✗ Facturación Electrónica: " & msg)
            End If
        End Try

        ' 2) Consulta de padrón (opcional: si no está vinculado, sigue funcionando)
        Try
            ' Queries the registry for the issuer's own configured CUIT, so this check needs no
            ' other input.
            Dim d = New Padron(cfg).Consultar(cfg.CuitEmisor)
            sb.AppendLine("✓ Consulta de padrón: " & d.RazonSocial)
        Catch ex As Exception
            passed = False
            Dim msg = ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message)
            If msg.ToLowerInvariant.Contains("no autorizado") OrElse msg.Contains("cms.cert") OrElse
               msg.ToLowerInvariant.Contains("not authorized") Then
                sb.AppendLine("✗ Consulta de padrón: el servicio ""Consulta de Constancia de " &
                              "Inscripción"" no está vinculado al alias (paso 4). PelbeNia factura igual, " &
                              "pero no completa los datos del cliente desde el CUIT.")
            Else
                sb.AppendLine("✗ Consulta de padrón: " & msg)
            End If
        End Try

        sb.AppendLine()
        ' The closing line depends only on passed, so any ✗ above asks the user to correct and
        ' retry.
        sb.AppendLine(If(passed, "Todo listo para facturar con PelbeNia.",
                         "Corregí lo marcado con ✗ y volvé a probar."))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Async Sub event handler. It shows progress and reads the configuration on the UI thread,
    ''' runs the checks on the thread pool, and writes the report once Await resumes on the UI
    ''' thread. Finally clears the wait cursor even if the task faults.
    ''' </summary>
    Private Async Sub Probar()
        lblResultados.ForeColor = Color.Black
        lblResultados.Text = "Probando..."
        UseWaitCursor = True
        Try
            Dim cfg = CargarCfg()
            ' The lambda captures cfg, which was loaded before the switch, so the worker thread
            ' works from a snapshot and never calls CargarCfg.
            Dim txt = Await Task.Run(Function() EjecutarPruebas(cfg))
            lblResultados.Text = txt
        Finally
            UseWaitCursor = False
        End Try
    End Sub
End Class
