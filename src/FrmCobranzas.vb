''' <summary>Seguimiento de cobranzas: facturas pendientes / vencidas / cobradas, y desde acá
''' se registra un cobro o se consulta qué se cobró y por qué medio.</summary>
Public Class FrmCobranzas
    Inherits Form

    ''' <summary>
    ''' Bound in Cargar to whatever CobrosRepo.ListarFacturas returns. Its column names ("Estado",
    ''' "Saldo", "Email", "Cliente" and the rest) are what Formato, the double-click handler and the
    ''' column tweaks in Cargar look up by name.
    ''' </summary>
    Private ReadOnly dgv As New DataGridView()
    ' Negrita de Estado y Saldo: se crea una vez, no en cada celda que se formatea.
    Private _negrita As Font
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly txtBuscar As New TextBox() With {.Width = 200}
    Private ReadOnly lblResumen As New Label() With {.Dock = DockStyle.Top, .Height = 36,
                                                    .Padding = New Padding(14, 0, 14, 0),
                                                    .TextAlign = ContentAlignment.MiddleLeft,
                                                    .Font = New Font("Segoe UI", 10.5F),
                                                    .BackColor = Color.FromArgb(242, 246, 251)}
    ''' <summary>
    ''' Filled in the same order as the options array, so index 0 is "A cobrar" (PENDIENTE), which
    ''' is the button OnShown checks.
    ''' </summary>
    Private ReadOnly _filtros As New List(Of RadioButton)
    ''' <summary>
    ''' Holds the Tag of the checked filter button and is passed as the state key to ListarFacturas.
    ''' Its initial value matches the first option, but nothing loads until OnShown checks that
    ''' button.
    ''' </summary>
    Private _estado As String = "PENDIENTE"

    Public Sub New()
        Text = "Cobranzas"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(1200, 660)
        MinimumSize = New Size(960, 480)
        StartPosition = FormStartPosition.CenterParent

        ' The default range covers the last two years up to today. Changing either date does not
        ' reload by itself; only Buscar, Enter or a filter change do.
        dtpDesde.Value = Date.Today.AddYears(-2)
        dtpHasta.Value = Date.Today

        ' ---- filtros de estado (botones tipo pestaña) ----
        Dim barra As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 48, .Padding = New Padding(10, 8, 10, 0), .WrapContents = False}
        ' Item1 is the state key sent to the repository (kept in Tag); Item2 is the button
        ' caption.
        Dim opciones As Tuple(Of String, String)() = {
            Tuple.Create("PENDIENTE", "A cobrar"),
            Tuple.Create("VENCIDA", "Vencidas"),
            Tuple.Create("COBRADA", "Cobradas"),
            Tuple.Create("TODAS", "Todas")}
        For Each op In opciones
            ' With Appearance.Button the radio buttons look like tabs. Because they share the same
            ' container (barra), checking one unchecks the others.
            Dim rb As New RadioButton() With {.Text = op.Item2, .Tag = op.Item1, .Appearance = Appearance.Button,
                                              .AutoSize = False, .Width = 120, .Height = 32,
                                              .TextAlign = ContentAlignment.MiddleCenter,
                                              .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10.0F),
                                              .Margin = New Padding(0, 0, 4, 0)}
            rb.FlatAppearance.CheckedBackColor = Ui.ColorAcento
            rb.FlatAppearance.BorderColor = Color.FromArgb(200, 214, 232)
            ' CheckedChanged fires both on the button losing the check and on the one gaining it.
            ' Only the newly checked button updates _estado and reloads, so each switch causes one
            ' Cargar. White text contrasts with the accent CheckedBackColor.
            AddHandler rb.CheckedChanged, Sub(s, e)
                                              Dim r = DirectCast(s, RadioButton)
                                              r.ForeColor = If(r.Checked, Color.White, Color.Black)
                                              If r.Checked Then
                                                  _estado = CStr(r.Tag)
                                                  Cargar()
                                              End If
                                          End Sub
            _filtros.Add(rb)
            barra.Controls.Add(rb)
        Next
        ' Empty fixed-width label used only as a spacer between the filters and the date fields.
        barra.Controls.Add(New Label() With {.Width = 20})
        barra.Controls.Add(New Label() With {.Text = "Desde", .AutoSize = True, .Margin = New Padding(3, 8, 3, 0)})
        barra.Controls.Add(dtpDesde)
        barra.Controls.Add(New Label() With {.Text = "Hasta", .AutoSize = True, .Margin = New Padding(8, 8, 3, 0)})
        barra.Controls.Add(dtpHasta)
        barra.Controls.Add(New Label() With {.Text = "Cliente / Nº", .AutoSize = True, .Margin = New Padding(8, 8, 3, 0)})
        barra.Controls.Add(txtBuscar)
        barra.Controls.Add(Ui.Boton("Buscar", AddressOf Cargar, 0))
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Suppressing the key stops Enter from being passed
                                              ' on to the form after the search has already run.
                                              e.SuppressKeyPress = True
                                              Cargar()
                                          End If
                                      End Sub

        ' ---- grilla ----
        Ui.ConfigurarGrilla(dgv, True)
        AddHandler dgv.CellFormatting, AddressOf Formato
        ' Row index -1 is the header and is ignored. Rows whose displayed Estado is "Cobrada"
        ' (display text, not the "COBRADA" filter key) open the payment list; any other row opens
        ' payment entry. Errors from FacturaSeleccionada or from a dialog constructor, such as
        ' FrmRegistrarCobro refusing an already paid invoice, are shown instead of propagating.
        AddHandler dgv.CellDoubleClick, Sub(s, e)
                                            If e.RowIndex < 0 Then Exit Sub
                                            Try
                                                If CStr(dgv.Rows(e.RowIndex).Cells("Estado").Value) = "Cobrada" Then
                                                    VerCobros()
                                                Else
                                                    RegistrarCobro()
                                                End If
                                            Catch ex As Exception
                                                Ui.MostrarError(ex)
                                            End Try
                                        End Sub

        Dim btnRegistrar = Ui.Boton("Registrar cobro...", AddressOf RegistrarCobro, 0)
        btnRegistrar.BackColor = Ui.ColorAcento
        btnRegistrar.ForeColor = Color.White
        btnRegistrar.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        ' Paired with CancelButton so that Esc or Cerrar closes the form.
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        CancelButton = btnCerrar

        ' dgv is added first so that its Fill docking takes only the space left after the docked
        ' controls added after it.
        Controls.Add(dgv)
        Controls.Add(lblResumen)
        Controls.Add(barra)
        Controls.Add(Ui.PanelBotones(btnCerrar,
                                     Ui.Boton("Cuentas de cobro...", Sub()
                                                                         Using f As New FrmCuentasCobro()
                                                                             f.ShowDialog(Me)
                                                                         End Using
                                                                     End Sub, 0),
                                     Ui.Boton("Ver factura", AddressOf VerFactura, 0),
                                     Ui.Boton("Cobros y recibos...", AddressOf VerCobros, 0),
                                     btnRegistrar))
    End Sub

    ''' <summary>
    ''' The first load is triggered here: checking the first filter fires its CheckedChanged
    ''' handler, which calls Cargar. The form is already visible by then, so an error surfaces over
    ''' it.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _filtros(0).Checked = True   ' "A cobrar"
    End Sub

    Private Sub Cargar()
        Try
            ' Replacing DataSource regenerates the columns, so the visibility, weight and
            ' alignment tweaks below must be reapplied after every load. They are guarded with
            ' Contains in case a column is absent.
            dgv.DataSource = CobrosRepo.ListarFacturas(_estado, txtBuscar.Text, dtpDesde.Value, dtpHasta.Value)
            If dgv.Columns.Contains("Email") Then dgv.Columns("Email").Visible = False
            If dgv.Columns.Contains("Cliente") Then dgv.Columns("Cliente").FillWeight = 170
            If dgv.Columns.Contains("Comprobante") Then dgv.Columns("Comprobante").FillWeight = 140
            If dgv.Columns.Contains("Días vencida") Then dgv.Columns("Días vencida").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' These totals come from the repository and ignore the current filters; only the final
            ' "En esta vista" count reflects the grid. For example, with 12 pending invoices of
            ' which 3 are overdue, the label reads "Pendiente de cobro: … (12 facturas) · Vencido:
            ' … (3) · En esta vista: n facturas". The overdue part is omitted when there are none.
            Dim t = CobrosRepo.TotalesPendientes()
            lblResumen.Text = "Pendiente de cobro: " & Ui.Moneda(t.Pendiente) & " (" & t.CantPendientes & " facturas)" &
                              If(t.CantVencidas > 0, "      ·      Vencido: " & Ui.Moneda(t.Vencido) & " (" & t.CantVencidas & ")", "") &
                              "      ·      En esta vista: " & dgv.Rows.Count & " facturas"
            lblResumen.ForeColor = If(t.CantVencidas > 0, Color.FromArgb(160, 40, 30), Color.Black)
        Catch ex As Exception
            Ui.MostrarError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every cell each time it is painted, so it only sets style properties and reuses the
    ''' cached bold font.
    ''' </summary>
    Private Sub Formato(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        Dim col = dgv.Columns(e.ColumnIndex).Name
        If _negrita Is Nothing Then _negrita = New Font(dgv.Font, FontStyle.Bold)
        If col = "Estado" Then
            ' Compares the displayed status text. Any status not listed, such as a plain pending
            ' invoice, gets the accent color.
            Select Case CStr(e.Value)
                Case "Cobrada" : e.CellStyle.ForeColor = Color.FromArgb(20, 128, 74)
                Case "Vencida" : e.CellStyle.ForeColor = Color.FromArgb(180, 30, 30)
                Case "Pago parcial" : e.CellStyle.ForeColor = Color.DarkOrange
                Case Else : e.CellStyle.ForeColor = Ui.ColorAcento
            End Select
            e.CellStyle.Font = _negrita
        ElseIf col = "Saldo" Then
            e.CellStyle.Font = _negrita
        End If
    End Sub

    ''' <summary>
    ''' A returned id of 0 is treated as no selection. The exception's message is what callers show
    ''' through Ui.MostrarError.
    ''' </summary>
    Private Function FacturaSeleccionada() As Integer
        Dim id = Ui.IdSeleccionado(dgv)
        If id = 0 Then Throw New Exception("Seleccioná una factura.")
        Return id
    End Function

    ''' <summary>
    ''' Reloads and reselects only when the dialog returns OK. The reload resets DataSource, so the
    ''' invoice must be selected again by id.
    ''' </summary>
    Private Sub RegistrarCobro()
        Dim id = FacturaSeleccionada()
        Using f As New FrmRegistrarCobro(id)
            If f.ShowDialog(Me) = DialogResult.OK Then
                Cargar()
                Ui.SeleccionarId(dgv, id)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reloads regardless of how the dialog closed, so any change made there is reflected, then
    ''' reselects the same invoice.
    ''' </summary>
    Private Sub VerCobros()
        Dim id = FacturaSeleccionada()
        Using f As New FrmCobrosFactura(id)
            f.ShowDialog(Me)
        End Using
        Cargar()
        Ui.SeleccionarId(dgv, id)
    End Sub

    Private Sub VerFactura()
        ' Loads the configuration fresh on each call and opens the value returned by ObtenerPdf
        ' with the system's default handler.
        Process.Start(New FacturacionService(Configuracion.Cargar()).ObtenerPdf(FacturaSeleccionada()))
    End Sub
End Class
