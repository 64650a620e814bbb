Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Listado de comprobantes para el contador, el mismo que muestra FrmListadoContador: en PDF
''' (hoja A4 apaisada, con totales y el detalle de IVA por alícuota) y en CSV para Excel
''' (separador ';' y coma decimal, como lo abre un Excel en castellano). Las notas de crédito
''' restan: sus importes salen con signo negativo.
''' </summary>
Public Module PdfListado
    ''' <summary>
    ''' Page margin in points. It is also the x of the first column and of every header line.
    ''' </summary>
    Private Const M As Double = 28
    ''' <summary>
    ''' Usable width of an A4 landscape page after both margins: 842 - 2 × 28 = 786.
    ''' </summary>
    Private Const ANCHO As Double = 786
    ''' <summary>
    ''' A new page starts when y passes this value before a row is drawn. Because the check comes
    ''' first, a row begun at y = 560 still fits and ends at 572, below the footer drawn at 570.
    ''' </summary>
    Private Const LIMITE As Double = 560
    ''' <summary>
    ''' es-AR uses '.' for thousands and ',' for decimals, so N2 turns 1234.5 into "1.234,50".
    ''' </summary>
    Private ReadOnly AR As New Globalization.CultureInfo("es-AR")

    ' Columnas del listado: título, x, ancho y alineación.
    Private ReadOnly Columnas() As Tuple(Of String, Double, Double, XStringAlignment) = {
        Tuple.Create("Fecha", 28.0, 52.0, XStringAlignment.Near),
        Tuple.Create("Comprobante", 80.0, 92.0, XStringAlignment.Near),
        Tuple.Create("Número", 172.0, 76.0, XStringAlignment.Near),
        Tuple.Create("Cliente", 248.0, 170.0, XStringAlignment.Near),
        Tuple.Create("CUIT / Doc.", 418.0, 72.0, XStringAlignment.Near),
        Tuple.Create("Neto", 490.0, 70.0, XStringAlignment.Far),
        Tuple.Create("IVA", 560.0, 62.0, XStringAlignment.Far),
        Tuple.Create("Total", 622.0, 74.0, XStringAlignment.Far),
        Tuple.Create("CAE", 704.0, 110.0, XStringAlignment.Near)}

    ''' <summary>Las filas y el IVA por alícuota del rango, acotados al emisor (0 = todos).</summary>
    Private Function Leer(desde As Date, hasta As Date, incluirNc As Boolean, emisorId As Integer,
                          Optional ByRef iva As SortedDictionary(Of Decimal, Decimal()) = Nothing) As List(Of Estadisticas.FilaListado)
        ' FiltroEmisor is module-level state that both Estadisticas calls read. It is set only
        ' around these two calls and reset to 0 in Finally, even if a call throws.
        Try
            Estadisticas.FiltroEmisor = emisorId
            iva = Estadisticas.IvaPorAlicuota(desde, hasta, incluirNc)
            Return Estadisticas.Listado(desde, hasta, incluirNc)
        Finally
            Estadisticas.FiltroEmisor = 0
        End Try
    End Function

    ''' <summary>
    ''' The Unicode encoding lets accented text such as "Número" or "alícuota" be drawn.
    ''' </summary>
    Private Function Fuente(tam As Double, estilo As XFontStyle) As XFont
        Return New XFont("Arial", tam, estilo, New XPdfFontOptions(PdfFontEncoding.Unicode))
    End Function

    Private Function NombreEmisor(f As Estadisticas.FilaListado) As String
        ' A CUIT of 0 shows only the name. The same string is the issuer heading in the PDF and
        ' the Emisor field in the CSV.
        Return If(f.CuitEmisor = 0, f.Emisor, f.Emisor & " (" & Catalogos.FormatearCuit(f.CuitEmisor) & ")")
    End Function

    Public Sub Generar(desde As Date, hasta As Date, incluirNc As Boolean, ruta As String, Optional emisorId As Integer = 0)
        Dim iva As SortedDictionary(Of Decimal, Decimal()) = Nothing
        Dim filas = Leer(desde, hasta, incluirNc, emisorId, iva)
        Dim emisor = EmisoresRepo.Obtener(emisorId)
        Dim fNormal = Fuente(8, XFontStyle.Regular), fNegrita = Fuente(8, XFontStyle.Bold)
        Dim fTitulo = Fuente(14, XFontStyle.Bold), fChica = Fuente(7, XFontStyle.Regular)
        Dim linea As New XPen(XColors.Black, 0.7), lineaSuave As New XPen(XColor.FromArgb(200, 200, 200), 0.5)
        Dim fondo As XBrush = New XSolidBrush(XColor.FromArgb(236, 241, 248))
        Dim rojo As XBrush = New XSolidBrush(XColor.FromArgb(170, 30, 30))

        Dim doc As New PdfDocument() : doc.Info.Title = "Listado de comprobantes"
        Dim gfx As XGraphics = Nothing
        Dim y As Double
        Dim hoja As Integer = 0
        ' texto, fila and nuevaHoja capture gfx and y. Every drawing happens at the current y, so
        ' callers move y instead of passing a vertical position.
        Dim texto = Sub(t As String, f As XFont, x As Double, w As Double, al As XStringAlignment, pincel As XBrush)
                        gfx.DrawString(If(t, ""), f, pincel, New XRect(x, y, w, f.Height + 2),
                                       New XStringFormat With {.Alignment = al, .LineAlignment = XLineAlignment.Near})
                    End Sub
        Dim fila = Sub(valores As String(), f As XFont, pincel As XBrush)
                       For i = 0 To Columnas.Length - 1
                           ' Each cell is 4 pt narrower than its column, so right-aligned amounts
                           ' stay clear of the next column.
                           texto(valores(i), f, Columnas(i).Item2, Columnas(i).Item3 - 4, Columnas(i).Item4, pincel)
                       Next
                   End Sub
        ' Disposes the previous page's XGraphics, redraws the title, page number, filter line and
        ' header band, and leaves y at 28 + 20 + 16 + 14 + 3 = 81.
        Dim nuevaHoja = Sub()
                            If gfx IsNot Nothing Then gfx.Dispose()
                            Dim p As PdfPage = doc.AddPage()
                            p.Size = PageSize.A4 : p.Orientation = PageOrientation.Landscape
                            gfx = XGraphics.FromPdfPage(p)
                            hoja += 1
                            y = M
                            texto("Listado de comprobantes", fTitulo, M, ANCHO, XStringAlignment.Near, XBrushes.Black)
                            texto("Hoja " & hoja, fChica, M, ANCHO, XStringAlignment.Far, XBrushes.Black)
                            y += 20
                            texto(If(emisor Is Nothing, "Todos los emisores",
                                     emisor.RazonSocial & "  ·  CUIT " & Catalogos.FormatearCuit(emisor.Cuit)) &
                                  "  ·  Del " & desde.ToString("dd/MM/yyyy") & " al " & hasta.ToString("dd/MM/yyyy") &
                                  If(incluirNc, "  ·  Con notas de crédito", "  ·  Sin notas de crédito"),
                                  fNormal, M, ANCHO, XStringAlignment.Near, XBrushes.Black)
                            y += 16
                            gfx.DrawRectangle(fondo, M, y - 2, ANCHO, 14)
                            fila(Columnas.Select(Function(c) c.Item1).ToArray(), fNegrita, XBrushes.Black)
                            y += 14
                            gfx.DrawLine(linea, M, y, M + ANCHO, y)
                            y += 3
                        End Sub
        ' The first page has to exist before the loop because texto and fila draw on gfx.
        nuevaHoja()

        Dim tNeto As Decimal = 0, tIva As Decimal = 0, tTotal As Decimal = 0
        Dim emisorActual As String = Nothing
        ' Issuer subheadings appear only when the rows span more than one EmisorId.
        Dim variosEmisores = filas.Select(Function(f) f.EmisorId).Distinct().Count() > 1
        For Each f In filas
            If y > LIMITE Then nuevaHoja()
            ' A Nothing emisorActual forces a heading on the first row. After that, a heading is
            ' printed whenever the name differs from the previous row's name.
            If variosEmisores AndAlso (emisorActual Is Nothing OrElse NombreEmisor(f) <> emisorActual) Then
                emisorActual = NombreEmisor(f)
                y += 3 : texto(If(emisorActual = "", "(sin emisor)", emisorActual), fNegrita, M, ANCHO, XStringAlignment.Near, XBrushes.Black) : y += 13
            End If
            ' Factor carries the sign. Amounts and totals are multiplied by it, so a negative
            ' factor subtracts and the row is drawn in red.
            Dim factor = f.Factor
            fila({f.Fecha.ToString("dd/MM/yyyy"), f.Comprobante, f.NumeroTexto, f.RazonSocial, f.Documento,
                  (factor * f.Neto).ToString("N2", AR), (factor * f.Iva).ToString("N2", AR), (factor * f.Total).ToString("N2", AR), f.Cae},
                 fNormal, If(factor < 0, rojo, XBrushes.Black))
            tNeto += factor * f.Neto : tIva += factor * f.Iva : tTotal += factor * f.Total
            y += 12
            gfx.DrawLine(lineaSuave, M, y - 1, M + ANCHO, y - 1)
        Next

        ' The totals block needs about 20 pt more than a plain row, hence the lower threshold.
        If y > LIMITE - 20 Then nuevaHoja()
        y += 4
        gfx.DrawLine(linea, M, y, M + ANCHO, y) : y += 3
        fila({"", filas.Count & " comprobantes", "", "", "Totales", tNeto.ToString("N2", AR), tIva.ToString("N2", AR), tTotal.ToString("N2", AR), ""},
             fNegrita, XBrushes.Black)
        y += 24

        ' Detalle impositivo: neto e IVA por alícuota (las facturas C no discriminan IVA).
        If iva.Count > 0 Then
            ' Reserves 14 pt for each rate plus two lines. With three rates, the block moves to a
            ' new page when y exceeds 560 - 70 = 490.
            If y > LIMITE - 14 * (iva.Count + 2) Then nuevaHoja()
            texto("IVA por alícuota", fNegrita, M, 200, XStringAlignment.Near, XBrushes.Black) : y += 14
            For Each a In iva
                ' Rates print with up to two decimals: 21 shows as "21 %" and 10.5 as "10,5 %".
                texto(a.Key.ToString("0.##", AR) & " %", fNormal, M, 60, XStringAlignment.Near, XBrushes.Black)
                texto("Neto " & a.Value(0).ToString("N2", AR), fNormal, M + 60, 140, XStringAlignment.Far, XBrushes.Black)
                texto("IVA " & a.Value(1).ToString("N2", AR), fNormal, M + 200, 120, XStringAlignment.Far, XBrushes.Black)
                y += 12
            Next
        End If

        ' The footer always goes at a fixed height on the last page, wherever the content ended.
        y = 570
        texto("Generado con PelbeNia el " & Date.Now.ToString("dd/MM/yyyy HH:mm"), fChica, M, ANCHO, XStringAlignment.Center, XBrushes.Black)
        gfx.Dispose()
        ' GetFullPath lets a bare file name resolve to the current directory, so GetDirectoryName
        ' never returns an empty folder name.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(ruta)))
        doc.Save(ruta)
    End Sub

    ''' <summary>El mismo listado en CSV para Excel en castellano: ';' entre campos, coma decimal,
    ''' UTF-8 con BOM para que respete los acentos.</summary>
    Public Sub ExportarCsv(desde As Date, hasta As Date, incluirNc As Boolean, ruta As String, Optional emisorId As Integer = 0)
        Dim filas = Leer(desde, hasta, incluirNc, emisorId)
        ' A field containing ';', a quote or a line break is wrapped in quotes with inner quotes
        ' doubled, so Pérez "Hijo" becomes "Pérez ""Hijo""".
        Dim campo = Function(s As String) As String
                        s = If(s, "")
                        If s.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & s.Replace("""", """""") & """"
                        Return s
                    End Function
        ' Uses no thousands separator, only the es-AR decimal comma: -1234.5 becomes -1234,50.
        Dim importe = Function(v As Decimal) v.ToString("0.00", AR)
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("Emisor;Fecha;Comprobante;Número;Cliente;CUIT / Doc.;Condición IVA;Neto;IVA;Total;CAE")
        Dim tNeto As Decimal = 0, tIva As Decimal = 0, tTotal As Decimal = 0
        For Each f In filas
            Dim factor = f.Factor
            sb.AppendLine(String.Join(";", {campo(NombreEmisor(f)), f.Fecha.ToString("dd/MM/yyyy"), campo(f.Comprobante), f.NumeroTexto,
                campo(f.RazonSocial), campo(f.Documento), campo(Catalogos.NombreCondicionIva(f.CondicionIva)),
                importe(factor * f.Neto), importe(factor * f.Iva), importe(factor * f.Total), campo(f.Cae)}))
            tNeto += factor * f.Neto : tIva += factor * f.Iva : tTotal += factor * f.Total
        Next
        ' "Totales" sits under Emisor, and six empty fields put the three sums under Neto, IVA and
        ' Total.
        sb.AppendLine(String.Join(";", {"Totales", "", "", "", "", "", "", importe(tNeto), importe(tIva), importe(tTotal), ""}))
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(ruta)))
        ' UTF8Encoding(True) writes the byte-order mark, which lets Excel recognise the file as
        ' UTF-8.
        System.IO.File.WriteAllText(ruta, sb.ToString(), New System.Text.UTF8Encoding(True))
    End Sub
End Module
