' Builds a modal licence dialog that says whether this machine runs the Pro or Free plan, shows
' the machine ID for copying, and offers buying or activating. The constructor only lays out the
' controls. OnShown fills them, first from the local licence state through Mostrar, then, for Free
' only, from two background queries whose results go to MostrarPrueba and MostrarUso. Activar uses
' one button either to validate an existing Pro licence or to activate a new one, then calls
' Mostrar again so the labels match the new state.
Partial Public Class FrmLicencia

    ''' <summary>Pantalla de estado de la licencia y del uso del mes: el uso
    ''' (progreso hacia los comprobantes del Free), el período de prueba,
    ''' el ID de este equipo y los controles para comprar o activar.</summary>
    Public Sub New()
        Text = "Licencia de PelbeNia"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(820, 390)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White

        Dim principal As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1,
                                                   .Padding = New Padding(22, 18, 22, 6)}
        principal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0!))
        principal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0!))
        principal.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        '──────────────── Columna de información (plan, prueba y uso del mes) ────────────────
        Dim columnaInfo As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        columnaInfo.Controls.Add(lblPlan)
        columnaInfo.Controls.Add(lblDetalle)
        lblPrueba.Margin = New Padding(3, 12, 3, 0)
        columnaInfo.Controls.Add(lblPrueba)
        lblUso.Margin = New Padding(3, 16, 3, 4)
        columnaInfo.Controls.Add(lblUso)
        columnaInfo.Controls.Add(barra)

        '──────────────── Columna del ID del equipo ────────────────
        Dim columnaId As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
                                                   .WrapContents = False, .Padding = New Padding(16, 0, 0, 0)}
        columnaId.Controls.Add(New Label With {.Text = "ID de este equipo", .AutoSize = True,
                                               .Font = New Font("Segoe UI", 9.5!, FontStyle.Bold),
                                               .Margin = New Padding(3, 8, 3, 4)})
        ' The copy button reads the text box instead of IdEquipo again, so it copies exactly what
        ' is displayed.
        txtId.Text = Licencia.IdEquipo
        columnaId.Controls.Add(txtId)
        Dim btnCopiarId As Button = Ui.Boton("Copiar ID", Sub()
                                                              Clipboard.SetText(txtId.Text)
                                                              Ui.Info("ID copiado: " & txtId.Text)
                                                          End Sub, 0)
        columnaId.Controls.Add(btnCopiarId)
        columnaId.Controls.Add(New Label With {
            .AutoSize = True, .MaximumSize = New Size(320, 0), .ForeColor = Color.DimGray,
            .Margin = New Padding(3, 12, 3, 3),
            .Text = "La licencia Pro es para esta computadora. Si cambiás de equipo o reinstalás " &
                    "Windows, escribinos con el ID nuevo y te la transferimos."})
        principal.Controls.Add(columnaInfo, 0, 0)
        principal.Controls.Add(columnaId, 1, 0)

        '──────────────── Barra de botones ────────────────
        btnComprar = Ui.Boton("Comprar PelbeNia Pro", AddressOf Comprar, 0)
        btnComprar.BackColor = Ui.ColorAcento
        btnComprar.ForeColor = Color.White
        btnComprar.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        btnActivar = Ui.Boton("Ya pagué: activar", AddressOf Activar, 0)
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 110, .Height = 32,
                                          .DialogResult = DialogResult.OK, .Margin = New Padding(4)}
        ' Because the close button carries DialogResult.OK, pressing Escape closes the dialog with
        ' OK rather than Cancel.
        CancelButton = btnCerrar
        Dim barraBotones As FlowLayoutPanel = Ui.PanelBotones(btnCerrar, btnActivar, btnComprar)
        barraBotones.Height = 56
        barraBotones.BackColor = Color.FromArgb(242, 246, 251)

        Controls.Add(principal)
        Controls.Add(barraBotones)
    End Sub

    Private Sub Mostrar()
        ' The state is read once for the plan and detail text; in the Free branch the usage and
        ' trial labels are left untouched because OnShown fills them afterwards.
        Dim e As EstadoLicencia = Licencia.Estado()
        If e.EsPro Then
            lblPlan.Text = "PelbeNia Pro"
            lblDetalle.Text = "Sin límite de comprobantes." & vbCrLf &
                              "Licencia " & e.Codigo & If(e.FechaCompra.HasValue, ", activada el " & e.FechaCompra.Value.ToString("dd/MM/yyyy"), "") &
                              If(e.Email <> "", " (" & e.Email & ")", "") & "." & vbCrLf &
                              "CUIT registrados en la licencia: " & Licencia.CuitsPro().Count & " de " & Licencia.LimiteCuitsPro & "."
            ' Clearing these labels and hiding the bar and purchase button means a call after a
            ' successful activation removes the Free-only information.
            lblUso.Text = ""
            lblPrueba.Text = ""
            barra.Visible = False
            btnComprar.Visible = False
            ' The button is relabelled here, so the same Activar handler acts as validation for
            ' Pro and as activation for Free.
            btnActivar.Text = "Validar licencia"
        Else
            lblPlan.Text = "Plan Free"
            lblDetalle.Text = "Hasta " & Licencia.LimiteFree & " comprobantes por mes " &
                              "(facturas y notas de crédito), desde un solo CUIT, durante el período de prueba. " &
                              "Con PelbeNia Pro emitís sin límites ni vencimiento, desde hasta " &
                              Licencia.LimiteCuitsPro & " CUIT, con un único pago." &
                              If(e.Aviso <> "", vbCrLf & vbCrLf & "⚠ " & e.Aviso, "")
            barra.Visible = True
            btnComprar.Visible = True
            btnActivar.Text = "Ya pagué: activar"
        End If
        ' The key warning is appended after either branch has set the text, so it shows for both
        ' plans.
        If Not Licencia.ClaveConfigurada Then
            lblDetalle.Text &= vbCrLf & vbCrLf &
                               "⚠ Falta configurar la clave pública de licencias (Servicios\Licencia.vb)."
        End If
    End Sub

    Private Sub MostrarPrueba(p As EstadoPrueba, motivo As String)
        ' A non-empty block reason takes precedence over the trial countdown and is shown in dark
        ' red; with no reason and an unvalidated trial the label is left blank.
        If motivo <> "" Then
            lblPrueba.Text = "⚠ " & motivo
            lblPrueba.ForeColor = Color.DarkRed
        Else
            If p.Validado Then
                ' This relies on Vence having a value whenever Validado is true.
                lblPrueba.Text = "Período de prueba: quedan " & p.DiasRestantes & " días" &
                                 " (hasta el " & p.Vence.Value.ToString("dd/MM/yyyy") & ")."
                ' The colour changes at 30 remaining days: 45 days shows in the accent colour, 30
                ' or fewer in orange.
                lblPrueba.ForeColor = If(p.DiasRestantes <= 30, Color.DarkOrange, Ui.ColorAcento)
            Else
                lblPrueba.Text = ""
            End If
        End If
    End Sub

    Private Sub MostrarUso(uso As Integer)
        lblUso.Text = "Este mes: " & uso & " de " & Licencia.LimiteFree & " comprobantes"
        ' ProgressBar.Value throws above Maximum (LimiteFree in the designer), so usage is clamped;
        ' with 27 invoices the bar stops at 20 while the label still reads "27 de 20".
        barra.Value = Math.Min(barra.Maximum, uso)
        ' The label is red at or above the Free limit, orange from 16 upward and black below; the
        ' 16 threshold is fixed and does not follow LimiteFree.
        lblUso.ForeColor = If(uso >= Licencia.LimiteFree, Color.DarkRed,
                              If(uso >= 16, Color.DarkOrange, Color.Black))
    End Sub

    Private Sub Comprar()
        Try
            ' Any exception from opening the page is swallowed, so the instructions below appear
            ' whether or not the browser opened.
            Process.Start(Licencia.UrlCompra())
        Catch
        End Try
        Ui.Info("Se abrió la página de compra con el ID de este equipo." & vbCrLf & vbCrLf &
                "Cuando termines de pagar con Mercado Pago, volvé acá y tocá ""Ya pagué: activar"".")
    End Sub

    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Mostrar()
        ' Pro needs no trial or usage figures, and Mostrar has already cleared those labels and
        ' hidden the bar.
        If Licencia.EsPro Then Exit Sub
        ' Uso y prueba del plan Free: pueden demorar.
        lblUso.Text = "Calculando el uso de este mes..."
        lblPrueba.Text = "Consultando el período de prueba..."
        Dim cfg As Configuracion = Configuracion.Cargar()
        Try
            ' The awaits resume on the UI thread, so the labels are set directly afterwards; each
            ' query has its own Try, so a failed trial lookup still lets usage be calculated and a
            ' failure blanks only its own label.
            Dim motivo As String = Await Task.Run(Function() Licencia.MotivoBloqueoFree(cfg))
            MostrarPrueba(Licencia.Prueba(Configuracion.Cargar()), motivo)
        Catch
            lblPrueba.Text = ""
        End Try
        Try
            Dim uso As Integer = Await Task.Run(Function() Licencia.UsoDelMes(cfg))
            MostrarUso(uso)
        Catch
            lblUso.Text = ""
        End Try
    End Sub

    Private Async Sub Activar()
        ' Disabling the button stops a second click from starting another validation or activation
        ' while the background task runs; Finally re-enables it and clears the wait cursor even
        ' after an error.
        btnActivar.Enabled = False
        UseWaitCursor = True
        Try
            ' El mismo modal sirve para validar una licencia Pro ya activada
            ' o para activar una clave nueva.
            Dim msg As String
            If Licencia.Estado().EsPro Then
                Await Task.Run(Sub() Licencia.ValidarOnline())
                ' The state is read again after online validation, so if the licence is no longer
                ' Pro the user sees its warning instead of the success message.
                msg = If(Licencia.Estado().EsPro, "La licencia está activa.", Licencia.Estado().Aviso)
            Else
                msg = Await Task.Run(Of String)(Function() Licencia.Activar())
            End If
            ' Refreshing before the message box lets the dialog already show the new plan while
            ' the message is on screen.
            Mostrar()
            Ui.Info(msg)
        Catch ex As Exception
            Ui.MostrarError(ex)
        Finally
            btnActivar.Enabled = True
            UseWaitCursor = False
        End Try
    End Sub

End Class
