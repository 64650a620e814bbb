' Stand-in de desarrollo: servidor de licencias que reemplaza en esta máquina a licencias.example; SIEMPRE rechaza (nunca da licencia, validación, prueba ni lista de CUIT).
Imports System.Web

''' <summary>
''' Protocolo del programa (Licencia.Post): POST de formulario, respuesta en líneas de texto.
''' La primera línea "OK" sería aceptación; este servidor responde siempre "ERROR" y, en la
''' segunda línea, el motivo, que el programa muestra o reemplaza por sus propios mensajes.
''' </summary>
Public Module Licencias

    Public Function Atender(ruta As String, cuerpo As String) As Respuesta
        Dim v = HttpUtility.ParseQueryString(cuerpo)
        Dim mid = If(v("mid"), "").Trim()
        Dim codigo = If(v("codigo"), "").Trim()
        Dim motivo As String
        If mid = "" Then
            motivo = "Falta el identificador del equipo."
        Else
            Select Case ruta
                Case "/api/activar.php"
                    motivo = "No hay ninguna compra de PelbeNia Pro registrada para el equipo " & mid & "."
                Case "/api/validar.php"
                    motivo = "La licencia " & If(codigo = "", "(sin código)", codigo) & " no está registrada para el equipo " & mid & "."
                Case "/api/prueba.php"
                    Dim cuit = If(v("cuit"), "").Trim()
                    motivo = "No se puede registrar un período de prueba para el equipo " & mid & If(cuit = "", "", " (CUIT " & cuit & ")") & "."
                Case Else ' /api/cuits.php
                    motivo = "La licencia " & If(codigo = "", "(sin código)", codigo) & " no está registrada; no se vinculan los CUIT " & If(v("cuits"), "") & "."
            End Select
        End If
        Return New Respuesta(200, "text/plain; charset=utf-8", "ERROR" & vbLf & motivo)
    End Function

End Module
