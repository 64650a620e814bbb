' ObtenerTicket returns a WSAA access ticket for a service, environment and certificate. It tries
' the in-memory cache, then a ticket file on disk, and only then signs a new login request with
' the .pfx and calls loginCms. All of this runs under one shared lock, so concurrent callers wait
' and at most one login is in progress at a time. A new ticket is written to disk and cached, and
' TicketAcceso parses the ticket XML in both the disk and network paths.
Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Linq

''' <summary>
''' Ticket de Acceso de WSAA. Se pide con el .p12 del emisor y se cachea hasta que vence
''' para no firmar en cada operación.
''' </summary>
Public Class Wsaa

    Private Const UrlProd = "https://wsaa.afip.gov.ar/ws/services/LoginCms"
    Private Const UrlHomo = "https://wsaahomo.afip.gov.ar/ws/services/LoginCms"

    ''' <summary>
    ''' Shared by every caller and read or written only inside SyncLock _lock.
    ''' </summary>
    Private Shared ReadOnly _cache As New Dictionary(Of String, TicketAcceso)
    Private Shared ReadOnly _lock As New Object

    Private Shared Function HashCorto(t As String) As String
        Using sh As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
            ' Keeps the key short and free of path characters: 12 hex digits, the first 6 bytes of
            ' the hash.
            Return BitConverter.ToString(sh.ComputeHash(Text.Encoding.UTF8.GetBytes(t))).Replace("-", "").Substring(0, 12)
        End Using
    End Function

    Public Shared Function ObtenerTicket(cfg As Configuracion, servicio As String) As TicketAcceso
        SyncLock _lock
            If String.IsNullOrEmpty(cfg.CertificadoPath) Then _
                Throw New Exception("El emisor " & cfg.CuitEmisor & " no tiene certificado de ARCA configurado.")

            ' Example key: "ws_sr_constancia_inscripcion_prod_" followed by 12 hex digits. The
            ' path is lowercased, so paths that differ only in letter case share a cache entry and
            ' a file.
            Dim clave = servicio & "_" & If(cfg.Produccion, "prod", "homo") & "_" & HashCorto(cfg.CertificadoPath.ToLowerInvariant)

            Dim ta As TicketAcceso = Nothing
            ' A ticket that expires within 5 minutes counts as expired, so it does not lapse
            ' during the call that uses it.
            If _cache.TryGetValue(clave, ta) AndAlso ta.Expiracion > Date.Now.AddMinutes(5) Then Return ta

            ' Reutiliza el XML guardado en disco (el ticket sirve mientras no venza).
            Dim archivoTa = IO.Path.Combine(Afip.CarpetaDatos, "TA_" & clave & ".xml")
            If File.Exists(archivoTa) Then
                ' An unreadable or malformed file is ignored and a new login follows. An expired
                ' file is overwritten further down.
                Try
                    ta = TicketAcceso.DesdeXml(File.ReadAllText(archivoTa))
                    If ta.Expiracion > Date.Now.AddMinutes(5) Then
                        _cache(clave) = ta
                        Return ta
                    End If
                Catch
                End Try
            End If

            Dim tra = GenerarTra(servicio)
            Dim cms = FirmarTra(tra, cfg.CertificadoPath, cfg.CertificadoPassword)
            Dim envelope = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" " &
                "xmlns:wsaa=""http://wsaa.view.sua.dvadac.desein.afip.gov""><soapenv:Header/><soapenv:Body>" &
                "<wsaa:loginCms><wsaa:in0>" & cms & "</wsaa:in0></wsaa:loginCms></soapenv:Body></soapenv:Envelope>"

            Dim doc As XDocument
            Try
                ' WSAA refuses a new ticket while a valid one exists. That fault is rewrapped here
                ' because retrying cannot succeed until the existing ticket expires.
                doc = Afip.EnviarSoap(If(cfg.Produccion, UrlProd, UrlHomo), "", envelope)
            Catch ex As Exception When ex.Message.Contains("TA valido")
                Throw New Exception("ARCA indica que ya existe un ticket de acceso vigente que esta PC no tiene " &
                    "guardado (por ejemplo, si se pidió desde otra máquina). Hay que esperar a que venza " &
                    "(máx. 12 hs) o usar otro certificado." & vbCrLf & ex.Message, ex)
            End Try
            ' The ticket XML arrives as text inside loginCmsReturn; Valor returns it unescaped,
            ' ready for DesdeXml and for saving as is.
            Dim xml = Afip.Valor(doc, "loginCmsReturn")
            If String.IsNullOrEmpty(xml) Then Throw New Exception("WSAA no devolvió ticket de acceso.")

            ta = TicketAcceso.DesdeXml(xml)
            ' Saved before caching so later runs of the program can reuse the ticket through the
            ' file check above.
            File.WriteAllText(archivoTa, xml)  ' reutilizable hasta que venza
            _cache(clave) = ta
            Return ta
        End SyncLock
    End Function

    Private Shared Function GenerarTra(servicio As String) As String
        ' generationTime is set 10 minutes before and expirationTime 10 minutes after the local
        ' clock, a 20-minute window with a zzz offset. uniqueId is the Unix time in seconds,
        ' masked to 32 bits.
        Dim ahora = DateTimeOffset.Now
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<loginTicketRequest version=""1.0"">" &
            "<header><uniqueId>" & CUInt(ahora.ToUnixTimeSeconds() And &HFFFFFFFFL) & "</uniqueId>" &
            "<generationTime>" & ahora.AddMinutes(-10).ToString("yyyy-MM-ddTHH:mm:sszzz") & "</generationTime>" &
            "<expirationTime>" & ahora.AddMinutes(10).ToString("yyyy-MM-ddTHH:mm:sszzz") & "</expirationTime></header>" &
            "<service>" & servicio & "</service></loginTicketRequest>"
    End Function

    ''' <summary>
    ''' Here clave is the .pfx password, not a cache key.
    ''' </summary>
    Private Shared Function FirmarTra(tra As String, rutaPfx As String, clave As String) As String
        If String.IsNullOrWhiteSpace(rutaPfx) OrElse Not File.Exists(rutaPfx) Then _
            Throw New FileNotFoundException("No se encontró el certificado .pfx. Revisá la configuración: " & rutaPfx)

        Dim cert As New X509Certificate2(rutaPfx, clave,
            X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet)
        If Not cert.HasPrivateKey Then Throw New Exception("El .pfx no contiene la clave privada.")
        ' Rejects an expired certificate before signing anything.
        If cert.NotAfter < Date.Now Then Throw New Exception("El certificado venció el " & cert.NotAfter.ToShortDateString)

        ' Without the detached flag, the TRA bytes are embedded in the CMS, and the Base64 of the
        ' whole encoding goes into the in0 element.
        Dim cms As New SignedCms(New ContentInfo(Text.Encoding.UTF8.GetBytes(tra)))
        ' EndCertOnly attaches the signer's certificate alone, without its chain.
        Dim firmante As New CmsSigner(cert) With {
            .IncludeOption = X509IncludeOption.EndCertOnly,
            .DigestAlgorithm = New System.Security.Cryptography.Oid("2.16.840.1.101.3.4.2.1")}
        cms.ComputeSignature(firmante)
        Return Convert.ToBase64String(cms.Encode())
    End Function

End Class

Public Class TicketAcceso

    Public Property Token As String
    Public Property Sign As String
    Public Property Expiracion As Date

    ''' <summary>
    ''' expirationTime carries an offset and is converted to local time so it compares correctly
    ''' with Date.Now. A missing element makes the parse throw, which the disk-file path catches.
    ''' </summary>
    Public Shared Function DesdeXml(xml As String) As TicketAcceso
        Dim doc = XDocument.Parse(xml)
        Return New TicketAcceso With {
            .Token = Afip.Valor(doc, "token"),
            .Sign = Afip.Valor(doc, "sign"),
            .Expiracion = DateTimeOffset.Parse(Afip.Valor(doc, "expirationTime")).LocalDateTime}
    End Function

End Class
