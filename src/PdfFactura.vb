Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports QRCoder
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Globalization

''' <summary>
''' Genera el PDF del comprobante con el formato AFIP estándar (facturas
''' completas A/B): recuadro con letra, recuadro del emisor, bloque de datos
''' del receptor y grilla de ítems con la misma estructura que los modelos
''' oficiales. Varias páginas cuando los ítems no entran en una hoja.
'''
''' Estructura general:
'''   - <see cref="Generar"/> (Shared) es el punto de entrada: crea la instancia,
'''     construye el documento y lo guarda en disco.
'''   - <see cref="Construir"/> orquesta página por página llamando a los
'''     métodos privados de dibujo (encabezado, cliente, grilla, totales, CAE,
'''     QR). Cada hoja se dibuja con su propia <see cref="XGraphics"/>; al
'''     pasar de hoja se libera la anterior vía <see cref="NuevaPagina"/>.
'''
''' Layout: todas las coordenadas son puntos absolutos en la página A4
''' (<see cref="PageSize.A4"/>). Las constantes <see cref="M"/>,
''' <see cref="ANCHO"/> y <see cref="LIMITE_ITEMS"/> definen los márgenes, el
''' ancho útil y el tope inferior donde se dibuja el bloque de totales y se
''' empieza a paginar.
''' </summary>
Public Class PdfFactura
    Private Const M As Double = 28.0
    Private Const ANCHO As Double = 539.0
    Private ReadOnly _doc As New PdfDocument()
    Private _gfx As XGraphics
    Private ReadOnly _f As Factura
    Private ReadOnly _cfg As Configuracion
    ' Tope inferior para dibujar ítems; por debajo va el bloque de totales.
    Private Const LIMITE_ITEMS As Double = 600
    ' Tope en hojas intermedias: por debajo va el renglón de transporte.
    Private Const LIMITE_INTERMEDIA As Double = 772
    Private Const ALTO_TRANSPORTE As Double = 16
    ' Separador de miles y decimales estable para montos y cantidades.
    Private Shared ReadOnly AR As New System.Globalization.CultureInfo("es-AR")

    Private Sub New(f As Factura, cfg As Configuracion)
        _f = f
        _cfg = cfg
    End Sub

    Public Shared Sub Generar(f As Factura, cfg As Configuracion, ruta As String)
        Dim pdf As New PdfFactura(f, cfg)
        pdf.Construir()
        ' The target folder is created first so Save does not fail on a new path.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ruta))
        ' Save overwrites an existing file at this path.
        pdf._doc.Save(ruta)
    End Sub

#Region "Helpers de dibujo"
    ' Identity-H hace que se usen los glifos reales de la fuente (Arial):
    ' sin esto PDFsharp los mapea a bloques genéricos y se ven feos.
    Private Shared Function Fuente(tam As Double, estilo As XFontStyle) As XFont
        Return New XFont("Arial", tam, estilo, New XPdfFontOptions(PdfFontEncoding.Unicode))
    End Function

    ' Formatos de texto con alineación horizontal dada y vertical arriba.
    Private Shared Function Fmt(h As XStringAlignment) As XStringFormat
        Return New XStringFormat With {.Alignment = h, .LineAlignment = XLineAlignment.Near}
    End Function

    Private Shared ReadOnly Izq As XStringFormat = Fmt(XStringAlignment.Near)
    Private Shared ReadOnly Der As XStringFormat = Fmt(XStringAlignment.Far)
    Private Shared ReadOnly Cen As XStringFormat = Fmt(XStringAlignment.Center)

    Private Function Pesos(v As Decimal) As String
        ' es-AR formatting, e.g. 1234.5 becomes "$ 1.234,50".
        Return "$ " & v.ToString("N2", AR)
    End Function

    Private Sub Texto(t As String, fuente As XFont, x As Double, y As Double,
                      w As Double, Optional f As XStringFormat = Nothing)
        ' Nothing prints as empty, and each text cell is one 14-point line high.
        _gfx.DrawString(If(t, ""), fuente, XBrushes.Black, New XRect(x, y, w, 14), If(f, Izq))
    End Sub
    Private Sub Campo(etiqueta As String, valor As String, x As Double, y As Double)
        Texto(etiqueta, fNegrita, x, y, 300)
        ' The value starts right after the measured label plus one space, so long labels push it
        ' right.
        Dim w = _gfx.MeasureString(etiqueta & " ", fNegrita).Width
        Texto(valor, fNormal, x + w, y, 400)   ' valor pegado al fin de la etiqueta
    End Sub
