' Builds the main window: a logo panel, a three-column grid of large buttons that each open a
' module as a modal dialog, a status strip and a version strip with a clickable site link.
' ArmarMenu creates the buttons from the current configuration, so the collections button appears
' only when that option is on, and it is rebuilt after the configuration dialog closes.
' ActualizarEstado repaints the licence button and the status line from the licence state and
' configuration; it runs after each menu build, on first show, and after dialogs that can change
' either. On first show the form also offers the certificate assistant when no certificate file is
' found.
Imports System.IO

Public Class FrmPrincipal
    Inherits Form

    Public Sub New()
        Me.Text = "PelbeNia - Software para facturación electrónica"
        Me.Font = Ui.FuenteBase
        Me.Icon = Ui.IconoApp
        Me.ClientSize = New Size(1080, 540)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.BackColor = Color.White

        ' --- panel izquierdo: logo de PelbeNia ---
        Dim panelLogo As New Panel With {
            .Dock = DockStyle.Left, .Width = 340, .BackColor = Color.FromArgb(242, 246, 251), .Padding = New Padding(24)}
        Dim pctLogo As New PictureBox With {
            .Image = Ui.LogoApp(),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent}
        panelLogo.Controls.Add(pctLogo)

        ' --- grilla de botones ---
        grilla = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 4,
            .Padding = New Padding(20, 20, 20, 12)}
        ' Each pass adds one percent column and one percent row; the fourth row, added below, has
        ' a fixed height for the utility buttons.
        For c = 1 To 3
            grilla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
            grilla.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33F))
        Next
        grilla.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))  ' fila inferior de utilidades

        ' ArmarMenu calls ActualizarEstado, which sets lblEstado's text before that label is
        ' styled and added below.
        ArmarMenu()

        ' --- barra de estado inferior ---
        lblEstado.Dock = DockStyle.Bottom
        lblEstado.Height = 32
        lblEstado.TextAlign = ContentAlignment.MiddleCenter
        lblEstado.BackColor = Color.FromArgb(234, 239, 246)

        ' --- barra de versión (con el sitio) ---
        Dim lblVersion As New LinkLabel With {
            .Dock = DockStyle.Bottom, .Height = 28,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.DimGray,
            .BackColor = Color.FromArgb(248, 248, 248),
            .LinkColor = Ui.ColorAcento,
            .ActiveLinkColor = Ui.ColorAcento}
        Dim partePrefijo As String = "Versión " & Ui.Version & "  ·  powered by Ejemplo Desarrollos - "
        lblVersion.Text = partePrefijo & "www.desarrollos.example"
        ' The link area starts right after the prefix and spans only the site text, so the version
        ' text is not clickable.
        lblVersion.LinkArea = New LinkArea(partePrefijo.Length, "www.desarrollos.example".Length)
        AddHandler lblVersion.LinkClicked,
            Sub(s, e) AbrirSitio()

        ' Docking runs from the last-added control backwards, so the version strip sits at the
        ' very bottom, the status strip above it, the logo on the left, and the grid fills the
        ' rest.
        Me.Controls.Add(grilla)
        Me.Controls.Add(panelLogo)
        Me.Controls.Add(lblEstado)
        Me.Controls.Add(lblVersion)
    End Sub

    Private Sub ArmarMenu()
        grilla.SuspendLayout()
        ' The list copy lets controls be removed while iterating; removing and disposing them
        ' keeps a rebuild from stacking duplicate buttons.
        For Each c In grilla.Controls.Cast(Of Control).ToList
            grilla.Controls.Remove(c)
            c.Dispose()
        Next

        Dim botones As New List(Of Button) From {
            BotonMenu("Clientes y conceptos", Sub() Abrir(New FrmClientes())),
            BotonMenu("Facturación", Sub() Abrir(New FrmFacturacion())),
            BotonMenu("Comprobantes emitidos" & vbCrLf & "y notas de crédito", Sub() Abrir(New FrmFacturas(Nothing)))}

        Dim usarCobranzas As Boolean = False
        ' If the configuration cannot be read, the collections button is simply left out and the
        ' menu still builds.
        Try
            usarCobranzas = Configuracion.Cargar().UsarCobranzas
        Catch
        End Try
        If usarCobranzas Then
            botones.Add(BotonMenu("Cobranzas" & vbCrLf & "(a cobrar / cobradas)", Sub() Abrir(New FrmCobranzas())))
        End If
        botones.Add(BotonMenu("Tablero" & vbCrLf & "(gráficos)", Sub() Abrir(New FrmDashboard())))
        botones.Add(BotonMenu("Listado para" & vbCrLf & "el contador", Sub() Abrir(New FrmListadoContador())))
        botones.Add(BotonMenu("Configuración", Sub()
                                                   Abrir(New FrmConfiguracion())
                                                   ActualizarEstado()
                                                   ' Deferred with BeginInvoke because this handler
                                                   ' runs inside a button that ArmarMenu disposes; the
                                                   ' rebuild happens after the click has finished.
                                                   BeginInvoke(New Action(AddressOf ArmarMenu))
                                               End Sub))
        botones.Add(BotonMenu("Copia de seguridad" & vbCrLf & "(exportar / importar)", Sub() Abrir(New FrmRespaldo())))

        ' Kept in a field so ActualizarEstado can restyle it; each rebuild replaces it with the
        ' new button.
        btnLicencia = BotonMenu("Licencia", Sub()
                                                Abrir(New FrmLicencia())
                                                ActualizarEstado()
                                            End Sub)
        botones.Add(btnLicencia)

        For i = 0 To botones.Count - 1
            ' Column is i Mod 3 and row is i \ 3: with eight buttons the licence button (index 7)
            ' lands in column 1 of row 2, and with collections enabled (index 8) it lands in
            ' column 2.
            grilla.Controls.Add(botones(i), i Mod 3, i \ 3)
        Next

        ' --- utilidades abajo ---
        Dim btnAct = Ui.Boton("Buscar actualizaciones", New Action(AddressOf Actualizador.Buscar), 0)
        Dim btnAcerca = Ui.Boton("Acerca de", Sub() Abrir(New FrmAcercaDe()), 0)
        For Each bu In {btnAct, btnAcerca}
            bu.AutoSize = False
            bu.Dock = DockStyle.Fill
            bu.Margin = New Padding(6, 8, 6, 4)
        Next
        ' The utility buttons go in columns 0 and 2 of the fixed-height row, leaving the middle
        ' cell empty.
        grilla.Controls.Add(btnAct, 0, 3)
        grilla.Controls.Add(btnAcerca, 2, 3)

        grilla.ResumeLayout()
        ' Run after the grid is rebuilt so the new licence button gets its text and colours.
        ActualizarEstado()
    End Sub

    ''' <summary>Abre el sitio de la desarrolladora en el navegador.</summary>
    Public Shared Sub AbrirSitio()
        Try
            ' Opens the address with the system's default handler; any failure is ignored.
            Process.Start("https://www.desarrollos.example")
        Catch
        End Try
    End Sub

    Private Function BotonMenu(texto As String, accion As Action) As Button
        Dim b = Ui.Boton(texto, accion, 0)
        b.AutoSize = False
        b.Dock = DockStyle.Fill
        b.Font = New Font("Segoe UI", 11.5F)
        b.Margin = New Padding(6)
        b.BackColor = Color.White
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Color.FromArgb(200, 214, 232)
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(232, 240, 252)
        Return b
    End Function

    Private Sub Abrir(f As Form)
        ' Each click builds a new form instance, and Using disposes it once the modal dialog
        ' closes.
        Using f
            f.ShowDialog(Me)
        End Using
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ActualizarEstado()
        OfrecerAsistente()
    End Sub

    ''' <summary>
    ''' Si el certificado todavía no está configurado, ofrece abrir el asistente
    ''' guiado de ARCA.
    ''' </summary>
    Private Sub OfrecerAsistente()
        Try
            Dim cfg = Configuracion.Cargar()
            ' A non-empty path to an existing file means the certificate is set up, so nothing is
            ' offered.
            If cfg.CertificadoPath <> "" AndAlso File.Exists(cfg.CertificadoPath) Then Exit Sub
            If Not Ui.Confirmar("Todavía no configuraste el certificado de ARCA." & vbCrLf & vbCrLf &
                "¿Querés abrir el asistente que te guía para generarlo, crear el alias, vincular los servicios y dar de alta el punto de venta?",
                "Confirmar") Then Exit Sub
            Using f As New FrmAsistenteArca(0)
                f.ShowDialog(Me)
            End Using
            ' Refreshed because the assistant may have changed the configuration shown in the
            ' status line.
            ActualizarEstado()
        Catch ex As Exception
            Ui.MostrarError(ex)
        End Try
    End Sub

    Private Sub ActualizarEstado()
        ' Estado de la licencia (modo Free vs Pro)
        Try
            ' Any error here is ignored, leaving the licence button with its current text.
            Dim est = Licencia.Estado()
            If est.EsPro Then
                btnLicencia.Text = "Licencia:" & vbCrLf & "PelbeNia Pro"
                btnLicencia.BackColor = Color.White
                btnLicencia.ForeColor = SystemColors.ControlText
            Else
                ' Plan Free (posiblemente con períodos de prueba)
                Dim prueba = Licencia.Prueba(Configuracion.Cargar())
                Dim parte As String
                ' Example: a trial that is not validated and whose Vence date is yesterday shows
                ' "prueba terminada"; with no Vence date it falls through to the monthly free
                ' limit.
                If prueba.Validado Then
                    ' Período de prueba vigente: mostramos los días restantes.
                    parte = "quedan " & prueba.DiasRestantes & " días de prueba"
                ElseIf prueba.Vence.HasValue AndAlso prueba.Vence.Value <= Date.Today Then
                    parte = "prueba terminada"
                Else
                    ' Sin prueba vigente.
                    parte = Licencia.LimiteFree & " por mes"
                End If
                btnLicencia.Text = "Plan Free (" & parte & ")" & vbCrLf & "Pasar a Pro"
                btnLicencia.BackColor = Color.FromArgb(255, 244, 222)
                btnLicencia.ForeColor = Color.FromArgb(140, 80, 0)
            End If
        Catch
        End Try

        ' Estado de la facturación
        Try
            Dim cfg = Configuracion.Cargar()
            ' A CUIT of 0 is treated as not yet entered.
            If cfg.CuitEmisor = 0 Then
                lblEstado.Text = "Falta cargar tu CUIT: abrí Configuración → Emisores o el asistente de ARCA."
                lblEstado.ForeColor = Color.DarkOrange
            Else
                Dim cant = EmisoresRepo.CantidadActivos()
                ' With two active emitters the line reads the mode, "2 CUIT" and the main CUIT;
                ' with one or none it shows the main CUIT and the point of sale.
                lblEstado.Text = (If(cfg.Produccion, "PRODUCCIÓN", "HOMOLOGACIÓN (pruebas)") &
                    If(cant > 1, "  ·  " & cant & " CUIT (principal " & Catalogos.FormatearCuit(cfg.CuitEmisor) & ")", "  ·  CUIT " & Catalogos.FormatearCuit(cfg.CuitEmisor) & "  ·  PV " & cfg.PuntoVenta))
                lblEstado.ForeColor = If(cfg.Produccion, Color.DarkGreen, Color.DarkOrange)
            End If
        Catch ex As Exception
            ' Every exception in this block, whatever its cause, is reported with this message and
            ' then shown in detail.
            lblEstado.Text = "No se pudo conectar a la base de datos."
            lblEstado.ForeColor = Color.DarkRed
            Ui.MostrarError(ex)
        End Try
    End Sub

End Class
