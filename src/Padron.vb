' Consultar checks the CUIT locally, gets an access ticket for this service from Wsaa, sends a
' getPersona_v2 envelope through Afip.EnviarSoap and turns the personaReturn element into a
' DatosPadron. The name comes from datosGenerales or, if that is absent, from errorConstancia.
' Status and address come only from datosGenerales, and the VAT condition is inferred from the
' listed tax ids. Error texts from the error blocks are gathered as warnings. Hijo and Limpiar
' normalise every text value read from the response.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' Consulta del padrón de ARCA (ws_sr_constancia_inscripcion → servicio getPersona_v2).
''' Devuelve los datos fiscales de un CUIT.
''' </summary>
Public Class Padron

    ''' <summary>
    ''' Sent to Wsaa as the service name, which is also part of its cache key, so this ticket is
    ''' cached apart from tickets for other services.
    ''' </summary>
    Private Const Servicio = "ws_sr_constancia_inscripcion"
    ''' <summary>
    ''' Only the operation element is qualified with this namespace; token, sign and the CUIT
    ''' children go unqualified, as the envelope below writes them.
    ''' </summary>
    Private Const NS = "http://a5.soap.ws.server.puc.sr/"

    Private ReadOnly _cfg As Configuracion

    Public Sub New(cfg As Configuracion)
        _cfg = cfg
    End Sub

    Private ReadOnly Property Url As String
        Get
            ' Afip.EnviarSoap may still swap scheme, host and port through appSettings, keyed by
            ' these host names.
            Return If(_cfg.Produccion,
                "https://aws.afip.gov.ar/sr-padron/webservices/personaServiceA5",
                "https://awshomo.afip.gov.ar/sr-padron/webservices/personaServiceA5")
        End Get
    End Property

    ''' <summary>Consulta el padrón por CUIT y devuelve los datos fiscales.</summary>
    Public Function Consultar(cuit As Long) As DatosPadron
        ' Fails before any ticket request or network call.
        If Not Catalogos.CuitValido(cuit) Then Throw New Exception("El CUIT no es válido.")

        Dim ta As TicketAcceso
        ' Any ticket failure is rewrapped with setup guidance, keeping the original as the inner
        ' exception.
        Try
            ta = Wsaa.ObtenerTicket(_cfg, Servicio)
        Catch ex As Exception
            Throw New Exception("No se pudo autorizar la consulta al padrón. Verificá que el certificado esté " &
                "asociado al servicio ""Consulta de Constancia de Inscripción"" (ws_sr_constancia_inscripcion) " &
                "en el Administrador de Relaciones de ARCA.", ex)
        End Try

        ' Token and Sign are escaped because they go in as element text; the two CUITs are Long
        ' values and need no escaping. cuitRepresentada is the configured emitter, idPersona the
        ' CUIT queried.
        Dim envelope =
            "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" " &
            "xmlns:a5=""" & NS & """><soapenv:Header/><soapenv:Body><a5:getPersona_v2>" &
            "<token>" & Afip.Esc(ta.Token) & "</token><sign>" & Afip.Esc(ta.Sign) & "</sign>" &
            "<cuitRepresentada>" & _cfg.CuitEmisor & "</cuitRepresentada>" &
            "<idPersona>" & cuit & "</idPersona>" &
            "</a5:getPersona_v2></soapenv:Body></soapenv:Envelope>"

        Dim doc As XDocument
        Try
            ' EnviarSoap puts the faultstring in its message, so a fault containing "no existe
            ' persona" in any letter case becomes a clearer message; every other error passes
            ' through unchanged.
            doc = Afip.EnviarSoap(Url, "", envelope)
        Catch ex As Exception When ex.Message.ToLowerInvariant.Contains("no existe persona")
            Throw New Exception("ARCA no tiene registrado el CUIT " & Catalogos.FormatearCuit(cuit) & ".", ex)
        End Try

        ' Elementos searches all descendants, so the SOAP wrappers around personaReturn do not
        ' matter; only the first match is used.
        Dim p = Afip.Elementos(doc, "personaReturn").FirstOrDefault
        If p Is Nothing Then Throw New Exception("ARCA no devolvió datos para el CUIT " & Catalogos.FormatearCuit(cuit) & ".")

        Dim datos As New DatosPadron With {.Cuit = cuit}

        ' --- Nombre / razón social -------------------------------------------------
        Dim dg = Afip.Elementos(p, "datosGenerales").FirstOrDefault
        ' When razonSocial is empty, apellido "A" and nombre "B" give "A B"; with only one
        ' present, Trim drops the extra space.
        Dim fuente = If(dg, Afip.Elementos(p, "errorConstancia").FirstOrDefault)
        If fuente IsNot Nothing Then
            Dim rs = Hijo(fuente, "razonSocial")
            If rs = "" Then rs = (Hijo(fuente, "apellido") & " " & Hijo(fuente, "nombre")).Trim
            datos.RazonSocial = rs
        End If

        ' --- Estado del contribuyente ---------------------------------------------
        If dg IsNot Nothing Then
            ' Left unset when datosGenerales is missing, and then no status warning is added
            ' below.
            datos.EstadoClave = Hijo(dg, "estadoClave")

            Dim dom = Afip.Elementos(dg, "domicilioFiscal").FirstOrDefault
            If dom IsNot Nothing Then
                datos.Domicilio = Hijo(dom, "direccion")
                Dim partes As New List(Of String)
                ' Example: localidad "ROSARIO", provincia "SANTA FE", codPostal "2000" give
                ' "ROSARIO, SANTA FE (CP 2000)". The province is skipped when it equals the
                ' locality ignoring case. With only a postal code the result starts with a space.
                Dim loc = Hijo(dom, "localidad"), prov = Hijo(dom, "descripcionProvincia"), cp = Hijo(dom, "codPostal")
                If loc <> "" Then partes.Add(loc)
                If prov <> "" AndAlso Not prov.Equals(loc, StringComparison.OrdinalIgnoreCase) Then partes.Add(prov)
                datos.Localidad = String.Join(", ", partes) & If(cp <> "", " (CP " & cp & ")", "")
            End If
        End If

        ' --- Condición frente al IVA (se infiere según los impuestos) ------------
        Dim mono = Afip.Elementos(p, "datosMonotributo").FirstOrDefault
        ' Flattens the trimmed idImpuesto values from every datosRegimenGeneral block into one
        ' list.
        Dim impuestos = (From ig In Afip.Elementos(p, "datosRegimenGeneral")
                         From i In Afip.Elementos(ig, "idImpuesto")
                         Select i.Value.Trim).ToList

        ' The order of the checks decides ties. Id 20 in the monotributo block wins even if the
        ' general regime lists 30, and 30 wins over 32. A CUIT with no tax ids at all ends up as
        ' 5.
        If mono IsNot Nothing AndAlso Afip.Elementos(mono, "idImpuesto").Any(Function(e) e.Value.Trim = "20") Then
            datos.CondicionIva = 6  ' Monotributista
        ElseIf impuestos.Contains("30") Then
            datos.CondicionIva = 1  ' Responsable Inscripto
        ElseIf impuestos.Contains("32") Then
            datos.CondicionIva = 4  ' IVA Exento
        Else
            datos.CondicionIva = 5  ' Consumidor Final
        End If

        ' --- Advertencias ----------------------------------------------------------
        Dim avisos As New List(Of String)
        If datos.EstadoClave <> "" AndAlso Not datos.EstadoClave.Equals("ACTIVO", StringComparison.OrdinalIgnoreCase) Then
            avisos.Add("Estado de la CUIT: " & datos.EstadoClave)
        End If
        ' Each error text is cleaned before it is added, so Distinct drops repeats that differ
        ' only in spacing or entity encoding. No warnings give an empty string.
        For Each ec In {"errorConstancia", "errorRegimenGeneral", "errorMonotributo"}
            For Each bloque In Afip.Elementos(p, ec)
                For Each err As XElement In Afip.Elementos(bloque, "error")
                    If err.Value.Trim <> "" Then avisos.Add(Limpiar(err.Value))
                Next
            Next
        Next
        datos.Avisos = String.Join(vbCrLf, avisos.Distinct)

        Return datos
    End Function

    ''' <summary>
    ''' Looks only at direct children, unlike Afip.Valor. A missing child gives "" rather than
    ''' Nothing, which lets callers compare with "".
    ''' </summary>
    Private Shared Function Hijo(e As XElement, nombre As String) As String
        Dim c = e.Elements.FirstOrDefault(Function(x) x.Name.LocalName = nombre)
        Return If(c Is Nothing, "", Limpiar(c.Value))
    End Function

    Public Shared Function Limpiar(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        ' Decodes twice so double-encoded text comes out plain: "&amp;amp;" gives "&amp;", then
        ' "&". Whitespace runs, including newlines, become single spaces.
        Return Regex.Replace(WebUtility.HtmlDecode(WebUtility.HtmlDecode(s)), "\s+", " ").Trim
    End Function

End Class
