' Builds SOAP 1.1 envelopes as plain strings for the electronic invoicing service and reads the
' replies through the Afip helpers. Every public call goes through Llamar. Llamar wraps the method
' element in the envelope and, unless the call is unauthenticated, puts the Auth block first
' (token and sign from a Wsaa ticket, plus the issuer CUIT). It then posts to the production or
' homologation URL chosen from the configuration. Err and Obs lists in a reply are flattened into
' "Code: Msg" strings. The configuration given to the constructor is the only state, and it fixes
' the environment and CUIT for every call.
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Llamadas al Web Service de Facturación Electrónica de ARCA (WSFE). SOAP versión 1.1 a bajo nivel,
''' sin librerías externas: la URL del servicio (homologación o producción) depende de la configuración.
''' </summary>
Public Class Wsfe
    ''' <summary>
    ''' This serves as both the namespace bound to the ar: prefix and the base of the SOAP action,
    ''' which is sent as NS followed by the method name.
    ''' </summary>
    Private Const NS As String = "http://ar.gov.afip.dif.FEV1/"
    Private ReadOnly _cfg As Configuracion

    Public Sub New(cfg As Configuracion)
        _cfg = cfg
    End Sub

    ''' <summary>
    ''' The getter is evaluated on each request, so a change to Produccion in the shared
    ''' configuration applies to the next call.
    ''' </summary>
    Private ReadOnly Property Url As String
        Get
            Return If(_cfg.Produccion,
                "https://servicios1.afip.gov.ar/wsfev1/service.asmx",
                "https://wswhomo.afip.gov.ar/wsfev1/service.asmx")
        End Get
    End Property

    Private Function AuthXml() As String
        ' A ticket for the "wsfe" service is requested on every authenticated call. Token and Sign
        ' are escaped because they are placed as XML text.
        Dim t = Wsaa.ObtenerTicket(_cfg, "wsfe")
        Return $"<ar:Auth><ar:Token>{Afip.Esc(t.Token)}</ar:Token><ar:Sign>{Afip.Esc(t.Sign)}</ar:Sign><ar:Cuit>{_cfg.CuitEmisor}</ar:Cuit></ar:Auth>"
    End Function

    ''' <summary>
    ''' cuerpo is appended unescaped, so it must already be well-formed XML in the ar: namespace.
    ''' Auth always precedes it inside the method element.
    ''' </summary>
    Private Function Llamar(metodo As String, cuerpo As String, Optional conAuth As Boolean = True) As XDocument
        Dim sb As New StringBuilder()
        sb.Append("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ar=""" & NS & """>")
        sb.Append("<soap:Header/><soap:Body><ar:" & metodo & ">")
        If conAuth Then sb.Append(AuthXml())
        sb.Append(cuerpo)
        sb.Append("</ar:" & metodo & "></soap:Body></soap:Envelope>")
        Return Afip.EnviarSoap(Url, NS & metodo, sb.ToString())
    End Function

    ''' <summary>
    ''' Returns an empty string when there are no Err elements, and callers treat that as "no
    ''' errors".
    ''' </summary>
    Private Shared Function Errores(x As XContainer) As String
        Dim items = From e In Afip.Elementos(x, "Err") Select Afip.Valor(e, "Code") & ": " & Afip.Valor(e, "Msg")
        Return String.Join(" | ", items)
    End Function

    Private Shared Function Observaciones(x As XContainer) As String
        Dim items = From e In Afip.Elementos(x, "Obs") Select Afip.Valor(e, "Code") & ": " & Afip.Valor(e, "Msg")
        Return String.Join(" | ", items)
    End Function

    ''' <summary>Prueba básica de conexión (no requiere autenticación).</summary>
    Public Function Dummy() As String
        ' Sent without Auth, so it works before any certificate or ticket is available.
        Dim x = Llamar("FEDummy", "", False)
        Return "AppServer=" & Afip.Valor(x, "AppServer") & "  DbServer=" & Afip.Valor(x, "DbServer") & "  AuthServer=" & Afip.Valor(x, "AuthServer")
    End Function

    ''' <summary>Devuelve el último número de comprobante autorizado para el punto de venta y tipo indicados.</summary>
    Public Function UltimoAutorizado(ptoVta As Integer, tipoCbte As Integer) As Long
        Dim x = Llamar("FECompUltimoAutorizado",
                       $"<ar:PtoVta>{ptoVta}</ar:PtoVta><ar:CbteTipo>{tipoCbte}</ar:CbteTipo>", True)
        ' Errors are checked before parsing, because Long.Parse throws if CbteNro is missing or
        ' empty.
        Dim err = Errores(x)
        If err <> "" Then Throw New Exception("ARCA (último comprobante autorizado): " & err)
        Return Long.Parse(Afip.Valor(x, "CbteNro"))
    End Function

    ''' <summary>
    ''' Solicita el CAE del comprobante y devuelve el resultado con sus observaciones y errores.
    ''' </summary>
    Public Function SolicitarCae(f As Factura) As RespuestaCae
        Dim sb As New StringBuilder()
        sb.Append("<ar:FeCAEReq>")
        ' CantReg is 1 and both CbteDesde and CbteHasta use f.Numero, so each request authorizes
        ' exactly one voucher whose number the caller supplies.
        sb.Append($"<ar:FeCabReq><ar:CantReg>1</ar:CantReg><ar:PtoVta>{f.PtoVta}</ar:PtoVta><ar:CbteTipo>{f.TipoCbte}</ar:CbteTipo></ar:FeCabReq>")
        sb.Append("<ar:FeDetReq><ar:FECAEDetRequest>")
        sb.Append($"<ar:Concepto>{f.Concepto}</ar:Concepto>")
        sb.Append($"<ar:DocTipo>{f.DocTipo}</ar:DocTipo>")
        sb.Append($"<ar:DocNro>{f.DocNro}</ar:DocNro>")
        sb.Append($"<ar:CbteDesde>{f.Numero}</ar:CbteDesde>")
        sb.Append($"<ar:CbteHasta>{f.Numero}</ar:CbteHasta>")
        sb.Append($"<ar:CbteFch>{Afip.FechaAfip(f.Fecha)}</ar:CbteFch>")
        sb.Append($"<ar:ImpTotal>{Afip.Importe(f.Total)}</ar:ImpTotal>")
        ' Untaxed, exempt and other-tax amounts are always sent as 0.00.
        sb.Append("<ar:ImpTotConc>0.00</ar:ImpTotConc>")
        sb.Append($"<ar:ImpNeto>{Afip.Importe(f.Neto)}</ar:ImpNeto>")
        sb.Append("<ar:ImpOpEx>0.00</ar:ImpOpEx>")
        sb.Append("<ar:ImpTrib>0.00</ar:ImpTrib>")
        sb.Append($"<ar:ImpIVA>{Afip.Importe(f.Iva)}</ar:ImpIVA>")
        ' FchServDesde and FchServHasta must have values here, because .Value throws on an empty
        ' nullable. FchVtoPago is left out for credit notes even when it is set.
        If f.Concepto <> 1 Then  ' Servicios o productos y servicios requieren fechas de servicio.
            sb.Append($"<ar:FchServDesde>{Afip.FechaAfip(f.FchServDesde.Value)}</ar:FchServDesde>")
            sb.Append($"<ar:FchServHasta>{Afip.FechaAfip(f.FchServHasta.Value)}</ar:FchServHasta>")
            If Not f.EsNotaCredito AndAlso f.FchVtoPago.HasValue Then
                sb.Append($"<ar:FchVtoPago>{Afip.FechaAfip(f.FchVtoPago.Value)}</ar:FchVtoPago>")
            End If
        End If
        ' Currency is fixed to pesos at rate 1.
        sb.Append("<ar:MonId>PES</ar:MonId>")
        sb.Append("<ar:MonCotiz>1</ar:MonCotiz>")
        sb.Append($"<ar:CondicionIVAReceptorId>{f.CondicionIvaReceptor}</ar:CondicionIVAReceptorId>")
        ' Para las notas de crédito: factura original asociada.
        If f.Asociada IsNot Nothing Then
            ' The associated voucher is reported under the issuer CUIT taken from the
            ' configuration.
            sb.Append($"<ar:CbtesAsoc><ar:CbteAsoc><ar:Tipo>{f.Asociada.TipoCbte}</ar:Tipo><ar:PtoVta>{f.Asociada.PtoVta}</ar:PtoVta><ar:Nro>{f.Asociada.Numero}</ar:Nro><ar:Cuit>{_cfg.CuitEmisor}</ar:Cuit><ar:CbteFch>{Afip.FechaAfip(f.Asociada.Fecha)}</ar:CbteFch></ar:CbteAsoc></ar:CbtesAsoc>")
        End If

        Dim alic = f.Alicuotas()   ' Desglose de IVA por alícuota.
        ' The whole Iva block is left out when there are no rates. Each rate's percentage is
        ' mapped to its service code through Catalogos.CodigoAlicuota.
        If alic.Count > 0 Then
            sb.Append("<ar:Iva>")
            For Each a In alic
                sb.Append($"<ar:AlicIva><ar:Id>{Catalogos.CodigoAlicuota(a.Alicuota)}</ar:Id><ar:BaseImp>{Afip.Importe(a.Base)}</ar:BaseImp><ar:Importe>{Afip.Importe(a.Importe)}</ar:Importe></ar:AlicIva>")
            Next
            sb.Append("</ar:Iva>")
        End If
        sb.Append("</ar:FECAEDetRequest></ar:FeDetReq></ar:FeCAEReq>")

        Dim x = Llamar("FECAESolicitar", sb.ToString(), True)
        Dim r As New RespuestaCae()
        ' Only the first detail is read, matching CantReg 1. If it is missing, Aprobado keeps its
        ' default and the message still carries any errors.
        Dim det = Afip.Elementos(x, "FECAEDetResponse").FirstOrDefault()
        If det IsNot Nothing Then
            r.Aprobado = (Afip.Valor(det, "Resultado") = "A")
            r.Cae = If(Afip.Valor(det, "CAE"), "")
            r.CaeVto = Afip.FechaDesdeAfip(Afip.Valor(det, "CAEFchVto"))
        End If
        Dim partes As New List(Of String)
        Dim obs = Observaciones(x)
        Dim err = Errores(x)
        If obs <> "" Then partes.Add("Obs: " & obs)
        If err <> "" Then partes.Add("Error: " & err)
        ' Example: one observation "10: x" and no errors gives "Obs: 10: x".
        r.Mensaje = String.Join(" / ", partes)
        ' An "A" result without a CAE counts as rejected, so Aprobado = True always comes with a
        ' non-empty Cae.
        If r.Aprobado AndAlso String.IsNullOrEmpty(r.Cae) Then r.Aprobado = False
        Return r
    End Function

    ''' <summary>
    ''' Consulta un comprobante en ARCA y devuelve la fecha con la que quedó autorizado.
    ''' </summary>
    Public Function FechaComprobante(ptoVta As Integer, tipoCbte As Integer, numero As Long) As Date?
        ' Err elements are not checked here, so a failed query and an unknown voucher both return
        ' Nothing.
        Dim res = Afip.Elementos(Llamar("FECompConsultar",
            $"<ar:FeCompConsReq><ar:CbteTipo>{tipoCbte}</ar:CbteTipo><ar:CbteNro>{numero}</ar:CbteNro><ar:PtoVta>{ptoVta}</ar:PtoVta></ar:FeCompConsReq>", True), "ResultGet").FirstOrDefault()
        If res Is Nothing Then Return Nothing
        Return Afip.FechaDesdeAfip(Afip.Valor(res, "CbteFch"))
    End Function

    ''' <summary>
    ''' Vuelve a consultar un comprobante en ARCA y recupera su CAE y vencimiento.
    ''' </summary>
    Public Function ConsultarComprobante(ptoVta As Integer, tipoCbte As Integer, numero As Long) As RespuestaCae
        ' This is the same query as FechaComprobante, but CodAutorizacion and FchVto are mapped
        ' into the CAE fields. A fixed Mensaje marks the data as recovered rather than freshly
        ' requested.
        Dim res = Afip.Elementos(Llamar("FECompConsultar",
            $"<ar:FeCompConsReq><ar:CbteTipo>{tipoCbte}</ar:CbteTipo><ar:CbteNro>{numero}</ar:CbteNro><ar:PtoVta>{ptoVta}</ar:PtoVta></ar:FeCompConsReq>", True), "ResultGet").FirstOrDefault()
        If res Is Nothing Then Return Nothing
        Return New RespuestaCae With {
            .Aprobado = (Afip.Valor(res, "Resultado") = "A"),
            .Cae = If(Afip.Valor(res, "CodAutorizacion"), ""),
            .CaeVto = Afip.FechaDesdeAfip(Afip.Valor(res, "FchVto")),
            .Mensaje = "Recuperado mediante FECompConsultar"}
    End Function
End Class
