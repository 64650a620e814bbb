Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Base compartida para hablar con los webservices de ARCA/AFIP.
''' </summary>
Public Module Afip

    ''' <summary>
    ''' Serializes appends so concurrent calls don't interleave lines in the daily log.
    ''' </summary>
    Private ReadOnly _lockLog As New Object

    Public Function CarpetaDatos() As String
        Dim p = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FacturadorArca")
        Directory.CreateDirectory(p)
        Return p
    End Function

    ''' <summary>Envía un envelope SOAP y devuelve la respuesta parseada.</summary>
    Public Function EnviarSoap(url As String, soapAction As String, envelope As String) As XDocument
        url = UrlServicio(url)
        ' This setting is process-wide and applies to every other HttpWebRequest too.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' Logged before sending, with credentials masked.
        Log("REQUEST " & url & " [" & soapAction & "]" & vbCrLf & OcultarCredenciales(envelope))

        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "text/xml; charset=utf-8"
        req.Headers.Add("SOAPAction", """" & soapAction & """")
        ' 90 s applies to getting the response and to each stream read or write.
        req.Timeout = 90000
        req.ReadWriteTimeout = 90000
        req.KeepAlive = False

        Dim body = Encoding.UTF8.GetBytes(envelope)
        req.ContentLength = body.Length
        Using s = req.GetRequestStream()
            s.Write(body, 0, body.Length)
        End Using

        Dim resp As String
        Try
            Using r = req.GetResponse(), sr = New StreamReader(r.GetResponseStream(), Encoding.UTF8)
                resp = sr.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' HTTP errors that carry a body are read so the SOAP faultstring can be shown; errors
            ' without a response propagate as the WebException.
            Using sr = New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
                resp = sr.ReadToEnd()
            End Using
            Log("FAULT" & vbCrLf & resp)
            Dim m As String = resp
            Try
                ' If the body isn't XML or has no faultstring, the raw body stays as the message.
                m = If(Valor(XDocument.Parse(resp), "faultstring"), resp)
            Catch
            End Try
            Throw New Exception("ARCA respondió con error: " & m, ex)
        End Try

        Log("RESPONSE" & vbCrLf & OcultarCredenciales(resp))
        ' A non-XML success body throws here, after being logged.
        Return XDocument.Parse(resp)
    End Function

    ''' <summary>
    ''' Si appSettings (App.config) tiene una clave con el host de la URL, p. ej. "wsaa.afip.gov.ar",
    ''' devuelve la URL con esa dirección base en lugar de esquema, host y puerto; si no, la URL tal cual.
    ''' </summary>
    Public Function UrlServicio(url As String) As String
        Dim u As New Uri(url)
        Dim base = System.Configuration.ConfigurationManager.AppSettings(u.Host)
        Return If(String.IsNullOrEmpty(base), url, base.TrimEnd("/"c) & u.PathAndQuery)
    End Function

    ''' <summary>Toma el texto del primer descendiente con ese nombre local.</summary>
    Public Function Valor(x As XContainer, nombre As String) As String
        If x Is Nothing Then Return Nothing
        ' First match in document order at any depth; Nothing when absent or when x is Nothing.
        Dim e = x.Descendants.FirstOrDefault(Function(d) d.Name.LocalName = nombre)
        Return If(e Is Nothing, Nothing, e.Value)
    End Function

    ''' <summary>Devuelve todos los descendientes con ese nombre local.</summary>
    Public Function Elementos(x As XContainer, nombre As String) As IEnumerable(Of XElement)
        ' Lazy: the search runs when the result is enumerated.
        Return x.Descendants.Where(Function(d) d.Name.LocalName = nombre)
    End Function

    ''' AFIP espera fechas como "yyyyMMdd".
    Public Function FechaAfip(d As Date) As String
        Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    Public Function FechaDesdeAfip(s As String) As Date?
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim f As Date
        If Date.TryParseExact(s.Trim, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then Return f
        Return Nothing
    End Function

    ''' AFIP espera los importes con punto decimal y hasta 2 decimales.
    Public Function Importe(v As Decimal) As String
        ' Always a point and no thousands separator: 1234.5 gives "1234.50".
        Return v.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    Public Function Esc(s As String) As String
        ' Nothing becomes "".
        Return System.Security.SecurityElement.Escape(If(s, ""))
    End Function

    Public Sub Log(texto As String)
        Try
            SyncLock _lockLog
                Dim dir = IO.Path.Combine(CarpetaDatos, "logs")
                Directory.CreateDirectory(dir)
                ' One file per day; any logging error is swallowed so it never breaks a webservice
                ' call.
                File.AppendAllText(IO.Path.Combine(dir, "arca_" & Date.Today.ToString("yyyyMMdd") & ".log"),
                    Date.Now.ToString("HH:mm:ss") & " " & texto & vbCrLf & vbCrLf)
            End SyncLock
        Catch
        End Try
    End Sub

    Private Function OcultarCredenciales(s As String) As String
        ' Masks Token, Sign and in0 content with or without a prefix; the second pass masks the
        ' escaped token and sign inside loginCmsReturn.
        Dim r = Text.RegularExpressions.Regex.Replace(s,
            "<(\w+:)?(Token|Sign|in0|token|sign)>[^<]+</", "<$1$2>***</")
        Return Text.RegularExpressions.Regex.Replace(r,
            "&lt;(token|sign)&gt;[^&]+&lt;/", "&lt;$1&gt;***&lt;/")
    End Function

End Module
