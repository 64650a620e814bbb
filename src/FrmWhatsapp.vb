''' <summary>
''' Walks the user through a batch of invoice ids one at a time so each invoice can be sent over
''' WhatsApp. For each invoice it loads the invoice, its PDF path, the client's stored number and a
''' prepared message. It then opens the chat through WhatsappService and copies the PDF so the user
''' can paste it or drag the green tile into the chat. OnLoad starts the sequence with Siguiente,
''' and both "Listo" and "Saltear" call Siguiente again, so _pos, _f, _ruta and _numeroOriginal
''' always describe the invoice on screen. When the list runs out, the form closes with OK if at
''' least one invoice was marked as sent, otherwise with Cancel.
''' </summary>
Public Class FrmWhatsapp
    Inherits Form

    ''' <summary>
    ''' Invoice ids in the order they are shown; _pos indexes into this list and starts at -1, so
    ''' the first Siguiente call moves it to 0.
    ''' </summary>
    Private ReadOnly _ids As List(Of Integer)
    Private _pos As Integer = -1
    Private _f As Factura
    Private _cfg As Configuracion
    Private _ruta As String = ""
    ''' <summary>
    ''' Trimmed number as stored for the client; the text box is compared against it to decide
    ''' whether to offer saving a new number.
    ''' </summary>
    Private _numeroOriginal As String = ""
    ''' <summary>
    ''' Count of invoices marked as sent in this run; it drives both the closing summary and the
    ''' final DialogResult.
    ''' </summary>
    Private _enviadas As Integer

    Private ReadOnly lblPaso As New Label With {.Dock = DockStyle.Top, .Height = 26, .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(18, 140, 126)}
    Private ReadOnly lblFactura As New Label With {.Dock = DockStyle.Top, .Height = 44, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}
    Private ReadOnly txtNumero As New TextBox
    Private ReadOnly chkGuardarNumero As New CheckBox With {.Text = "Guardar este número en el cliente", .AutoSize = True, .Checked = True, .Visible = False}
    Private ReadOnly txtMensaje As New TextBox With {.Multiline = True, .Height = 96, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' The option codes "DESKTOP" and "WEB" are what get passed to WhatsappService.AbrirChat and
    ''' stored as WhatsappModo.
    ''' </summary>
    Private ReadOnly cboModo As ComboBox = Ui.Combo(New List(Of Opcion) From {New Opcion("DESKTOP", "Aplicación WhatsApp (escritorio)"), New Opcion("WEB", "WhatsApp Web (navegador)")})
    Private ReadOnly pnlPdf As New Panel With {.Height = 64, .Cursor = Cursors.Hand, .BackColor = Color.FromArgb(232, 246, 240), .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly lblPdf As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(56, 0, 6, 0)}
    Private ReadOnly lblAyuda As New Label With {.AutoSize = True, .MaximumSize = New Size(470, 0), .ForeColor = Color.DimGray}
    Private ReadOnly btnAbrir As Button
    Private ReadOnly btnListo As Button
    Private ReadOnly btnSaltear As Button

    Public Sub New(ids As List(Of Integer))
        _ids = ids
        Text = "Enviar por WhatsApp"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(520, 560)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        TopMost = True
        ShowInTaskbar = True

        Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(14, 8, 14, 4)}
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        btnAbrir = Ui.Boton("1. Abrir chat de WhatsApp", AddressOf AbrirChat, 0)
        btnAbrir.BackColor = Color.FromArgb(37, 211, 102)
        btnAbrir.ForeColor = Color.White
        btnAbrir.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        btnAbrir.AutoSize = False
        btnAbrir.Size = New Size(480, 40)

        Dim tag As New Label With {.Text = "PDF", .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold), .ForeColor = Color.White,
                                   .BackColor = Color.FromArgb(200, 40, 40), .TextAlign = ContentAlignment.MiddleCenter,
                                   .Size = New Size(38, 46), .Location = New Point(8, 8)}
        pnlPdf.Controls.Add(tag)
        pnlPdf.Controls.Add(lblPdf)
        ' The tile and label cover the panel, so every one of the three starts the drag; otherwise
        ' clicks on the children would never reach the panel.
        For Each c As Control In New Control() {pnlPdf, lblPdf, tag}
            AddHandler c.MouseDown, AddressOf ArrastrarPdf
        Next

        Dim lblAbrirCon As New Label With {.AutoSize = True, .ForeColor = Color.DimGray, .Margin = New Padding(3, 0, 3, 6), .Text = "Abrir con:"}
        AddHandler cboModo.SelectedIndexChanged, Sub() ActualizarAyuda()
        AddHandler txtNumero.TextChanged, Sub() chkGuardarNumero.Visible = txtNumero.Text.Trim() <> _numeroOriginal

        Agregar(t, lblPaso)
        Agregar(t, lblFactura)
        Agregar(t, New Label With {.Text = "WhatsApp del cliente (área + número, sin 0 ni 15)", .AutoSize = True})
        Agregar(t, txtNumero)
        Agregar(t, chkGuardarNumero)
        Agregar(t, New Label With {.Text = "Mensaje", .AutoSize = True, .Margin = New Padding(3, 8, 3, 0)})
        Agregar(t, txtMensaje)
        Agregar(t, lblAbrirCon)
        Agregar(t, cboModo)
        Agregar(t, btnAbrir)
        Agregar(t, pnlPdf)
        Agregar(t, lblAyuda)

        btnListo = Ui.Boton("Listo, lo envié", AddressOf MarcarYSeguir, 150)
        btnListo.BackColor = Ui.ColorAcento
        btnListo.ForeColor = Color.White
        btnSaltear = Ui.Boton("Saltear", AddressOf Saltear, 100)
        ' Pressing Escape or clicking Cerrar sets the form's DialogResult to Cancel.
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 100, .Height = 32, .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        CancelButton = btnCerrar

        Controls.Add(t)
        Controls.Add(Ui.PanelBotones(New Control() {btnCerrar, btnListo, btnSaltear}))

        ' Used here only to preselect the opening mode; Siguiente replaces _cfg with the
        ' configuration for each invoice.
        _cfg = Configuracion.Cargar()
        Ui.SeleccionarCombo(cboModo, WhatsappService.ModoWhatsapp(_cfg))
    End Sub

    Private Shared Sub Agregar(t As TableLayoutPanel, c As Control)
        ' Each call appends one auto-sized row and places the control in column 0, so the order of
        ' calls sets the vertical order on screen.
        Dim fila = t.RowCount
        t.RowCount += 1
        t.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Controls with a fixed size, and the text boxes (AutoSize only fixes their height), are
        ' anchored left and right so they stretch across the single column.
        If Not c.AutoSize OrElse TypeOf c Is TextBox Then c.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        t.Controls.Add(c, 0, fila)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Places the window at the top-right corner of the screen holding the mouse, with a 12 px
        ' margin, so it floats beside WhatsApp.
        Dim w = Screen.FromPoint(Control.MousePosition).WorkingArea
        Location = New Point(w.Right - Width - 12, w.Top + 12)
        Siguiente()
    End Sub

    Private Sub Siguiente()
        _pos += 1
        ' Past the end, the summary is shown only for a batch or when something was sent. For
        ' example, 3 ids with 2 sent gives "2 de 3" and the result OK.
        If _pos >= _ids.Count Then
            If _ids.Count > 1 OrElse _enviadas > 0 Then
                Ui.Info("Listo. Marcadas como enviadas por WhatsApp: " & _enviadas & " de " & _ids.Count & ".")
            End If
            DialogResult = If(_enviadas > 0, DialogResult.OK, DialogResult.Cancel)
            Close()
            Return
        End If
        ' If loading an invoice fails, the error is shown and Siguiente recurses to the next id,
        ' so one bad invoice does not stop the rest of the batch.
        Try
            _f = FacturasRepo.Obtener(_ids(_pos))
            ' The per-invoice configuration feeds the message text, while the PDF service is built
            ' from the general configuration.
            _cfg = Configuracion.ParaFactura(_f)
            _ruta = New FacturacionService(Configuracion.Cargar()).ObtenerPdf(_f.Id)
            _numeroOriginal = WhatsappService.NumeroCliente(_f).Trim()

            ' The step counter stays blank when only one invoice is being sent.
            lblPaso.Text = If(_ids.Count > 1, "Factura " & (_pos + 1) & " de " & _ids.Count, "")
            lblFactura.Text = _f.RazonSocial & vbCrLf & Catalogos.NombreComprobante(_f.TipoCbte) & " " & _f.NumeroFormateado &
                "  ·  " & Ui.Moneda(_f.Total) & If(_f.WhatsappEnviado.HasValue, "  (ya enviada el " & _f.WhatsappEnviado.Value.ToString("dd/MM") & ")", "")
            txtNumero.Text = _numeroOriginal
            chkGuardarNumero.Visible = False
            txtMensaje.Text = WhatsappService.MensajeFactura(_f, _cfg)
            lblPdf.Text = IO.Path.GetFileName(_ruta) & vbCrLf & "Arrastrame al chat"
            btnSaltear.Visible = _ids.Count > 1
            ' With 3 invoices, positions 0 and 1 show "Listo, siguiente →" and position 2 shows
            ' "Listo, lo envié".
            btnListo.Text = If(_pos < _ids.Count - 1, "Listo, siguiente →", "Listo, lo envié")
            ActualizarAyuda()

            ' Focuses the number box when the client has no stored number; otherwise focuses the
            ' open-chat button.
            If _numeroOriginal = "" Then txtNumero.Focus() Else btnAbrir.Focus()
        Catch ex As Exception
            Ui.MostrarError(ex)
            Siguiente()
        End Try
    End Sub

    Private Sub ActualizarAyuda()
        ' The WEB mode suggests dragging first, and the desktop app suggests pasting with Ctrl+V
        ' first.
        Dim web = CStr(Ui.ValorCombo(cboModo)) = "WEB"
        lblAyuda.Text = "2. Cuando se abra el chat, el PDF ya está copiado: " &
            If(web, "arrastrá la ficha verde al chat de WhatsApp Web (o probá pegar con Ctrl+V).",
                      "hacé clic en el chat y pegalo con Ctrl+V (o arrastrá la ficha verde).") & vbCrLf &
            "3. Apretá Enviar en WhatsApp y después ""Listo"" acá."
    End Sub

    Private Sub AbrirChat()
        Dim numero = txtNumero.Text.Trim()
        ' An unusable number focuses the box and throws before anything is saved, copied or
        ' opened.
        If WhatsappService.NormalizarNumero(numero) = "" Then
            txtNumero.Focus()
            Throw New Exception("Cargá el WhatsApp del cliente: código de área + número, sin 0 ni 15 (ej. 11 5555 1234).")
        End If
        ' Saves only when the typed number differs from the stored one and the box is checked.
        ' Updating _numeroOriginal keeps a second click from saving it again.
        If chkGuardarNumero.Visible AndAlso chkGuardarNumero.Checked Then
            FacturasRepo.GuardarWhatsappCliente(_f.ClienteId, numero)
            _numeroOriginal = numero
            chkGuardarNumero.Visible = False
        End If

        ' The PDF is copied before the chat opens, so it is ready to paste as soon as WhatsApp
        ' appears.
        WhatsappService.CopiarArchivo(_ruta)
        Dim modo = CStr(Ui.ValorCombo(cboModo))
        ' AbrirChat returns the mode it actually used. If that differs from the chosen mode, the
        ' desktop app was not found, so the combo and the user are updated to show WhatsApp Web
        ' was used.
        Dim usado = WhatsappService.AbrirChat(numero, txtMensaje.Text, modo)
        If usado <> modo Then
            Ui.SeleccionarCombo(cboModo, usado)
            Ui.Info("No se encontró la aplicación de WhatsApp en esta PC: se abrió WhatsApp Web en el navegador.")
        End If
        ' A fresh general configuration is loaded rather than _cfg, and the mode used is saved as
        ' WhatsappModo only when it changed, so later runs default to it.
        If WhatsappService.ModoWhatsapp(Configuracion.Cargar()) <> usado Then
            Dim c = Configuracion.Cargar()
            c.Establecer("WhatsappModo", usado)
            c.Guardar()
        End If
        btnListo.Focus()
    End Sub

    Private Sub ArrastrarPdf(sender As Object, e As MouseEventArgs)
        ' Only a left-button press on an existing file starts a drag, offering the PDF as a file
        ' drop with the Copy effect.
        If e.Button = MouseButtons.Left AndAlso _ruta <> "" AndAlso IO.File.Exists(_ruta) Then
            DoDragDrop(New DataObject(DataFormats.FileDrop, New String() {_ruta}), DragDropEffects.Copy)
        End If
    End Sub

    Private Sub MarcarYSeguir()
        ' _f is Nothing only before any invoice has loaded; in that case nothing is marked or
        ' counted.
        If _f IsNot Nothing Then
            FacturasRepo.MarcarWhatsappEnviado(_f.Id)
            _enviadas += 1
        End If
        Siguiente()
    End Sub

    ''' <summary>
    ''' Moves to the next invoice without marking the current one as sent.
    ''' </summary>
    Private Sub Saltear()
        Siguiente()
    End Sub
End Class
