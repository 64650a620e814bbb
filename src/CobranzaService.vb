''' <summary>
''' Orquesta la cobranza después de registrar un pago: genera el recibo liviano (PDF) y prepara /
''' manda la confirmación por e-mail al cliente. No maneja plata: siempre opera sobre un <see cref="Cobro"/>
''' ya registrado (con su recibo numerado). Las plantillas del e-mail son las guardadas en Configuración
''' (claves MailReciboAsunto / MailReciboCuerpo) con placeholders tipo MailService.
''' </summary>
Public Module CobranzaService

    Public Const AsuntoReciboDefecto As String = "Confirmación de pago - {comprobante}"
    Public Const CuerpoReciboDefecto As String = "Hola {cliente}:" & vbCrLf & vbCrLf &
        "Te confirmamos que se acreditó tu pago de {importe} del {fecha} ({forma}), correspondiente a {comprobante}." & vbCrLf &
        "{saldo}" & vbCrLf &
        "{adjunto}" & vbCrLf & vbCrLf &
        "¡Muchas gracias!" & vbCrLf &
        "{empresa}"

    ''' <summary>
    ''' Invoice total minus approved credit notes linked through FacturaAsociadaId, minus non-voided
    ''' payments with Id up to this one. Later payments are left out, so a reprinted receipt keeps
    ''' the balance as of this payment. For example, total 1000, linked 100, and payments Id 5 = 300
    ''' and Id 7 = 200 give 600 for payment 5.
    ''' </summary>
    Private Function SaldoDespues(c As Cobro) As Decimal
        Return CDec(Db.Escalar("SELECT f.Total
      - (SELECT ISNULL(SUM(n.Total), 0) FROM Facturas n WHERE n.FacturaAsociadaId = f.Id AND n.Estado = 'Aprobada' AND n.TipoCbte IN (3,8,13))
      - (SELECT ISNULL(SUM(x.Importe), 0) FROM Cobros x WHERE x.FacturaId = f.Id AND x.Anulado = 0 AND x.Id <= @c)
   FROM Facturas f WHERE f.Id = @f",
            Db.P("@c", c.Id), Db.P("@f", c.FacturaId)))
    End Function

    ''' <summary>Dónde va el recibo en disco: Recibos\<año-mes>\Recibo_NNNNNNNN_Cliente.pdf.</summary>
    Public Function RutaRecibo(cfg As Configuracion, c As Cobro, f As Factura) As String
        Dim nombre As String = "Recibo_" & c.ReciboNumero.ToString("00000000") & "_" & Limpiar(f.RazonSocial) & ".pdf"
        Return IO.Path.Combine(cfg.CarpetaPdf, "Recibos", c.Fecha.ToString("yyyy-MM"), nombre)
    End Function

    Private Function Limpiar(s As String) As String
        ' Invalid file-name characters become "_", and the result is cut to 40 characters before
        ' trimming.
        For Each c As Char In IO.Path.GetInvalidFileNameChars() : s = s.Replace(c, "_"c) : Next
        Return If(s.Length > 40, s.Substring(0, 40), s).Trim()
    End Function

    ''' <summary>Genera (regenera) el PDF del recibo del cobro; devuelve la ruta.</summary>
    Public Function GenerarRecibo(cobroId As Integer) As String
        Dim c As Cobro = CobrosRepo.Obtener(cobroId)
        ' Voided payments get no receipt.
        If c.Anulado Then Throw New Exception("El cobro está anulado.")
        Dim f As Factura = FacturasRepo.Obtener(c.FacturaId)
        Dim cfg As Configuracion = Configuracion.ParaFactura(f)
        Dim ruta As String = RutaRecibo(cfg, c, f)
        PdfRecibo.Generar(cfg, c, f, SaldoDespues(c), ruta)
        Return ruta
    End Function

    ''' <summary>Reemplaza los placeholders de una plantilla de mail de cobro.</summary>
    Public Function Plantilla(texto As String, c As Cobro, f As Factura, cfg As Configuracion, Optional conRecibo As Boolean = True) As String
        ' Queries the database on every call, and MailPropuesto calls this twice.
        Dim despues As Decimal = SaldoDespues(c)
        Dim adjTxt As String = If(conRecibo, "Te adjuntamos el recibo Nº " & c.ReciboNumero.ToString("00000000") & ".", "")
        Dim comp As String = NombreComprobante(f.TipoCbte) & " " & f.NumeroFormateado
        ' Placeholders that are not listed stay in the text. A Nothing value, such as an empty
        ' CuentaNombre, removes its placeholder.
        Return (If(texto, "")).Replace("{adjunto}", adjTxt).Replace("{cliente}", f.RazonSocial).Replace("{comprobante}", comp) _
            .Replace("{recibo}", c.ReciboNumero.ToString("00000000")).Replace("{importe}", Ui.Moneda(c.Importe)).Replace("{fecha}", c.Fecha.ToString("dd/MM/yyyy")) _
            .Replace("{forma}", NombreForma(c.FormaPago)).Replace("{cuenta}", c.CuentaNombre).Replace("{operacion}", c.NumeroOperacion) _
            .Replace("{saldo}", If(despues > 0.009D, "Queda un saldo pendiente de " & Ui.Moneda(despues) & ".", "La factura quedó totalmente cancelada.")) _
            .Replace("{empresa}", cfg.NombreComercial)
    End Function

    ''' <summary>¿El recibo va obligado como adjunto? Solo en modo PELBENIA es imprescindible.</summary>
    Public Function ReciboObligatorio(cfg As Configuracion) As Boolean
        Return MailService.ModoEnvio(cfg) = "PELBENIA"
    End Function

    ''' <summary>Datos sugeridos para abrir el e-mail de confirmación: {email, asunto, cuerpo}.</summary>
    Public Function MailPropuesto(cobroId As Integer, conRecibo As Boolean) As String()
        Dim c As Cobro = CobrosRepo.Obtener(cobroId)
        Dim f As Factura = FacturasRepo.Obtener(c.FacturaId)
        Dim cfg As Configuracion = Configuracion.ParaFactura(f)
        ' Returns {email, subject, body} in that order. Stored templates take precedence over the
        ' defaults.
        Return {f.Email, Plantilla(cfg.Obtener("MailReciboAsunto", AsuntoReciboDefecto), c, f, cfg, conRecibo),
                Plantilla(cfg.Obtener("MailReciboCuerpo", CuerpoReciboDefecto), c, f, cfg, conRecibo)}
    End Function

    ''' <summary>Genera el recibo (si hace falta) y manda la confirmación por e-mail al cliente.</summary>
    Public Sub EnviarConfirmacion(cobroId As Integer, para As String, asunto As String, cuerpo As String, adjuntarRecibo As Boolean)
        Dim c As Cobro = CobrosRepo.Obtener(cobroId)
        If c.Anulado Then Throw New Exception("El cobro está anulado.")
        Dim cfg As Configuracion = Configuracion.ParaFactura(FacturasRepo.Obtener(c.FacturaId))
        If String.IsNullOrWhiteSpace(para) Then Throw New Exception("Falta el email del cliente.")
        ' In that send mode the attachment is forced regardless of the caller's choice.
        If ReciboObligatorio(cfg) Then adjuntarRecibo = True
        ' The PDF is regenerated on every send, so the attachment reflects the current data.
        Dim adj As String = If(adjuntarRecibo, GenerarRecibo(cobroId), Nothing)
        MailService.Enviar(cfg, para.Trim(), asunto, cuerpo, adj, False)
        ' Marked as sent only after Enviar returns, so a send that throws is not marked.
        CobrosRepo.MarcarReciboEnviado(cobroId)
    End Sub

End Module
