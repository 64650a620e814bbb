' A form that lists vouchers for the accountant. The user picks a date range, optionally one
' issuer CUIT, and whether to include credit notes, and the form shows matching rows in a grid
' with signed totals. Every change to the pickers, the checkbox or the CUIT combo calls Cargar.
' Cargar queries Estadisticas.Listado with a temporary issuer filter and rebuilds the grid's
' table. The PDF, print and CSV actions send the same range, flag and issuer to PdfListado after
' Validar rejects an inverted range.
Imports System.Globalization

''' <summary>Listado de comprobantes para el contador: rango de fechas libre + accesos rápidos,
''' genera el PDF y deja reimprimirlo o guardarlo.</summary>
Partial Public Class FrmListadoContador

    ''' <summary>
    ''' Shared culture given to the amount columns as FormatProvider, so N2 uses Argentine
    ''' separators whatever the machine's culture is.
    ''' </summary>
    Private Shared ReadOnly AR As New CultureInfo("es-AR")

    Public Sub New()
        dtpDesde = New DateTimePicker : dtpDesde.Format = DateTimePickerFormat.Short : dtpDesde.Width = 120
        dtpHasta = New DateTimePicker : dtpHasta.Format = DateTimePickerFormat.Short : dtpHasta.Width = 120
        ' The first option (value 0) stands for all issuers; see OpcionesCuit.
        cbEmisor = Ui.Combo(OpcionesCuit())
        chkNc = New CheckBox() With {.Text = "Incluir notas de crédito", .Checked = True, .AutoSize = True,
                                     .Margin = New Padding(16, 7, 3, 3)}
        grilla = New DataGridView() With {.Dock = DockStyle.Fill}
        lblTotales = New Label() With {.Dock = DockStyle.Bottom, .Height = 36,
                                       .TextAlign = ContentAlignment.MiddleRight,
                                       .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold),
                                       .Padding = New Padding(0, 0, 16, 0),
                                       .BackColor = Color.FromArgb(242, 246, 251)}

        Text = "Listado de comprobantes para el contador"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(1180, 640)
        MinimumSize = New Size(900, 480)
        StartPosition = FormStartPosition.CenterParent

        ' Por defecto, el mes anterior (el que se está liquidando).
        Dim mesAnterior = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-1)
        dtpDesde.Value = mesAnterior
        ' Last day of that month: if today falls in March, desde is 1 February and hasta is the
        ' day before 1 March, which is 28 or 29 February. These values are set before the
        ' ValueChanged handlers are attached, so they trigger no load.
        dtpHasta.Value = mesAnterior.AddMonths(1).AddDays(-1)

        ' --- Barra: rango + accesos rápidos ---
        Dim barra As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 46,
                                                 .Padding = New Padding(10, 8, 10, 0), .WrapContents = False}
        barra.Controls.Add(New Label() With {.Text = "Desde", .AutoSize = True, .Margin = New Padding(3, 7, 3, 3)})
        barra.Controls.Add(dtpDesde)
        barra.Controls.Add(New Label() With {.Text = "Hasta", .AutoSize = True, .Margin = New Padding(12, 7, 3, 3)})
        barra.Controls.Add(dtpHasta)
        ' The combo and its reload handler are only added when there are at least two issuers
        ' besides the leading "all" entry.
        If cbEmisor.Items.Count > 2 Then
            cbEmisor.Width = 280
            barra.Controls.Add(New Label() With {.Text = "CUIT", .AutoSize = True,
                                                 .Margin = New Padding(12, 7, 3, 3)})
            barra.Controls.Add(cbEmisor)
            AddHandler cbEmisor.SelectedIndexChanged, Sub() Cargar()
        End If
        barra.Controls.Add(chkNc)
        barra.Controls.Add(New Label() With {.Width = 18})
        barra.Controls.Add(Rapido("Mes anterior", Sub() Rango(mesAnterior, mesAnterior.AddMonths(1).AddDays(-1))))
        ' These ranges are computed from mesAnterior, captured when the form is built, so "Este
        ' mes" is the month after it. "Este año" and "Año anterior" read Date.Today at click time.
        barra.Controls.Add(Rapido("Este mes", Sub() Rango(mesAnterior.AddMonths(1), mesAnterior.AddMonths(2).AddDays(-1))))
        barra.Controls.Add(Rapido("Este año", Sub() Rango(New Date(Date.Today.Year, 1, 1), New Date(Date.Today.Year, 12, 31))))
        barra.Controls.Add(Rapido("Año anterior", Sub() Rango(New Date(Date.Today.Year - 1, 1, 1), New Date(Date.Today.Year - 1, 12, 31))))

        ' Each picker change reloads on its own; Rango relies on this and suppresses it while it
        ' sets both pickers.
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()
        AddHandler chkNc.CheckedChanged, Sub() Cargar()

        Ui.ConfigurarGrilla(grilla, True)

        Dim btnVer = Ui.Boton("Ver / imprimir PDF", AddressOf VerPdf, 0)
        btnVer.BackColor = Ui.ColorAcento : btnVer.ForeColor = Color.White
        Dim btnImp = Ui.Boton("Imprimir directo", AddressOf Imprimir, 0)
        Dim btnPdf = Ui.Boton("Guardar PDF...", AddressOf GuardarPdf, 0)
        Dim btnCsv = Ui.Boton("Exportar a Excel (CSV)...", AddressOf ExportarCsv, 0)
        Dim btnCerrar = New Button() With {.Text = "Cerrar", .Width = 110, .Height = 32,
                                           .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        ' Escape presses Cerrar, whose Cancel DialogResult closes the form.
        CancelButton = btnCerrar

        ' The Fill grid is added first because WinForms docks controls in reverse order of
        ' addition. The button panel, bar and totals label therefore claim their edges before the
        ' grid takes the remaining space.
        Controls.Add(grilla)
        Controls.Add(lblTotales)
        Controls.Add(barra)
        Controls.Add(Ui.PanelBotones(btnCerrar, btnCsv, btnPdf, btnImp, btnVer))
    End Sub

    ''' <summary>Opciones del combo de CUIT, encabezadas con "todos juntos".</summary>
    Private Shared Function OpcionesCuit() As List(Of Opcion)
        Dim lista = EmisoresRepo.Opciones(True)
        ' The first entry returned by Opciones is overwritten with value 0, so choosing it means
        ' no issuer filter. An empty list is returned unchanged.
        If lista.Count > 0 Then lista(0) = New Opcion(0, "Todos los CUIT (separados)")
        Return lista
    End Function

    ''' <summary>CUIT elegido: cero significa todos.</summary>
    Private ReadOnly Property EmisorElegido As Integer
        Get
            ' No selection gives Nothing, which becomes 0, the "all issuers" value.
            Return CInt(If(Ui.ValorCombo(cbEmisor), 0))
        End Get
    End Property

    Private Function Rapido(texto As String, accion As Action) As Button
        Dim b = Ui.Boton(texto, accion, 0)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Color.FromArgb(200, 214, 232)
        b.Height = 28
        b.Margin = New Padding(3, 1, 3, 3)
        Return b
    End Function

    ''' <summary>
    ''' While True, Cargar returns at once; only Rango sets it.
    ''' </summary>
    Private _cargando As Boolean

    ''' <summary>Fija el rango y recarga una sola vez.</summary>
    Private Sub Rango(d As Date, h As Date)
        ' Without the flag, each assignment would fire ValueChanged and load once with a mixed
        ' range (new desde, old hasta) before loading again.
        _cargando = True
        dtpDesde.Value = d
        dtpHasta.Value = h
        _cargando = False
        Cargar()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' First load happens here, because the constructor never calls Cargar.
        Cargar()
    End Sub

    Private Sub Cargar()
        If _cargando Then Exit Sub
        Try
            Dim filas As List(Of Estadisticas.FilaListado)
            Try
                ' FiltroEmisor is shared state on Estadisticas. It is set only around this call
                ' and reset to 0 in Finally, even if Listado throws, so later callers don't
                ' inherit the filter.
                Estadisticas.FiltroEmisor = EmisorElegido
                filas = Estadisticas.Listado(dtpDesde.Value.Date, dtpHasta.Value.Date, chkNc.Checked)
            Finally
                Estadisticas.FiltroEmisor = 0
            End Try

            Dim tabla As New DataTable()
            tabla.Columns.Add("Emisor")
            tabla.Columns.Add("Fecha", GetType(Date))
            tabla.Columns.Add("Comprobante")
            tabla.Columns.Add("Número")
            tabla.Columns.Add("Cliente")
            tabla.Columns.Add("CUIT / Doc.")
            tabla.Columns.Add("Condición IVA")
            tabla.Columns.Add("Neto", GetType(Decimal))
            tabla.Columns.Add("IVA", GetType(Decimal))
            tabla.Columns.Add("Total", GetType(Decimal))
            tabla.Columns.Add("CAE")

            Dim tNeto As Decimal = 0, tIva As Decimal = 0, tTotal As Decimal = 0
            For Each f In filas
                ' Factor signs every amount: a row with factor -1 and Neto 100 shows -100 and
                ' subtracts 100 from tNeto.
                Dim factor = f.Factor ' las NC restan
                ' The issuer's formatted CUIT is appended only when CuitEmisor is not zero.
                tabla.Rows.Add(If(f.CuitEmisor = 0, f.Emisor, f.Emisor & " (" & Catalogos.FormatearCuit(f.CuitEmisor) & ")"),
                               f.Fecha, f.Comprobante, f.NumeroTexto, f.RazonSocial, f.Documento,
                               Catalogos.NombreCondicionIva(f.CondicionIva),
                               factor * f.Neto, factor * f.Iva, factor * f.Total, f.Cae)
                tNeto += factor * f.Neto : tIva += factor * f.Iva : tTotal += factor * f.Total
            Next

            ' Binding a new table recreates the columns, so their formats and visibility must be
            ' reapplied on every load.
            grilla.DataSource = tabla
            For Each col In New String() {"Neto", "IVA", "Total"}
                grilla.Columns(col).DefaultCellStyle.Format = "N2"
                grilla.Columns(col).DefaultCellStyle.FormatProvider = AR
                grilla.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            grilla.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy"
            grilla.Columns("Cliente").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' The Emisor column only shows when several issuers exist and "all" is chosen;
            ' otherwise every row would repeat the same issuer.
            grilla.Columns("Emisor").Visible = (cbEmisor.Items.Count > 2 AndAlso EmisorElegido = 0)
            ' Las notas de crédito en rojo.
            For Each r As DataGridViewRow In grilla.Rows
                ' Credit notes are recognised by the text prefix of the voucher type, not by
                ' Factor.
                If CStr(r.Cells("Comprobante").Value).StartsWith("Nota de Crédito") Then
                    r.DefaultCellStyle.ForeColor = Color.FromArgb(170, 30, 30)
                End If
            Next

            ' Totals already net out credit notes because they sum the signed amounts.
            lblTotales.Text = filas.Count & " comprobantes      Neto " & Ui.Moneda(tNeto) &
                              "      IVA " & Ui.Moneda(tIva) & "      Total " & Ui.Moneda(tTotal)

        Catch ex As Exception
            ' Any failure, including in Listado, is shown to the user and leaves the grid as it
            ' was.
            Ui.MostrarError(ex)
        End Try
    End Sub

    ''' <summary>Genera el PDF en un archivo temporal y devuelve la ruta.</summary>
    Private Function GenerarTemporal() As String
        Validar()
        ' A fixed temp subfolder plus a name derived from the range and CUIT, so generating the
        ' same selection again reuses the same path.
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "PelbeNia", NombreArchivo("pdf"))
        PdfListado.Generar(dtpDesde.Value.Date, dtpHasta.Value.Date, chkNc.Checked, ruta, EmisorElegido)
        Return ruta
    End Function

    ''' <summary>Deja el nombre de archivo según el rango: mes completo o rango libre.</summary>
    Private Function NombreArchivo(ext As String) As String
        Dim d = dtpDesde.Value, h = dtpHasta.Value
        Dim periodo As String
        ' A range from the 1st of a month to that month's last day is named yyyy-MM. Any other
        ' range uses both dates as yyyyMMdd joined by an underscore. The comparison uses the full
        ' picker values.
        If d.Day = 1 AndAlso h = d.AddMonths(1).AddDays(-1) Then
            periodo = d.ToString("yyyy-MM")
        Else
            periodo = d.ToString("yyyyMMdd") & "_" & h.ToString("yyyyMMdd")
        End If
        Dim emisor = EmisoresRepo.Obtener(EmisorElegido)
        ' When Obtener returns Nothing, the name carries no CUIT suffix.
        Return "Comprobantes_" & periodo & If(emisor Is Nothing, "", "_" & emisor.Cuit) & "." & ext
    End Function

    Private Sub Validar()
        ' Only the date parts are compared; equal dates are allowed and give a one-day listing.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Throw New Exception("La fecha ""hasta"" es anterior a ""desde"".")
        End If
    End Sub

    Private Sub VerPdf()
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Opens the generated file with whatever program the shell associates with PDF.
            Process.Start(GenerarTemporal())
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Imprimir()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim ruta = GenerarTemporal()
            Try
                ' Asks the shell's "print" verb to print without showing the file. If that fails,
                ' for example because no print handler is registered, the catch opens the file
                ' instead.
                Process.Start(New ProcessStartInfo(ruta) With {.Verb = "print", .UseShellExecute = True, .CreateNoWindow = True})
            Catch
                Process.Start(ruta)
            End Try
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub GuardarPdf()
        ' Validating before the dialog means an inverted range fails without first asking for a
        ' file name.
        Validar()
        Using sfd As New SaveFileDialog() With {.Filter = "PDF|*.pdf", .FileName = NombreArchivo("pdf")}
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Writes straight to the chosen path; the temp folder is not used.
            PdfListado.Generar(dtpDesde.Value.Date, dtpHasta.Value.Date, chkNc.Checked, sfd.FileName, EmisorElegido)
            If Ui.Confirmar("PDF guardado. ¿Abrirlo?", "Confirmar") Then Process.Start(sfd.FileName)
        End Using
    End Sub

    Private Sub ExportarCsv()
        Validar()
        Using sfd As New SaveFileDialog() With {.Filter = "CSV para Excel|*.csv", .FileName = NombreArchivo("csv")}
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The CSV is produced by PdfListado from the same parameters, so it reflects a fresh
            ' query rather than the grid contents.
            PdfListado.ExportarCsv(dtpDesde.Value.Date, dtpHasta.Value.Date, chkNc.Checked, sfd.FileName, EmisorElegido)
            If Ui.Confirmar("Archivo guardado. ¿Abrirlo con Excel?", "Confirmar") Then Process.Start(sfd.FileName)
        End Using
    End Sub

End Class
