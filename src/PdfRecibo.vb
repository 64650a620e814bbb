' Builds a one-page A4 PDF receipt for a payment with PdfSharp. Generar creates the document and
' page, builds an instance that holds the configuration, payment, invoice and the balance computed
' by the caller, attaches an XGraphics for the page, and calls Dibujar. Dibujar draws the page
' from top to bottom by moving a running y coordinate down. The text helpers all draw through that
' one graphics object, so they work only inside Generar's Using block. The folder is created and
' the file saved only after the graphics object is disposed.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Recibo de pago liviano (para imprimir y mandar al cliente). Lleva el mismo bloque de
''' emisor y datos fiscales que la factura pero indica "RECIBO" y deja constancia del cobro:
''' qué factura se cancela (o el pago parcial), importe, fecha, forma y datos de la operación.
''' El recibo NO es un comprobante fiscal: es solo una constancia del pago.
''' </summary>
Public Class PdfRecibo
    ''' <summary>
    ''' M is the page margin in points and ANCHO the content width, so the right edge is M + ANCHO =
    ''' 559 (36 + 523 + 36 = 595, the A4 width).
    ''' </summary>
    Private Const M As Double = 36
    Private Const ANCHO As Double = 523

    ''' <summary>
    ''' The fonts are built per instance through Fuente. Every one is Arial with Unicode encoding,
    ''' so accented Spanish text is written as Unicode.
    ''' </summary>
    Private ReadOnly fNormal As XFont = Fuente(9.5, XFontStyle.Regular)
    Private ReadOnly fNegrita As XFont = Fuente(9.5, XFontStyle.Bold)
    Private ReadOnly fChica As XFont = Fuente(7.5, XFontStyle.Regular)
    Private ReadOnly fTitulo As XFont = Fuente(22, XFontStyle.Bold)
    Private ReadOnly fEmisor As XFont = Fuente(13, XFontStyle.Bold)
    Private ReadOnly fImporte As XFont = Fuente(16, XFontStyle.Bold)
    ''' <summary>
    ''' Linea frames the boxes and the signature line, and LineaSuave separates the table rows and
    ''' the footer.
    ''' </summary>
    Private ReadOnly Linea As New XPen(XColors.Black, 0.7)
    Private ReadOnly LineaSuave As New XPen(XColor.FromArgb(200, 200, 200), 0.5)
    Private ReadOnly Fondo As XBrush = New XSolidBrush(XColor.FromArgb(236, 241, 248))

    ''' <summary>
    ''' _gfx is not ReadOnly because Generar sets it after construction. It is valid only while
    ''' Generar's Using block is open.
    ''' </summary>
    Private _gfx As XGraphics
    Private ReadOnly _cfg As Configuracion
    Private ReadOnly _c As Cobro
    Private ReadOnly _f As Factura
    ''' <summary>
    ''' _saldoDespues is the invoice balance after this payment. Dibujar treats 0.009 or less as
    ''' paid in full.
    ''' </summary>
    Private ReadOnly _saldoDespues As Decimal

    Private Shared ReadOnly AR As New Globalization.CultureInfo("es-AR")
    ''' <summary>
    ''' Each format anchors text to the top of its rectangle (LineAlignment Near). Texto falls back
    ''' to Izq when no format is passed.
    ''' </summary>
    Private Shared ReadOnly Izq As XStringFormat = Fmt(XStringAlignment.Near)
    Private Shared ReadOnly Der As XStringFormat = Fmt(XStringAlignment.Far)
    Private Shared ReadOnly Cen As XStringFormat = Fmt(XStringAlignment.Center)

    Private Sub New(cfg As Configuracion, c As Cobro, f As Factura, saldoDespues As Decimal)
        _cfg = cfg : _c = c : _f = f : _saldoDespues = saldoDespues
    End Sub

    ''' <summary>Genera el recibo liviano del cobro en (ruta). Lo arma al vuelo con los datos del cobro y la factura.</summary>
    Public Shared Sub Generar(cfg As Configuracion, c As Cobro, f As Factura, saldoDespues As Decimal, ruta As String)
        ' The receipt number is padded to eight digits, so 42 becomes 00000042.
        Dim doc As New PdfDocument() : doc.Info.Title = "Recibo " & c.ReciboNumero.ToString("00000000")
        Dim page As PdfPage = doc.AddPage() : page.Size = PageSize.A4
        Dim recibo As New PdfRecibo(cfg, c, f, saldoDespues)
        Using gfx As XGraphics = XGraphics.FromPdfPage(page)
            recibo._gfx = gfx
            recibo.Dibujar()
        End Using
        ' CreateDirectory creates any missing folders and does nothing if the folder exists. This
        ' lets the first receipt of a new month folder be saved.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ruta))
        doc.Save(ruta)
    End Sub

    ' ============================ Helpers (idénticos a la factura) ============================
    Private Shared Function Fuente(tam As Double, estilo As XFontStyle) As XFont
        Return New XFont("Arial", tam, estilo, New XPdfFontOptions(PdfFontEncoding.Unicode))
    End Function
    Private Shared Function Fmt(h As XStringAlignment) As XStringFormat
        Return New XStringFormat() With {.Alignment = h, .LineAlignment = XLineAlignment.Near}
    End Function

    ''' <summary>
    ''' Texto draws one line in a box one font height plus 2 points tall, and it does not wrap. The
    ''' width matters only for right and center alignment.
    ''' </summary>
    Private Sub Texto(t As String, f As XFont, x As Double, y As Double, w As Double, Optional al As XStringFormat = Nothing)
        _gfx.DrawString(If(t, ""), f, XBrushes.Black, New XRect(x, y, w, f.Height + 2), If(al, Izq))
    End Sub
    ''' <summary>
    ''' Parrafo wraps words greedily: it keeps adding words while the measured line fits in w. A
    ''' word starts a new line only when the current line is not empty, so a word longer than w
    ''' still gets its own line. Each line moves y down by font height + 3, and the new y is
    ''' returned. Empty or null text splits to one empty word, so nothing is drawn and y comes back
    ''' unchanged.
    ''' </summary>
    Private Function Parrafo(t As String, f As XFont, x As Double, y As Double, w As Double) As Double
        Dim linea As String = "" : For Each palabra As String In If(t, "").Split(" "c)
            Dim prueba As String = If(linea = "", palabra, linea & " " & palabra)
            If _gfx.MeasureString(prueba, f).Width > w AndAlso linea <> "" Then Texto(linea, f, x, y, w) : y += f.Height + 3 : linea = palabra Else linea = prueba
        Next
        If linea <> "" Then Texto(linea, f, x, y, w) : y += f.Height + 3
        Return y
    End Function
    ''' <summary>
    ''' Campo draws the value right after the bold label plus a space, wrapped in the remaining
    ''' width w - w1. It returns the y below the value.
    ''' </summary>
    Private Function Campo(etiqueta As String, valor As String, x As Double, y As Double, w As Double) As Double
        Texto(etiqueta, fNegrita, x, y, 150)
        Dim w1 As Double = _gfx.MeasureString(etiqueta & " ", fNegrita).Width
        Return Parrafo(valor, fNormal, x + w1, y, w - w1)
    End Function

    ' ============================ Layout del recibo ============================
    Private Sub Dibujar()
        ' ---------- Encabezado: emisor (como la factura) | caja RECIBO ----------
        Dim yCab As Double = M : Dim altoCab As Double = 118
        ' The header box is 118 points tall. splitX divides it into the issuer block on the left
        ' and the RECIBO box on the right.
        _gfx.DrawRectangle(Linea, M, yCab, ANCHO, altoCab)
        Dim splitX As Double = 339.34
        _gfx.DrawLine(Linea, splitX, yCab, splitX, yCab + altoCab)

        Dim xE As Double = 48 : Dim yE As Double = yCab + 10
        Dim logo As String = _cfg.Obtener("LogoPath", "")
        If logo <> "" AndAlso System.IO.File.Exists(logo) Then
            Try
                Using img As XImage = XImage.FromFile(logo)
                    ' The logo is scaled to fit in 150 by 40 points while keeping its proportions.
                    ' A 300x40 image gets min(0.5, 1) = 0.5, so it is drawn at 150x20 and the text
                    ' starts 26 points lower. Any error loading or drawing it is caught, and the
                    ' header goes on without the logo.
                    Dim esc As Double = Math.Min(150.0 / img.PointWidth, 40.0 / img.PointHeight)
                    _gfx.DrawImage(img, xE, yE, img.PointWidth * esc, img.PointHeight * esc)
                    yE += img.PointHeight * esc + 6
                End Using
            Catch : End Try
        End If
        Texto(_cfg.NombreComercial, fEmisor, xE, yE, (splitX - xE - 10)) : yE += 18
        ' The legal name line appears only when it differs from the trade name.
        If _cfg.NombreComercial <> _cfg.Obtener("RazonSocialEmisor", "") Then Texto(_cfg.Obtener("RazonSocialEmisor", ""), fChica, xE, yE, (splitX - xE - 10)) : yE += 11
        Texto(_cfg.Obtener("DomicilioEmisor", ""), fChica, xE, yE, (splitX - xE - 10)) : yE += 11
        Texto("CUIT: " & FormatearCuit(_cfg.CuitEmisor) & "  ·  " & NombreCondicionEmisor(_cfg.CondicionIvaEmisor), fChica, xE, yE, (splitX - xE - 10)) : yE += 11
        If _cfg.Obtener("IngresosBrutos", "") <> "" Then Texto("Ingresos Brutos: " & _cfg.Obtener("IngresosBrutos", ""), fChica, xE, yE, (splitX - xE - 10))

        ' Caja RECIBO
        Dim cx As Double = splitX + 14 : Dim cAnc As Double = M + ANCHO - cx - 10
        ' The RECIBO box text sits at fixed offsets from M, so it does not depend on how far the
        ' issuer block moved yE.
        Texto("RECIBO", fTitulo, cx, M + 10, cAnc)
        Texto("Nº " & _c.ReciboNumero.ToString("00000000"), fNegrita, cx, M + 42, cAnc)
        Texto("Fecha: " & _c.Fecha.ToString("dd/MM/yyyy"), fNormal, cx, M + 58, cAnc)
        Texto("Documento no válido como factura", fChica, cx, M + 82, cAnc)
        Texto("Constancia de pago de la factura indicada", fChica, cx, M + 93, cAnc)

        ' ---------- Datos de quien realiza el pago ----------
        Dim y As Double = yCab + altoCab + 14
        _gfx.DrawRectangle(Linea, M, y, ANCHO, 58)
        Dim yd As Double = y + 9
        yd = Campo("Recibí de:", _f.RazonSocial, M + 12, yd, ANCHO - 24)
        ' DocTipo 80 or 86 is shown as a formatted CUIT. A DocNro of 0 leaves the document text
        ' empty; any other value shows the type name and the number.
        Dim docT As String = If(_f.DocTipo = 80 OrElse _f.DocTipo = 86, "CUIT " & FormatearCuit(_f.DocNro), If(_f.DocNro = 0, "", NombreTipoDoc(_f.DocTipo) & " " & _f.DocNro))
        ' The return value is discarded, and Domicilio is placed a fixed 15 points below this line
        ' inside the 58-point box.
        Campo("Documento:", docT & "   ·   " & NombreCondicionIva(_f.CondicionIvaReceptor), M + 12, yd, ANCHO - 24)
        If _f.Domicilio <> "" Then Campo("Domicilio:", _f.Domicilio, M + 12, yd + 15, ANCHO - 24)
        ' y moves down by the box height of 58 plus a 14-point gap, whatever was drawn inside.
        y += 72

        ' ---------- Importe recibido (destacado) ----------
        _gfx.DrawRectangle(Linea, Fondo, M, y, ANCHO, 64)
        Texto("La suma de pesos:", fNegrita, M + 12, y + 9, 200)
        ' The amount in words wraps within ANCHO - 180, which leaves the right side free for the
        ' figure.
        Parrafo(NumeroALetras.ImporteEnLetras(_c.Importe), fNormal, M + 12, y + 24, ANCHO - 180)
        ' The figure is right-aligned so it ends 14 points inside the box's right edge.
        Texto(Ui.Moneda(_c.Importe), fImporte, M, y + 22, ANCHO - 14, Der)
        y += 78

        ' ---------- Constancia de pago ----------
        Dim numFact As String = NombreComprobante(_f.TipoCbte) & " " & _f.PtoVta.ToString("00000") & "-" & _f.Numero.ToString("00000000")
        ' The 0.009 threshold matches the one CobranzaService.Plantilla uses for the {saldo} text,
        ' so the receipt and the e-mail agree. For example, a balance of 0.005 counts as payment
        ' in full.
        Dim pagoTotal As Boolean = _saldoDespues <= 0.009D
        Dim texPago As String = If(pagoTotal, "Pago total", "Pago parcial")
        Texto("En concepto de:", fNegrita, M, y, 200)
        ' The point of sale is padded to five digits and the number to eight, as in
        ' 00003-00000125. The CAE is added only when it is not empty.
        Dim concepto As String = texPago & " de " & numFact & " del " & _f.Fecha.ToString("dd/MM/yyyy") & " por " & Ui.Moneda(_f.Total) & If(_f.Cae <> "", " (CAE " & _f.Cae & ")", "") & "."
        y = Parrafo(concepto, fNormal, M, y + 15, ANCHO)
        If Not pagoTotal Then y = Parrafo("Saldo pendiente de la factura después de este pago: " & Ui.Moneda(_saldoDespues) & ".", fNormal, M, y + 2, ANCHO) Else y = Parrafo("La factura queda totalmente cancelada.", fNormal, M, y + 2, ANCHO)
        y += 12

        ' ---------- Datos de la operación (forma, cuenta, banco, nº, fecha) ----------
        Texto("Forma de pago", fNegrita, M, y, 200) : y += 16
        ' Medio, Fecha de pago and Importe rows always appear. The other rows appear only when
        ' their value is set, and Cuotas only when it is more than 1. The labels change for
        ' EFECTIVO and CHEQUE.
        Dim datos As New List(Of String())
        datos.Add({"Medio", NombreForma(_c.FormaPago)})
        If _c.CuentaNombre <> "" Then datos.Add({If(_c.FormaPago = "EFECTIVO", "Caja", "Cuenta de destino"), _c.CuentaNombre})
        If _c.Banco <> "" Then datos.Add({If(_c.FormaPago = "CHEQUE", "Banco emisor", "Banco / tarjeta"), _c.Banco})
        If _c.NumeroOperacion <> "" Then datos.Add({If(_c.FormaPago = "CHEQUE", "Nº de cheque", "Nº de operación / comprobante"), _c.NumeroOperacion})
        If _c.Cuotas IsNot Nothing AndAlso _c.Cuotas > 1 Then datos.Add({"Cuotas", _c.Cuotas.ToString()})
        datos.Add({"Fecha de pago", _c.Fecha.ToString("dd/MM/yyyy")})
        datos.Add({"Importe", Ui.Moneda(_c.Importe)})
        ' Each row is 17 points tall, with its separator 15 points below the row top. The value
        ' column starts at x 246 and is 309 wide, so it ends at 555.
        For Each d As String() In datos
            _gfx.DrawLine(LineaSuave, M, y + 15, ANCHO + M, y + 15)
            Texto(d(0), fNormal, M + 4, y + 2, 200)
            Texto(d(1), fNegrita, 246, y + 2, 309)
            y += 17
        Next
        If _c.Observaciones <> "" Then y += 10 : Texto("Observaciones", fNegrita, M, y, 200) : y = Parrafo(_c.Observaciones, fNormal, M, y + 15, ANCHO)

        ' ---------- Firma ----------
        y = Math.Max(y + 50, 640)
        ' The line runs from x 339 to the right edge at 559. The caption is centered in 220
        ' points, which ends at that same edge.
        _gfx.DrawLine(Linea, 339, y, M + ANCHO, y) : Texto("Firma y aclaración", fChica, 339, y + 4, 220, Cen)

        ' ---------- Pie ----------
        _gfx.DrawLine(LineaSuave, M, 800, ANCHO + M, 800)
        Texto("RECIBO CREADO CON PELBENIA  ·  Este recibo deja constancia del pago; el comprobante fiscal es la factura electrónica indicada.", fChica, M, 804, ANCHO, Cen)
    End Sub
End Class
