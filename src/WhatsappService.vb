Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Module WhatsappService

    Public Const MensajeDefecto As String =
        "Hola {cliente}! Te envío la {comprobante} del período {periodo} por {total}, con vencimiento el {vencimiento}." & vbCrLf &
        "Cualquier consulta, avisame. ¡Gracias!" & vbCrLf &
        "{empresa}"

    ''' <summary>
    ''' Any value other than "WEB", including a missing setting, yields DESKTOP.
    ''' </summary>
    Public Function ModoWhatsapp(ByVal cfg As Configuracion) As String
        Select Case cfg.Obtener("WhatsappModo", "DESKTOP")
            Case "WEB" : Return "WEB"
            Case Else : Return "DESKTOP"
        End Select
    End Function

    ''' <summary>
    ''' Uses the same placeholder replacement as the mail template, so both messages accept the same
    ''' parameters.
    ''' </summary>
    Public Function MensajeFactura(ByVal f As Factura, ByVal cfg As Configuracion) As String
        'Manejo PARAMENTROS, el mensaje WhatsApp (y el del mail) comparten los mismos parámetros {cliente} etc.
        Return MailService.AplicarPlantilla(cfg.Obtener("WhatsappMensaje", MensajeDefecto), f, cfg)
    End Function

    ''' <summary>
    ''' Example: "0362 15 4123456" loses the 0, then the 15 at position 3, and gives
    ''' "5493624123456". "+54 9 11 2345-6789" gives "5491123456789".
    ''' </summary>
    Public Function NormalizarNumero(ByVal texto As String) As String
        'Dejo solo dígitos y armo el número ARGENTINO en formato internacional SIN el símbolo +, como exige el enlace wa.me.
        'ARGENTINA: queda 549 + código de área + numero (13 cifras).
        'Acepta entradas con o sin +54, con o sin 9, 0 o 15, con espacios o guiones.
        'Encabezado del número
        Dim t = If(texto, "").Trim()
        'Convierto en TRUE si encuentra "+" o "00", e ingreso parametros en If/Then/Else
        Dim tienePlus = t.StartsWith("+") OrElse t.StartsWith("00")
        'Cargo el número en la variable, todos los caracteres denumeros del 0 al 9
        Dim soloDigitos = New String(t.Where(Function(ch) Char.IsDigit(ch)).ToArray())
        ' A leading 00 is the international prefix, and tienePlus is already true for it.
        If soloDigitos.StartsWith("00") Then soloDigitos = soloDigitos.Substring(2)
        'Si el numero tiene + y no es de Argentina, lo dejo como internacional (vacío si no tiene entre 8 y 15 dígitos)
        If tienePlus AndAlso Not soloDigitos.StartsWith("54") Then _
            Return If(soloDigitos.Length >= 8 AndAlso soloDigitos.Length <= 15, soloDigitos, "")
        'Ya es internacional en formato Argentina
        If soloDigitos.StartsWith("54") AndAlso soloDigitos.Length >= 12 Then soloDigitos = soloDigitos.Substring(2)
        'Quito el 9 inicial
        If soloDigitos.StartsWith("9") AndAlso soloDigitos.Length = 11 Then soloDigitos = soloDigitos.Substring(1)
        'Quito el 0 inicial si es que lo ingresan
        If soloDigitos.StartsWith("0") Then soloDigitos = soloDigitos.Substring(1)
        'Quito el 15 despues del codigo de area
        If soloDigitos.Length = 12 Then
            ' Tries area codes of 2, 3 and 4 digits and removes only the first "15" found.
            For Each pos In {2, 3, 4}
                If soloDigitos.Substring(pos, 2) = "15" Then soloDigitos = soloDigitos.Remove(pos, 2) : Exit For
            Next
        End If
        'Devuelvo el numero, no debe tener menos ni mas de 10 caracteres
        If soloDigitos.Length <> 10 Then Return ""
        Return "549" + soloDigitos
    End Function

    Public Function NumeroCliente(ByVal f As Factura) As String
        Dim cli = ClientesRepo.Obtener(f.ClienteId)
        ' Returns empty when the client is not found, and AbrirChat then rejects it.
        Return If(cli IsNot Nothing, cli.Whatsapp, "")
    End Function

    'Copia el archivo (PDF) al portapapeles para que se pueda pegar (Ctrl+V) en la conversación de WhatsApp.
    Public Sub CopiarArchivo(ByVal ruta As String)
        Dim col As New System.Collections.Specialized.StringCollection()
        col.Add(ruta)
        Dim dto As New DataObject()
        dto.SetFileDropList(col)
        ' copy=True keeps the file list after the application closes. It retries 5 times 100 ms
        ' apart because another process may hold the clipboard.
        Clipboard.SetDataObject(dto, True, 5, 100)
    End Sub

    Public Function AbrirChat(ByVal numero As String, ByVal texto As String, ByVal modoElegido As String) As String
        'Abre una nueva conversación de WhatsApp con el número y el mensaje cargados (para ponerlo el patrón 549 + xxx, es decir para enviar este FORMATO DEBE SER internacional con el 549 al comienzo, 3624 11111111).
        'Devuelve el modo usado ("DESKTOP" o "WEB") para poder informárselo al usuario.
        Dim nroOk = NormalizarNumero(numero)
        If nroOk = "" Then _
            Throw New Exception("Falta el WhatsApp del cliente o no es válido (código de área + número, sin 0 ni 15).")
        ' Only the message needs escaping, since the number is digits only.
        Dim q = "phone=" & nroOk & "&text=" & Uri.EscapeDataString(If(texto, ""))
        If modoElegido <> "WEB" Then
            Try
                Process.Start(New ProcessStartInfo("whatsapp://send?" & q) With {.UseShellExecute = True})
                Return "DESKTOP"
            Catch ex As Win32Exception
                'No hay programa de escritorio: uso la versión web.
            End Try
        End If
        ' Reached both when WEB is chosen and when desktop failed, so the caller may get WEB after
        ' asking for DESKTOP.
        Process.Start(New ProcessStartInfo("https://web.whatsapp.com/send?" & q) With {.UseShellExecute = True})
        Return "WEB"
    End Function

End Module
