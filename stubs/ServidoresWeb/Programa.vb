' Stand-in de desarrollo: programa HTTPS que reemplaza en esta máquina a los servidores web de afuera (ARCA: WSAA, WSFE, padrón; licencias, correo y descargas del fabricante), ruteado por path.
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Logging

''' <summary>
''' Uso:
'''   ServidoresWeb PUERTO CARPETA_DATOS                        sirve https://localhost:PUERTO
'''   ServidoresWeb firmar PEDIDO.csr SALIDA.crt CARPETA_DATOS  emite el .crt como lo hace ARCA
''' La carpeta de datos guarda la CA propia (la "ARCA" de esta máquina), el certificado TLS
''' (cert.pem, para cert-sync --user), los tickets dados y los comprobantes autorizados.
''' </summary>
Public Module Programa

    Public Datos As String
    ''' <summary>Los pedidos se atienden de a uno: el estado en disco es chico y así no hay carreras.</summary>
    Private ReadOnly Candado As New Object

    Public Function Main(args As String()) As Integer
        If args.Length = 4 AndAlso args(0) = "firmar" Then
            Datos = args(3)
            Directory.CreateDirectory(Datos)
            Try
                Certificados.FirmarPedido(args(1), args(2))
            Catch ex As Exception
                System.Console.Error.WriteLine(ex.Message)
                Return 1
            End Try
            System.Console.WriteLine("Certificado emitido por la CA del stand-in: " & args(2))
            Return 0
        End If
        Dim puerto As Integer
        If args.Length <> 2 OrElse Not Integer.TryParse(args(0), puerto) Then
            System.Console.Error.WriteLine("Uso: ServidoresWeb PUERTO CARPETA_DATOS" & vbLf &
                                    "     ServidoresWeb firmar PEDIDO.csr SALIDA.crt CARPETA_DATOS")
            Return 2
        End If
        Datos = args(1)
        Directory.CreateDirectory(Datos)
        Dim tls = Certificados.CertificadoTls()
        Certificados.Ca()

        Dim builder = WebApplication.CreateBuilder()
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        builder.WebHost.ConfigureKestrel(Sub(o) o.ListenLocalhost(puerto, Sub(l) l.UseHttps(tls)))
        Dim app = builder.Build()
        RunExtensions.Run(app, New RequestDelegate(AddressOf Atender))
        System.Console.WriteLine("Sirviendo https://localhost:" & puerto & " - datos en " & Path.GetFullPath(Datos))
        app.Run()
        Return 0
    End Function

    Private Async Function Atender(ctx As HttpContext) As Task
        If ctx.Request.Method = "GET" AndAlso ctx.Request.Path.Value = "/instalador.exe" Then
            Await Descargas.Atender(ctx)
            Return
        End If
        Dim cuerpo As String
        Using sr As New StreamReader(ctx.Request.Body, Encoding.UTF8)
            cuerpo = Await sr.ReadToEndAsync()
        End Using
        Dim r As Respuesta
        SyncLock Candado
            Try
                r = Rutear(ctx.Request.Method, ctx.Request.Path.Value, cuerpo)
            Catch ex As Exception
                r = Soap.Falla("soap:Server", "Server was unable to process request. ---> " & ex.Message)
            End Try
        End SyncLock
        System.Console.WriteLine(Date.Now.ToString("HH:mm:ss") & " " & ctx.Request.Method & " " & ctx.Request.Path.Value & " -> " & r.Estado)
        ctx.Response.StatusCode = r.Estado
        ctx.Response.ContentType = r.Tipo
        Await ctx.Response.Body.WriteAsync(r.Cuerpo, 0, r.Cuerpo.Length)
    End Function

    Private Function Rutear(metodo As String, ruta As String, cuerpo As String) As Respuesta
        If metodo = "POST" Then
            Select Case ruta
                Case "/ws/services/LoginCms" : Return Wsaa.Atender(cuerpo)
                Case "/wsfev1/service.asmx" : Return Wsfe.Atender(cuerpo)
                Case "/sr-padron/webservices/personaServiceA5" : Return Padron.Atender(cuerpo)
                Case "/api/activar.php", "/api/validar.php", "/api/prueba.php", "/api/cuits.php" : Return Licencias.Atender(ruta, cuerpo)
                Case "/api/mail_registrar.php" : Return Correo.Registrar(cuerpo)
                Case "/api/mail_enviar.php" : Return Correo.Enviar(cuerpo)
            End Select
        End If
        Return New Respuesta(404, "text/plain; charset=utf-8", "No existe " & metodo & " " & ruta)
    End Function

    ''' <summary>Lee un archivo XML de la carpeta de datos, o uno vacío con esa raíz si no existe.</summary>
    Public Function CargarXml(nombre As String, raiz As String) As XDocument
        Dim ruta = Path.Combine(Datos, nombre)
        If File.Exists(ruta) Then Return XDocument.Load(ruta)
        Return New XDocument(New XElement(raiz))
    End Function

    Public Sub GuardarXml(doc As XDocument, nombre As String)
        doc.Save(Path.Combine(Datos, nombre))
    End Sub

End Module

Public Class Respuesta
    Public ReadOnly Estado As Integer
    Public ReadOnly Tipo As String
    Public ReadOnly Cuerpo As Byte()

    Public Sub New(estado As Integer, tipo As String, texto As String)
        Me.Estado = estado
        Me.Tipo = tipo
        Me.Cuerpo = New UTF8Encoding(False).GetBytes(texto)
    End Sub
End Class