#End Region

    Private Function NuevaPagina() As PdfPage
        ' Dispose explícito antes de reemplazar el XGraphics de la hoja anterior.
        If _gfx IsNot Nothing Then _gfx.Dispose()
        Dim p As PdfPage = _doc.AddPage()
        p.Size = PageSize.A4
        _gfx = XGraphics.FromPdfPage(p)
        Return p
    End Function

    ''' <summary>Parte un texto en líneas que entran en <paramref name="ancho"/>.</summary>
    Private Function Envolver(t As String, fuente As XFont, ancho As Double) As List(Of String)
        Dim res As New List(Of String)
        ' CR is dropped so CRLF and LF breaks split the same way.
        For Each par In If(t, "").Replace(vbCr, "").Split(New Char() {vbLf})
            Dim linea As String = ""
            For Each palabra In par.Split(New Char() {" "c})
                Dim prueba As String = If(linea = "", palabra, linea & " " & palabra)
                ' A single word wider than the limit stays whole on its own line, because a line
                ' is only closed once it already holds something.
                If _gfx.MeasureString(prueba, fuente).Width > ancho AndAlso linea <> "" Then
                    res.Add(linea)
                    linea = palabra
                Else
                    linea = prueba
                End If
            Next
            ' Every paragraph adds at least one line, so empty or Nothing text still gives one
            ' blank line and a row height of at least 15.
            res.Add(linea)
        Next
        Return res
    End Function

    ' Posiciones de columnas según letra (igual a los modelos AFIP).
    ' Ancho útil total 539, desde el margen M hasta M + ANCHO.
    Private Function Columnas() As Double()
        ' Bordes de columna: Desc | Cant | Precio | [IVA] | Subtotal | fin.
        ' Letra B mete el IVA dentro del precio, así que no hay columna IVA
        ' ni línea divisoria: su subtotal llega hasta M+ANCHO sin invadir nada.
        If _f.Letra = "A" Then
            ' Widths for A: description 270, quantity 60, price 85, VAT 45, subtotal 79.
            Return New Double() {M, 298, 358, 443, 488, M + ANCHO}
        Else
            ' The IVA column has zero width (483 to 483), so B's subtotal starts at 483 and
            ' nothing is drawn in between.
            Return New Double() {M, 328, 388, 483, 483, M + ANCHO}
        End If
    End Function

    Private Sub Construir()
        _doc.Info.Title = Catalogos.NombreComprobante(_f.TipoCbte) & " " & _f.NumeroFormateado
        _doc.Info.Author = _cfg.Obtener("RazonSocialEmisor", "")

        ' ── Planificación con buffer de intermedia ─────────────────────
        NuevaPagina()
        ' Calculamos dónde arranca la grilla para todas las páginas. Las
        ' páginas intermedias necesitan además el espacio para el mensaje
        ' de transporte al pie; esa reserva la ofrece LIMITE_INTERMEDIA.
        Dim grillaY As Double = If(_f.Concepto <> 1 AndAlso Not _f.FchServDesde Is Nothing,
                                   172 + 24, 172) + 66
        ' The grid header is at 238, or 262 with the service period box, matching the value
        ' DatosCliente returns; rows start 22 points lower, at 260 or 284.
        Dim altoEncab As Double = grillaY + 22

        Dim cols = Columnas()
        Dim filas As New List(Of FilaPdf)
        For Each it In _f.Items
            Dim pu = it.PrecioUnitario, subtotal = it.Subtotal
            ' Letra B: importes con IVA incluido (mismos criterios que Neto).
            If _f.Letra = "B" Then
                ' Letter B rows show prices with VAT, rounded half away from zero to cents, e.g.
                ' 33.33 at 21% is 40.3293, printed as 40.33.
                pu = Math.Round(pu * (1D + it.AlicuotaIva / 100D), 2, MidpointRounding.AwayFromZero)
                subtotal = Math.Round(subtotal * (1D + it.AlicuotaIva / 100D), 2, MidpointRounding.AwayFromZero)
            End If
            filas.Add(New FilaPdf With {.Cantidad = it.Cantidad, .Precio = pu,
                                        .Alicuota = it.AlicuotaIva, .Subtotal = subtotal,
                                        .Lineas = Envolver(it.Descripcion, fNormal, cols(1) - cols(0) - 12)})
        Next

        ' Agrupamos los ítems consecutivos en hojas según su alto real,
        ' dejando margen para el transporte (intermedias) o los totales (última).
        Dim hojas As New List(Of List(Of FilaPdf)) From {New List(Of FilaPdf)}
        Dim yActual As Double = altoEncab
        For Each fi In filas
            ' A row taller than a whole page still lands on the empty page, since a new page only
            ' opens when the current one already has a row; otherwise empty pages would chain
            ' forever.
            If yActual + fi.Alto > LIMITE_INTERMEDIA Then
                Dim filaHoja = hojas.Last
                ' Solo cambio de hoja si al menos ya hay 1 ítem en la actual.
                If filaHoja.Count > 0 Then
                    hojas.Add(New List(Of FilaPdf))
                    ' Continuation pages start lower to make room for the carried-forward row at
                    ' the top.
                    yActual = altoEncab + ALTO_TRANSPORTE
                End If
            End If
            hojas.Last.Add(fi)
            yActual += fi.Alto
        Next
        ' Si la hoja final arrastró más de lo que entra hasta LIMITE_ITEMS
        ' dejando espacio para los totales, mandamos el último ítem a una
        ' hoja nueva (con su transporte) para no pisar los totales.
        If yActual > LIMITE_ITEMS AndAlso hojas.Last.Count > 0 Then
            Dim hojaFin = hojas.Last
            Dim ultimo = hojaFin(hojaFin.Count - 1)
            hojaFin.RemoveAt(hojaFin.Count - 1)
            ' If that row was alone, its emptied page is dropped so no blank page is printed.
            If hojaFin.Count = 0 Then hojas.Remove(hojaFin)
            hojas.Add(New List(Of FilaPdf) From {ultimo})
        End If

        ' ── Emisión de páginas con transporte ─────────────────────────
        Dim nHojas = hojas.Count
        Dim acumulado As Decimal = 0
        For i = 0 To nHojas - 1
            ' The first page was already opened before planning because Envolver needs a graphics
            ' object to measure text.
            If i > 0 Then NuevaPagina()
            Encabezado()
            DatosCliente()
            CabeceraItems(grillaY)
            yActual = altoEncab

            ' "Viene de la hoja anterior": renglón contable mínimo (no es
            ' una operación real del cliente, así que no va en la grilla).
            ' Imprimimos la suma arrastrada para que la hoja sea autocontenida.
            If i > 0 Then
                Texto("Transporte de hoja anterior", fNegrita, cols(0) + 6, yActual, 300)
                Texto(acumulado.ToString("N2", AR), fNegrita, cols(4), yActual, cols(5) - cols(4) - 6, Der)
                yActual += ALTO_TRANSPORTE
            End If

            For Each fi In hojas(i)
                DibujarFila(fi, yActual, cols)
                yActual += fi.Alto
                ' The running total adds the printed row subtotals, so for B it carries
                ' VAT-included rounded amounts, which can differ by cents from the invoice total.
                acumulado += fi.Subtotal
            Next

            ' Only the last page gets totals and the authorization footer; every other page ends
            ' with the carried-forward box at 782 to 804.
            If i < nHojas - 1 Then
                ' Transporte: la suma de los subtotales ya impresos pasa a
                ' la siguiente hoja para que el total corrido sea verificable.
                _gfx.DrawRectangle(Linea, Gris, M, 782, ANCHO, 22)
                Texto("Transporte a hoja siguiente", fNegrita, cols(0) + 6, 788, 300)
                Texto(acumulado.ToString("N2", AR), fNegrita, cols(4), 788, cols(5) - cols(4) - 6, Der)
            Else
                Totales()
                PieCae()
            End If

            ' Pie de cada hoja: leyenda a la izquierda y contador de hoja a la derecha.
            Texto("FACTURA CREADA CON PELBENIA", fChica, M, 818, ANCHO, Izq)
            ' For example "Hoja 2 de 3"; nHojas is known before drawing because paging is planned
            ' first.
            Texto("Hoja " & (i + 1) & " de " & nHojas, fChica, M, 818, ANCHO, Der)
        Next
        ' NuevaPagina only disposes when replacing a page, so the last page's graphics is released
        ' here, before Save.
        _gfx.Dispose()
    End Sub

    Private ReadOnly fNormal As XFont = Fuente(8.5, XFontStyle.Regular)
    Private ReadOnly fNegrita As XFont = Fuente(8.5, XFontStyle.Bold)
    Private ReadOnly fChica As XFont = Fuente(7, XFontStyle.Regular)
    Private ReadOnly fGrande As XFont = Fuente(18, XFontStyle.Bold)
    Private ReadOnly fEmisor As XFont = Fuente(13, XFontStyle.Bold)
    Private ReadOnly fLetra As XFont = Fuente(28, XFontStyle.Bold)
    Private ReadOnly fTotal As XFont = Fuente(11, XFontStyle.Bold)
    Private ReadOnly Linea As New XPen(XColors.Black, 0.7)
    Private ReadOnly Gris As XBrush = New XSolidBrush(XColor.FromArgb(225, 225, 225))

    Private Sub Encabezado()
        Dim mitad As Double = M + ANCHO / 2
        _gfx.DrawRectangle(Linea, M, M, ANCHO, 18)                       ' cinta "Original"
        Texto("ORIGINAL", fNegrita, M, 32, ANCHO, Cen)
        _gfx.DrawRectangle(Linea, M, 46, ANCHO, 122)                     ' marco externo
        _gfx.DrawLine(Linea, mitad, 96, mitad, 168)                       ' separador vertical interno
        ' Caja letra centrada: letra grande con el código AFIP debajo.
        _gfx.DrawRectangle(XPens.Black, XBrushes.White, mitad - 24, 46, 48, 50)
        Texto(_f.Letra, fLetra, mitad - 24, 48, 48, Cen)
        Texto("COD. " & _f.TipoCbte.ToString("000"), fChica, mitad - 24, 84, 48, Cen)

        ' Columna izquierda: logo (arriba, si existe en disco) + nombre
        ' comercial (wrap, grande) + bloque fijo del emisor.
        Dim xL = 38.0, yL = 54.0
        Dim logo = _cfg.Obtener("LogoPath", "")
        If logo <> "" AndAlso System.IO.File.Exists(logo) Then
            Using img = XImage.FromFile(logo)
                ' The logo is scaled to fit 170 by 48 keeping its aspect, e.g. 340 by 48 gives a
                ' factor of 0.5 and draws 170 by 24.
                Dim sc = Math.Min(170.0 / img.PointWidth, 48.0 / img.PointHeight)
                _gfx.DrawImage(img, xL, yL, img.PointWidth * sc, img.PointHeight * sc)
                yL += img.PointHeight * sc + 6
            End Using
        End If
        ' Nombre comercial con wrap: si la marca no entra en una sola línea
        ' (caso típico de nombres largos), damos salto de línea visual.
        Dim anchoCol As Double = mitad - 24 - xL - 6
        For Each lin In Envolver(_cfg.NombreComercial, fEmisor, anchoCol)
            Texto(lin, fEmisor, xL, yL, anchoCol)
            yL += 16
        Next
        ' The fixed issuer fields never start above 110, whatever the logo and name take.
        yL = Math.Max(yL, 110)
        Campo("Razón Social:", _cfg.Obtener("RazonSocialEmisor", ""), xL, yL) : yL += 12
        Campo("Domicilio Comercial:", _cfg.Obtener("DomicilioEmisor", ""), xL, yL) : yL += 12
        Campo("Condición frente al IVA:", Catalogos.NombreCondicionEmisor(_cfg.CondicionIvaEmisor), xL, yL)

        ' Columna derecha
        Dim xR = mitad + 34
        Texto(If(_f.EsNotaCredito, "NOTA DE CRÉDITO", "FACTURA"), fGrande, xR, 54, 230)
        Campo("Punto de Venta:", _f.PtoVta.ToString("00000") & "      Comp. Nro: " & _f.Numero.ToString("00000000"), xR, 82)
        Campo("Fecha de Emisión:", _f.Fecha.ToString("dd/MM/yyyy"), xR, 98)
        Campo("CUIT:", _cfg.CuitEmisor.ToString(), xR, 116)
        Campo("Ingresos Brutos:", _cfg.Obtener("IngresosBrutos", ""), xR, 130)
        Campo("Fecha de Inicio de Actividades:", _cfg.Obtener("InicioActividades", ""), xR, 144)
    End Sub

    Private Function DatosCliente() As Double
        Dim y As Double = 172
        If _f.Concepto <> 1 AndAlso Not _f.FchServDesde Is Nothing Then
            _gfx.DrawRectangle(Linea, M, y, ANCHO, 20)
            Campo("Período Facturado Desde:", _f.FchServDesde.Value.ToString("dd/MM/yyyy"), 36, y + 5)
            Campo("Hasta:", _f.FchServHasta.Value.ToString("dd/MM/yyyy"), 233, y + 5)
            If Not _f.FchVtoPago Is Nothing Then
                Campo("Fecha de Vto. para el pago:", _f.FchVtoPago.Value.ToString("dd/MM/yyyy"), 363, y + 5)
            End If
            y += 24
        End If
        _gfx.DrawRectangle(Linea, M, y, ANCHO, 58)
        ' Document type 99 prints a dash instead of the number.
        Dim dnro = If(_f.DocTipo = 99, "-", _f.DocNro.ToString())
        Campo(Catalogos.NombreTipoDoc(_f.DocTipo) & ":", dnro, 36, y + 6)
        Campo("Apellido y Nombre / Razón Social:", _f.RazonSocial, 198, y + 6)
        Campo("Condición frente al IVA:", Catalogos.NombreCondicionIva(_f.CondicionIvaReceptor), 36, y + 22)
        Campo("Domicilio:", _f.Domicilio, 298, y + 22)
        Campo("Condición de venta:", _cfg.Obtener("CondicionVenta", "Contado"), 36, y + 38)
        If Not _f.Asociada Is Nothing Then
            Campo("Comprobante asociado:", Catalogos.NombreComprobante(_f.Asociada.TipoCbte) & " " & _f.Asociada.NumeroFormateado & " del " & _f.Asociada.Fecha.ToString("dd/MM/yyyy"), 258, y + 38)
        End If
        ' This matches the grid start used by Construir: 172 + 66, plus 24 with the period box.
        Return y + 66
    End Function


    ' Renglón encabezado de la grilla. Letra B incluye IVA en precio y subtotal
    ' (no hay columna IVA ni divisoria antes del subtotal).
    Private Sub CabeceraItems(y As Double)
        Dim c = Columnas()
        _gfx.DrawRectangle(Linea, Gris, M, y, ANCHO, 18)
        Texto("Descripción", fNegrita, c(0) + 6, y + 4, c(1) - c(0))
        Texto("Cantidad", fNegrita, c(1), y + 4, c(2) - c(1) - 4, Der)
        Texto(If(_f.Letra = "B", "Precio Unit. (IVA incl.)", "Precio Unit."), fNegrita, c(2), y + 4, c(3) - c(2) - 4, Der)
        If _f.Letra = "A" Then Texto("% IVA", fNegrita, c(3), y + 4, c(4) - c(3) - 4, Der)
        Texto(If(_f.Letra = "A", "Subtotal (neto)", "Subtotal"), fNegrita, c(4), y + 4, c(5) - c(4) - 6, Der)
    End Sub

    ' Estructura privada de una fila ya envuelta. Su <see cref="Alto"/> =
    ' renglones de la descripción × 11 + 4; usado para empaquetar ítems en
    ' hojas según espacio disponible en <see cref="Construir"/>.
    Private Class FilaPdf
        Public Cantidad As Decimal
        Public Precio As Decimal
        Public Alicuota As Decimal
        Public Subtotal As Decimal
        Public Lineas As List(Of String)
        Public ReadOnly Property Alto As Double
            Get
                ' For example, three description lines give 3 × 11 + 4 = 37 points.
                Return Lineas.Count * 11 + 4
            End Get
        End Property
    End Class

    ' Renglones de la grilla. IVA va en el precio/subtotal en letra B.
    Private Sub DibujarFila(fi As FilaPdf, y As Double, c() As Double)
        ' Quantities drop trailing zeros, e.g. 2.5 prints "2,5" and 3 prints "3".
        Texto(fi.Cantidad.ToString("0.##", AR), fNormal, c(1), y, c(2) - c(1) - 4, Der)
        Texto(fi.Precio.ToString("N2", AR), fNormal, c(2), y, c(3) - c(2) - 4, Der)
        If _f.Letra = "A" Then Texto(fi.Alicuota.ToString("0.##", AR) & "%", fNormal, c(3), y, c(4) - c(3) - 4, Der)
        Texto(fi.Subtotal.ToString("N2", AR), fNormal, c(4), y, c(5) - c(4) - 6, Der)
        For Each lin In fi.Lineas
            Texto(lin, fNormal, c(0) + 6, y, c(1) - c(0) - 10)
            y += 11
        Next
    End Sub

    Private Sub Totales()
        ' The totals box spans 612 to 704, just under LIMITE_ITEMS, and PieCae starts at 716.
        Dim y As Double = 612
        _gfx.DrawRectangle(Linea, M, y, ANCHO, 92)
        Dim x As Double = 307, px As Double = 457, yy = y + 8
        If _f.Letra = "A" Then
            ' A: desglose fiscal del neto y los IVA por alícuota.
            Texto("Importe Neto Gravado:", fNegrita, x, yy, 140, Der)
            Texto(Pesos(_f.Neto), fNegrita, px, yy, 100, Der)
            yy += 13
            For Each a In _f.Alicuotas()
                Texto("IVA " & a.Alicuota.ToString("0.##", AR) & "%:", fNegrita, x, yy, 140, Der)
                Texto(Pesos(a.Importe), fNegrita, px, yy, 100, Der)
                yy += 13
            Next
        Else
            ' B: el IVA ya está dentro del subtotal de los renglones.
            Texto("Subtotal:", fNegrita, x, yy, 140, Der)
            Texto(Pesos(_f.Total), fNegrita, px, yy, 100, Der)
            yy += 13
            Texto("Importe Otros Tributos:", fNegrita, x, yy, 140, Der)
            Texto(Pesos(0D), fNegrita, px, yy, 100, Der)
            yy += 13
        End If
        ' IMPORTE TOTAL debajo de los renglones anteriores, nunca más arriba
        ' de y + 66, para no pisarse con muchas alícuotas.
        Dim tTotal = Math.Max(yy + 4, y + 66)
        Texto("Importe Total:", fTotal, x - 40, tTotal, 180, Der)
        Texto(Pesos(_f.Total), fTotal, px - 20, tTotal, 120, Der)
        ' Observaciones libres (si las hay) se imprimen a la izquierda del
        ' bloque de totales. En factura B van debajo de la leyenda de
        ' transparencia fiscal y se limitan a 2 renglones.
        If Not String.IsNullOrWhiteSpace(_f.Observaciones) Then
            ' For B, notes start at y + 54 to clear the three transparency lines at y + 10 to y +
            ' 37; at most two lines fit before the total area.
            Dim tObs = y + If(_f.Letra = "B", 54, 10)
            Texto("Observaciones:", fNegrita, 36, tObs, 250)
            For Each lin In Envolver(_f.Observaciones, fNormal, 250).Take(If(_f.Letra = "B", 2, 5))
                tObs += 11
                Texto(lin, fNormal, 36, tObs, 250)
            Next
        End If
        If _f.Letra = "B" Then
            Texto("Régimen de Transparencia Fiscal al Consumidor (Ley 27.743)", fNegrita, 36, y + 10, 260)
            Texto("IVA Contenido: " & Pesos(_f.Iva), fNormal, 36, y + 24, 260)
            Texto("Otros Impuestos Nacionales Indirectos: " & Pesos(0D), fNormal, 36, y + 37, 260)
        End If
    End Sub


    ' Pie del bloque: QR a la izquierda, leyenda "ARCA" a su derecha y
    ' CAE con su vencimiento sobre las columnas derechas.
    Private Sub PieCae()
        Dim y As Double = 716
        ' A GUID name keeps concurrent generations from sharing the temporary image.
        Dim qrTmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "qr_" & Guid.NewGuid().ToString("N") & ".png")
        Try
            Using bmp = GenerarQr()
                bmp.Save(qrTmp, ImageFormat.Png)
            End Using
            Using img = XImage.FromFile(qrTmp)
                _gfx.DrawImage(img, M, y, 90, 90)
            End Using
        Finally
            Try
                System.IO.File.Delete(qrTmp)
            Catch
            End Try
        End Try
        ' Leyenda de comprobante autorizado, a la derecha del QR.
        Texto("ARCA", Fuente(14, XFontStyle.Bold), 128, y + 10, 120)
        Texto("Comprobante Autorizado", Fuente(9, XFontStyle.BoldItalic), 128, y + 30, 160)
        Texto("Esta Agencia no se responsabiliza por los datos ingresados en el detalle de la operación", fChica, 128, y + 46, 260)
        Dim cx As Double = 367
        Campo("CAE N°:", _f.Cae, cx, y + 14)
        Campo("Fecha de Vto. de CAE:", If(Not _f.CaeVto Is Nothing, _f.CaeVto.Value.ToString("dd/MM/yyyy"), ""), cx, y + 30)
    End Sub

    ' Arma el JSON del estándar QR de AFIP, lo compacta en base64 y lo
    ' codifica como URL https://www.afip.gob.ar/fe/qr/?p=XXX en un bitmap QR.
    Private Function GenerarQr() As Bitmap
        ' Braces are doubled because String.Format reserves them; InvariantCulture makes the
        ' amount use a dot decimal point.
        Dim json As String = String.Format(CultureInfo.InvariantCulture,
                                           "{{""ver"":1,""fecha"":""{0:yyyy-MM-dd}"",""cuit"":{1},""ptoVta"":{2},""tipoCmp"":{3},""nroCmp"":{4},""importe"":{5:0.00},""moneda"":""PES"",""ctz"":1,""tipoDocRec"":{6},""nroDocRec"":{7},""tipoCodAut"":""E"",""codAut"":{8}}}",
                                           _f.Fecha, _cfg.CuitEmisor, _f.PtoVta, _f.TipoCbte, _f.Numero, _f.Total,
                                           _f.DocTipo, _f.DocNro, If(String.IsNullOrEmpty(_f.Cae), "0", _f.Cae))
        Dim b64 As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(json))
        Dim url As String = "https://www.afip.gob.ar/fe/qr/?p=" & b64
        Using qrg As New QRCodeGenerator()
            Using qrd = qrg.CreateQrCode(url, QRCodeGenerator.ECCLevel.M)
                Using qrc = New QRCode(qrd)
                    ' Error correction level M, 6 pixels per module.
                    Return qrc.GetGraphic(6)
                End Using
            End Using
        End Using
    End Function
End Class
