' Stand-in de desarrollo: WSAA (loginCms) de ARCA en esta máquina; da tickets de acceso firmados por la CA propia y los valida para WSFE y padrón.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml.Linq

Public Module Wsaa

    Private ReadOnly NsWsaa As XNamespace = "http://wsaa.view.sua.dvadac.desein.afip.gov"
    Private Const NsAxis = "http://xml.apache.org/axis/"
    ''' <summary>Los servicios que este stand-in atiende (y para los que da tickets).</summary>
    Private ReadOnly Servicios As String() = {"wsfe", "ws_sr_constancia_inscripcion"}
    Private Const Fechas = "yyyy-MM-ddTHH:mm:ss.fffzzz"

    Public Function Atender(cuerpo As String) As Respuesta
        Dim op = Soap.Operacion(cuerpo)
        If op Is Nothing OrElse op.Name.LocalName <> "loginCms" Then Return FallaWsaa("xml.bad", "No se ha podido interpretar el XML contra el SCHEMA")

        Dim der As Byte()
        Try
            der = Convert.FromBase64String(Soap.Texto(op, "in0"))
        Catch
            Return FallaWsaa("cms.bad.base64", "No se ha podido decodificar el BASE64")
        End Try
        Dim cms As New SignedCms()
        Try
            cms.Decode(der)
        Catch
            Return FallaWsaa("cms.bad", "El CMS no es valido")
        End Try
        If cms.SignerInfos.Count = 0 OrElse cms.SignerInfos(0).Certificate Is Nothing Then _
            Return FallaWsaa("cms.cert.notFound", "No se ha encontrado certificado de firma en el CMS")
        Try
            cms.CheckSignature(True)
        Catch
            Return FallaWsaa("cms.sign.invalid", "Firma inválida o algoritmo no soportado")
        End Try
        Dim cert = cms.SignerInfos(0).Certificate
        ' Trust comes only from the CA kept in the data folder. Certificates issued by the public
        ' ARCA are therefore rejected here with cms.cert.untrusted, and certificates signed by
        ' this local CA are not accepted by ARCA.
        If Not Certificados.EmitidoPorCa(cert) Then Return FallaWsaa("cms.cert.untrusted", "Certificado no emitido por AC de confianza")
        If cert.NotAfter < Date.Now Then Return FallaWsaa("cms.cert.expired", "Certificado expirado")
        If cert.NotBefore > Date.Now Then Return FallaWsaa("cms.cert.invalid", "Certificado con fecha de inicio posterior a la actual")

        ' El TRA (loginTicketRequest) viaja adentro del CMS.
        Dim tra As XElement, generado, vence As DateTimeOffset
        Try
            tra = XDocument.Parse(Encoding.UTF8.GetString(cms.ContentInfo.Content)).Root
            If tra.Name.LocalName <> "loginTicketRequest" Then Throw New FormatException()
            generado = DateTimeOffset.Parse(Soap.Texto(tra, "generationTime"))
            vence = DateTimeOffset.Parse(Soap.Texto(tra, "expirationTime"))
        Catch
            Return FallaWsaa("xml.bad", "No se ha podido interpretar el XML contra el SCHEMA")
        End Try
        If CStr(tra.Attribute("version")) <> "1.0" Then Return FallaWsaa("xml.version.notSupported", "La versión del documento no es soportada")
        Dim ahora = DateTimeOffset.Now
        If generado > ahora OrElse generado < ahora.AddHours(-24) Then _
            Return FallaWsaa("xml.generationTime.invalid", "El tiempo de generación es posterior a la hora actual o posee más de 24 horas de antigüedad")
        If vence < ahora Then Return FallaWsaa("xml.expirationTime.expired", "El tiempo de expiración es inferior a la hora actual")
        If vence - generado > TimeSpan.FromHours(24) Then Return FallaWsaa("xml.expirationTime.invalid", "El tiempo de expiración del documento es superior a 24 horas")
        Dim servicio = Soap.Texto(tra, "service")
        ' Only wsfe and ws_sr_constancia_inscripcion get tickets in this stub; the public WSAA
        ' grants tickets for many more ARCA services, which fail here with wsn.notFound.
        If Not Servicios.Contains(servicio) Then Return FallaWsaa("wsn.notFound", "Servicio informado inexistente")

        ' Un ticket por certificado y servicio mientras esté vigente.
        Dim tickets = CargarXml("tickets.xml", "tickets")
        Dim clave = cert.Thumbprint & "|" & servicio
        Dim previo = tickets.Root.Elements("ticket").FirstOrDefault(Function(t) CStr(t.Attribute("clave")) = clave)
        If previo IsNot Nothing AndAlso DateTimeOffset.Parse(CStr(previo.Attribute("vence"))) > ahora Then _
            Return FallaWsaa("coe.alreadyAuthenticated", "El CEE ya posee un TA valido para el acceso al WSN solicitado")

        Dim expira = ahora.AddHours(12)
        Dim unico = CUInt(ahora.ToUnixTimeSeconds() And &HFFFFFFFFL)
        Dim sso As New XElement("sso", New XAttribute("version", "2.0"),
            New XElement("id", New XAttribute("src", Certificados.Ca().Subject), New XAttribute("dst", "CN=" & servicio),
                New XAttribute("unique_id", unico), New XAttribute("gen_time", ahora.ToUnixTimeSeconds()),
                New XAttribute("exp_time", expira.ToUnixTimeSeconds())),
            New XElement("operation", New XAttribute("type", "login"), New XAttribute("value", "granted"),
                New XElement("login", New XAttribute("entity", "33693450239"), New XAttribute("service", servicio),
                    New XAttribute("uid", cert.Subject), New XAttribute("authmethod", "cms"),
                    New XAttribute("cuit", Certificados.CuitDe(cert.SubjectName)))))
        Dim tokenBytes = Encoding.UTF8.GetBytes(sso.ToString(SaveOptions.DisableFormatting))
        ' The token is signed with the local CA's key, so only ValidarToken in this stub accepts
        ' it; the public WSFE and padrón services would refuse it.
        Dim firma = Certificados.Ca().GetRSAPrivateKey().SignData(tokenBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)

        If previo IsNot Nothing Then previo.Remove()
        tickets.Root.Add(New XElement("ticket", New XAttribute("clave", clave), New XAttribute("vence", expira.ToString("o"))))
        GuardarXml(tickets, "tickets.xml")

        Dim ticket As New XElement("loginTicketResponse", New XAttribute("version", "1.0"),
            New XElement("header",
                New XElement("source", Certificados.Ca().Subject),
                New XElement("destination", cert.Subject),
                New XElement("uniqueId", unico),
                New XElement("generationTime", ahora.ToString(Fechas)),
                New XElement("expirationTime", expira.ToString(Fechas))),
            New XElement("credentials",
                New XElement("token", Convert.ToBase64String(tokenBytes)),
                New XElement("sign", Convert.ToBase64String(firma))))
        Return Soap.Sobre(New XElement(NsWsaa + "loginCmsResponse",
            New XElement(NsWsaa + "loginCmsReturn",
                "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbLf & ticket.ToString())))
    End Function

    Private Function FallaWsaa(codigo As String, mensaje As String) As Respuesta
        Return Soap.Falla("ns1:" & codigo, mensaje, NsAxis)
    End Function

    ''' <summary>
    ''' Valida un token y sign dados por este WSAA para un servicio. Devuelve "" si sirven, o el motivo
    ''' del rechazo.
    ''' </summary>
    Public Function ValidarToken(token As String, sign As String, servicio As String) As String
        Dim bytes As Byte()
        Try
            bytes = Convert.FromBase64String(token)
            If Not Certificados.Ca().GetRSAPublicKey().VerifyData(bytes, Convert.FromBase64String(sign),
                                                                  HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then _
                Return "Error al verificar hash: VerificacionDeHash"
        Catch
            Return "Error al verificar hash: VerificacionDeHash"
        End Try
        Dim sso = XElement.Parse(Encoding.UTF8.GetString(bytes))
        Dim id = sso.Element("id")
        Dim login = sso.Element("operation").Element("login")
        If CStr(login.Attribute("service")) <> servicio Then Return "El token no corresponde al servicio " & servicio
        Dim gen = DateTimeOffset.FromUnixTimeSeconds(CLng(id.Attribute("gen_time")))
        Dim exp = DateTimeOffset.FromUnixTimeSeconds(CLng(id.Attribute("exp_time")))
        Dim ahora = DateTimeOffset.UtcNow
        If ahora < gen OrElse ahora > exp Then
            Return "No validaron las fechas del token GenTime, ExpTime, NowUTC: " & gen.ToUnixTimeSeconds() & " (" &
                gen.UtcDateTime.ToString("s") & "), " & exp.ToUnixTimeSeconds() & " (" & exp.UtcDateTime.ToString("s") & "), " &
                ahora.UtcDateTime.ToString("s")
        End If
        Return ""
    End Function

End Module
