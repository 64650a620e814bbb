''' <summary>
''' Builds a billing dashboard and fills it from the Estadisticas queries for the year chosen in the
''' header combo. The constructor lays out three docked areas: a header, a row of four or five
''' summary cards, and a body holding the monthly chart, the yearly chart and the top-clients grid.
''' Cargar refills all of them on first show and again whenever the year or the issuer changes.
''' During each load it sets the shared Estadisticas.FiltroEmisor and resets it to 0 at the end.
''' Cards are addressed by index into _tarjetas, which follows their column order.
''' </summary>
Public Class FrmDashboard

    ''' <summary>
    ''' Culture used for month names, for the percentage text in Variacion and for the currency
    ''' format of the grid.
    ''' </summary>
    Private Shared ReadOnly AR As New Globalization.CultureInfo("es-AR")
    ''' <summary>
    ''' Short month labels, where index 0 is January; this matches grafMes.Resaltado, which is set
    ''' to month minus one.
    ''' </summary>
    Private Shared ReadOnly Meses() As String = {"Ene", "Feb", "Mar", "Abr", "May", "Jun", "Jul", "Ago", "Sep", "Oct", "Nov", "Dic"}

    ''' <summary>
    ''' Title, value and detail labels of each card, in creation order, which is also left-to-right
    ''' column order, so Tarjeta(i) writes to column i.
    ''' </summary>
    Private ReadOnly _tarjetas As New List(Of Tuple(Of Label, Label, Label))
    ''' <summary>
    ''' Read once in the constructor so the number of card columns and whether Cargar fills card 4
    ''' always agree.
    ''' </summary>
    Private _usarCobranzas As Boolean

    Public Sub New()
        Text = "Tablero de facturación"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(1220, 740)
        MinimumSize = New Size(1000, 640)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(242, 246, 251)

        ' ── Encabezado ──
        Dim encabezado As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = Color.FromArgb(11, 42, 91)}
        Dim lblTitulo As New Label With {
            .Text = "Tablero de facturación", .AutoSize = True, .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold), .Location = New Point(20, 13)}
        Dim derecha As New FlowLayoutPanel With {
            .Dock = DockStyle.Right, .AutoSize = True, .WrapContents = False,
            .Padding = New Padding(0, 13, 14, 0), .BackColor = Color.Transparent}
        derecha.Controls.Add(New Label With {.Text = "Año", .AutoSize = True, .ForeColor = Color.White,
                                             .Margin = New Padding(3, 8, 6, 0), .Font = New Font("Segoe UI", 10.5F)})
        derecha.Controls.Add(cboAnio)
        ' The issuer combo is added and wired only when it has more than two items; Cargar still
        ' reads its value either way.
        If cboEmisor.Items.Count > 2 Then
            cboEmisor.Width = 260
            cboEmisor.Font = New Font("Segoe UI", 10.5F)
            cboEmisor.Margin = New Padding(14, 0, 0, 0)
            derecha.Controls.Add(cboEmisor)
            AddHandler cboEmisor.SelectedIndexChanged, Sub() Cargar()
        End If
        Dim btnListado As Button = Ui.Boton("Listado para el contador",
            Sub()
                Using f As New FrmListadoContador
                    f.ShowDialog(Me)
                End Using
            End Sub, 0)
        btnListado.Margin = New Padding(14, 0, 0, 0)
        btnListado.BackColor = Color.White
        derecha.Controls.Add(btnListado)
        encabezado.Controls.Add(lblTitulo)
        encabezado.Controls.Add(derecha)

        ' ── Fila de tarjetas ──
        _usarCobranzas = Configuracion.Cargar().UsarCobranzas
        ' Column widths are split evenly, e.g. five cards get 20 % each and four get 25 %.
        Dim cant = If(_usarCobranzas, 5, 4)
        Dim fila As New TableLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 118, .ColumnCount = cant, .RowCount = 1,
            .Padding = New Padding(12, 12, 12, 0)}
        For i = 0 To cant - 1
            fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / cant))
            ' NuevaTarjeta appends to _tarjetas as it builds, so this loop fixes the index of each
            ' card.
            fila.Controls.Add(NuevaTarjeta(), i, 0)
        Next
        fila.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' ── Cuerpo: gráfico grande arriba + gráfico por año y top clientes abajo ──
        Dim cuerpo As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .Padding = New Padding(12, 8, 12, 12)}
        cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        cuerpo.RowStyles.Add(New RowStyle(SizeType.Percent, 56))
        cuerpo.RowStyles.Add(New RowStyle(SizeType.Percent, 44))
        Dim cajaMes = Caja(grafMes)
        cuerpo.Controls.Add(cajaMes, 0, 0)
        cuerpo.SetColumnSpan(cajaMes, 2)
        cuerpo.Controls.Add(Caja(grafAnio), 0, 1)
        Ui.ConfigurarGrilla(grillaTop, True)
        grillaTop.BackgroundColor = Color.White
        grillaTop.BorderStyle = BorderStyle.None
        grillaTop.RowHeadersVisible = False
        Dim cajaTop = Caja(grillaTop)
        cajaTop.Controls.Add(lblTop)
        cuerpo.Controls.Add(cajaTop, 1, 1)

        ' WinForms docks the last-added control first, so the header takes the top edge, the card
        ' row sits below it, and the body fills what is left.
        Controls.Add(cuerpo)
        Controls.Add(fila)
        Controls.Add(encabezado)

        ' ── Selector de año: desde el primer año con facturación hasta el actual ──
        Dim primerAnio = Db.Escalar("SELECT MIN(YEAR(Fecha)) FROM Facturas WHERE Estado = 'Aprobada'")
        Dim desde = If(IsDBNull(primerAnio) OrElse primerAnio Is Nothing, Date.Today.Year, CInt(primerAnio))
        ' Years are listed newest first. Math.Min keeps at least the current year when the first
        ' year is later than today; e.g. a first year three years back gives four items.
        For a = Date.Today.Year To Math.Min(desde, Date.Today.Year) Step -1
            cboAnio.Items.Add(a)
        Next
        ' The handler is attached only after this line, so selecting index 0 here does not trigger
        ' a load; the first load happens in OnShown.
        cboAnio.SelectedIndex = 0
        AddHandler cboAnio.SelectedIndexChanged, Sub() Cargar()
    End Sub

    ''' <summary>
    ''' Docking follows reverse order of addition: the 4-pixel accent strip takes the left edge
    ''' first, then the title and value stack at the top, and the detail label fills the rest.
    ''' </summary>
    Private Function NuevaTarjeta() As Control
        Dim p As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
                                 .Margin = New Padding(6), .Padding = New Padding(16, 10, 12, 8)}
        Dim lblT As New Label With {.Dock = DockStyle.Top, .Height = 22, .ForeColor = Color.DimGray,
                                    .Font = New Font("Segoe UI", 9.5F)}
        Dim lblV As New Label With {.Dock = DockStyle.Top, .Height = 40, .ForeColor = Color.FromArgb(11, 42, 91),
                                    .Font = New Font("Segoe UI", 17, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
        Dim lblD As New Label With {.Dock = DockStyle.Fill, .ForeColor = Color.Gray, .Font = New Font("Segoe UI", 8.5F)}
        p.Controls.Add(lblD)
        p.Controls.Add(lblV)
        p.Controls.Add(lblT)
        p.Controls.Add(New Panel With {.Dock = DockStyle.Left, .Width = 4, .BackColor = Color.FromArgb(21, 101, 216)})
        _tarjetas.Add(Tuple.Create(lblT, lblV, lblD))
        Return p
    End Function

    Private Shared Function Caja(contenido As Control) As Panel
        Dim p As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(6),
                                 .Padding = New Padding(14, 10, 14, 10)}
        p.Controls.Add(contenido)
        Return p
    End Function

    ''' <summary>
    ''' A colorDetalle left at its default equals Nothing (Color.Empty), and that case is shown in
    ''' gray.
    ''' </summary>
    Private Sub Tarjeta(i As Integer, titulo As String, valor As String, detalle As String,
                        Optional colorDetalle As Color = Nothing)
        _tarjetas(i).Item1.Text = titulo
        _tarjetas(i).Item2.Text = valor
        _tarjetas(i).Item3.Text = detalle
        _tarjetas(i).Item3.ForeColor = If(colorDetalle = Nothing, Color.Gray, colorDetalle)
    End Sub

    ''' <summary>
    ''' Loading after the form is visible lets the wait cursor and any error message appear over the
    ''' shown dashboard.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Cargar()
    End Sub

    ''' <summary>
    ''' Returns empty text when the previous total is zero or negative, which avoids dividing by
    ''' zero and lets callers show a count instead. For example, 120 against 100 gives "▲ 20,0 % …"
    ''' in green, and 80 against 100 gives "▼ 20,0 % …" in red; the comma comes from es-AR.
    ''' </summary>
    Private Shared Function Variacion(actual As Decimal, anterior As Decimal, texto As String) As Tuple(Of String, Color)
        If anterior <= 0 Then Return Tuple.Create("", Color.Gray)
        Dim pct = (actual - anterior) / anterior * 100
        Dim flecha = If(pct >= 0, "▲ ", "▼ ")
        Return Tuple.Create(flecha & Math.Abs(pct).ToString("N1", AR) & " % " & texto,
                            If(pct >= 0, Color.FromArgb(20, 128, 74), Color.FromArgb(190, 50, 40)))
    End Function

    Private Sub Cargar()
        Try
            Cursor = Cursors.WaitCursor
            ' Set before any Estadisticas call below; the Finally block resets it so the issuer
            ' filter only lasts for this load.
            Estadisticas.FiltroEmisor = CInt(If(Ui.ValorCombo(cboEmisor), 0))
            Dim anio = CInt(cboAnio.SelectedItem)
            Dim hoy = Date.Today
            Dim inicioMes = New Date(hoy.Year, hoy.Month, 1)

            ' ── Tarjetas: mes actual vs mismo día del mes anterior, mes anterior completo ──
            Dim mesActual = Estadisticas.ResumenEntre(inicioMes, inicioMes.AddMonths(1).AddDays(-1))
            Dim mesAnterior = Estadisticas.ResumenEntre(inicioMes.AddMonths(-1), inicioMes.AddDays(-1))
            ' Previous month from its 1st up to today's day number, clamped to that month's
            ' length: on the 31st, against a 30-day month, the range ends on the 30th.
            Dim mesMismoDia = Estadisticas.ResumenEntre(inicioMes.AddMonths(-1), inicioMes.AddMonths(-1).AddDays(
                                Math.Min(hoy.Day, Date.DaysInMonth(inicioMes.AddMonths(-1).Year, inicioMes.AddMonths(-1).Month)) - 1))
            Dim varMes = Variacion(mesActual.Total, mesMismoDia.Total, "vs. mismo día del mes anterior")
            ' Without a usable comparison, the detail shows this month's invoice count instead.
            Tarjeta(0, "Este mes (" & AR.DateTimeFormat.GetMonthName(hoy.Month) & ")",
                    Ui.Moneda(mesActual.Total), If(varMes.Item1 <> "", varMes.Item1, mesActual.Facturas & " facturas"), varMes.Item2)
            Tarjeta(1, "Mes anterior", Ui.Moneda(mesAnterior.Total),
                    mesAnterior.Facturas & " facturas" & If(mesAnterior.NotasCredito > 0, " · " & mesAnterior.NotasCredito & " notas de crédito", ""))

            ' ── Tarjetas: año seleccionado vs el mismo lapso del año anterior ──
            Dim anioSel = Estadisticas.ResumenEntre(New Date(anio, 1, 1), New Date(anio, 12, 31))
            ' Cut-off is today for the current year and the year end for past years; the previous
            ' year is summed up to the same month and day, clamped, so a February 29 cut-off
            ' becomes February 28.
            Dim corteAnio = If(anio = hoy.Year, hoy, New Date(anio, 12, 31))
            Dim anioPrevio = Estadisticas.ResumenEntre(New Date(anio - 1, 1, 1),
                                                       New Date(anio - 1, corteAnio.Month, Math.Min(corteAnio.Day, Date.DaysInMonth(anio - 1, corteAnio.Month))))
            Dim varAnio = Variacion(anioSel.Total, anioPrevio.Total, "vs. " & (anio - 1) & If(anio = hoy.Year, " a la misma fecha", ""))
            Tarjeta(2, "Facturado en " & anio, Ui.Moneda(anioSel.Total),
                    If(varAnio.Item1 <> "", varAnio.Item1, anioSel.Facturas & " facturas a " & anioSel.Clientes & " clientes"), varAnio.Item2)
            ' Divisor for the average: months begun so far in the current year (the current month
            ' counts in full), otherwise 12. For example, 600 000 by month 3 gives 200 000.
            Dim mesesConVentas = If(anio = hoy.Year, hoy.Month, 12)
            Dim sinEnviar = Estadisticas.SinEnviar(New Date(anio, 1, 1), New Date(anio, 12, 31))
            Tarjeta(3, "Promedio mensual " & anio, Ui.Moneda(Math.Round(anioSel.Total / mesesConVentas, 2)),
                    anioSel.Facturas & " facturas · " & anioSel.NotasCredito & " NC" & If(sinEnviar > 0, " · " & sinEnviar & " sin enviar por mail", ""))

            ' ── A cobrar (solo módulo Cobranzas activo): total pendiente, no depende del año ──
            If _usarCobranzas Then
                Dim pend = CobrosRepo.TotalesPendientes()
                Tarjeta(4, "A cobrar", Ui.Moneda(pend.Pendiente),
                        If(pend.CantVencidas > 0,
                           pend.CantVencidas & " vencidas por " & Ui.Moneda(pend.Vencido),
                           pend.CantPendientes & " facturas pendientes"),
                        If(pend.CantVencidas > 0, Color.FromArgb(190, 50, 40), Color.Gray))
            End If

            ' ── Gráfico mes a mes (resaltando el mes en curso si el año seleccionado es este) ──
            grafMes.Titulo = "Facturación mensual " & anio & " (neto de notas de crédito)"
            grafMes.NombreSerie = anio.ToString()
            grafMes.NombreComparacion = (anio - 1).ToString()
            ' Zero-based month to highlight, or -1 when a past year is selected.
            grafMes.Resaltado = If(anio = hoy.Year, hoy.Month - 1, -1)
            ' The selected year is plotted with the previous year as the comparison series.
            grafMes.Cargar(Meses, Estadisticas.PorMes(anio), Estadisticas.PorMes(anio - 1))

            ' ── Facturación por año (últimos 6 años) ──
            Dim porAnio = Estadisticas.PorAnio(Math.Max(anio, hoy.Year), 6)
            grafAnio.Resaltado = porAnio.Keys.ToList().IndexOf(anio)
            grafAnio.Cargar(porAnio.Keys.Select(Function(k) k.ToString()).ToArray(), porAnio.Values.ToArray(), Nothing)

            ' ── Top clientes del año seleccionado ──
            lblTop.Text = "Clientes que más facturaron en " & anio
            ' Top eight clients of the selected year; the grid columns come from the returned
            ' data.
            grillaTop.DataSource = Estadisticas.TopClientes(New Date(anio, 1, 1), New Date(anio, 12, 31), 8)
            ' Styling runs only when a Total column is present, and it also expects Comprobantes
            ' and Cliente columns.
            If grillaTop.Columns.Contains("Total") Then
                grillaTop.Columns("Total").DefaultCellStyle.Format = "$ #,##0.00"
                grillaTop.Columns("Total").DefaultCellStyle.FormatProvider = AR
                grillaTop.Columns("Total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grillaTop.Columns("Comprobantes").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                grillaTop.Columns("Cliente").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End If
        Catch ex As Exception
            ' Any failure is reported here; cards already updated earlier in this load keep their
            ' new values.
            Ui.MostrarError(ex)
        Finally
            Estadisticas.FiltroEmisor = 0
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
