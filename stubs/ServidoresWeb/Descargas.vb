' Stand-in de desarrollo: servidor de descargas que reemplaza en esta máquina a descargas.example; sirve el instalador guardado en CARPETA_DATOS/descargas/.
Imports System.IO
Imports System.Text
Imports Microsoft.AspNetCore.Http

Public Module Descargas

    ''' <summary>GET /instalador.exe: el archivo tal cual, con su tamaño y su fecha como Last-Modified; 404 si no hay.</summary>
    Public Async Function Atender(ctx As HttpContext) As Task
        Dim archivo As New FileInfo(Path.Combine(Programa.Datos, "descargas", "instalador.exe"))
        If Not archivo.Exists Then
            ctx.Response.StatusCode = 404
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            Await ctx.Response.WriteAsync("No hay instalador en " & archivo.FullName, Encoding.UTF8)
        Else
            ctx.Response.StatusCode = 200
            ctx.Response.ContentType = "application/octet-stream"
            ctx.Response.ContentLength = archivo.Length
            ctx.Response.Headers.LastModified = archivo.LastWriteTimeUtc.ToString("R")
            Try
                Await ctx.Response.SendFileAsync(archivo.FullName)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is OperationCanceledException
                ' El programa corta la conexión después de leer los encabezados (Actualizador.Consultar).
            End Try
        End If
        System.Console.WriteLine(Date.Now.ToString("HH:mm:ss") & " GET /instalador.exe -> " & ctx.Response.StatusCode)
    End Function

End Module
