' Stand-in de desarrollo: Servidor de correo PelbeNia que reemplaza en esta máquina a facturador-centro.example (/api/mail_*); entrega cada mensaje como .eml en CARPETA_DATOS/salida/.
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml.Linq

''' <summary>
''' Protocolo del programa (MailService.PostServidor): POST de formulario, respuesta en líneas.
'''   /api/mail_registrar.php  mid, version              -> "OK" + token  |  "ERROR" + motivo
'''   /api/mail_enviar.php     mid, token, para, responder_a, remitente, prueba, cco
'''                            y, si prueba=0, asunto, cuerpo, pdf_nombre, pdf (base64)
'''                                                      -> "OK"  |  "TOKEN"  |  "ERROR" + motivo
''' Los tokens dados quedan en CARPETA_DATOS/correo_tokens.xml (uno vigente por equipo).
''' </summary>
Public Module Correo

    Private Const Remitente As String = "envios@facturador-centro.example"
    ' La casilla que recibe la copia oculta de las facturas (cco=1).
    Private Const CopiaFacturas As String = "facturacion@facturador-centro.example"
    Private Const ArchivoTokens As String = "correo_tokens.xml"

    Private Function Texto(estado As String, Optional motivo As String = Nothing) As Respuesta
        Return New Respuesta(200, "text/plain; charset=utf-8", If(motivo Is Nothing, estado, estado & vbLf & motivo))
    End Function

    Public Function Registrar(cuerpo As String) As Respuesta
        Dim v = HttpUtility.ParseQueryString(cuerpo)
        Dim mid = If(v("mid"), "").Trim()
        If mid = "" Then Return Texto("ERROR", "Falta el identificador del equipo.")
        Dim token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLowerInvariant()
        Dim doc = CargarXml(ArchivoTokens, "tokens")
        doc.Root.Elements("token").Where(Function(t) CStr(t.@mid) = mid).Remove()
        doc.Root.Add(New XElement("token", New XAttribute("mid", mid), New XAttribute("valor", token),
                                  New XAttribute("dado", Date.Now.ToString("s"))))
        GuardarXml(doc, ArchivoTokens)
        Return Texto("OK", token)
    End Function

    Public Function Enviar(cuerpo As String) As Respuesta
        Dim v = HttpUtility.ParseQueryString(cuerpo)
        Dim mid = If(v("mid"), "").Trim()
        Dim token = If(v("token"), "").Trim()
        If mid = "" Then Return Texto("ERROR", "Falta el identificador del equipo.")
        Dim doc = CargarXml(ArchivoTokens, "tokens")
        If token = "" OrElse Not doc.Root.Elements("token").Any(Function(t) CStr(t.@mid) = mid AndAlso CStr(t.@valor) = token) Then
            Return Texto("TOKEN")
        End If

        Dim prueba = v("prueba"), cco = v("cco")
        If prueba <> "0" AndAlso prueba <> "1" Then Return Texto("ERROR", "El campo prueba debe ser 0 o 1.")
        If cco <> "0" AndAlso cco <> "1" Then Return Texto("ERROR", "El campo cco debe ser 0 o 1.")
        Dim remitenteNombre = If(v("remitente"), "").Trim()
        If remitenteNombre = "" Then Return Texto("ERROR", "Falta el nombre del remitente.")

        Dim destinos As New List(Of MailAddress)
        For Each d In If(v("para"), "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim a As MailAddress = Nothing
            If Not MailAddress.TryCreate(d, a) Then Return Texto("ERROR", "La dirección del destinatario no es válida: " & d)
            destinos.Add(a)
        Next
        If destinos.Count = 0 Then Return Texto("ERROR", "Falta el destinatario.")
        Dim responder As MailAddress = Nothing
        If Not MailAddress.TryCreate(If(v("responder_a"), "").Trim(), responder) Then
            Return Texto("ERROR", "El email para respuestas no es válido: " & v("responder_a"))
        End If

        Using m As New MailMessage()
            m.From = New MailAddress(Remitente, remitenteNombre)
            m.ReplyToList.Add(responder)
            For Each a In destinos : m.To.Add(a) : Next
            If cco = "1" Then m.Bcc.Add(CopiaFacturas)
            m.SubjectEncoding = Text.Encoding.UTF8
            m.BodyEncoding = Text.Encoding.UTF8
            m.BodyTransferEncoding = Net.Mime.TransferEncoding.EightBit
            Dim pdf As Byte() = Nothing, pdfNombre As String = Nothing
            If prueba = "1" Then
                m.Subject = "Prueba de envío - " & remitenteNombre
                m.Body = "Si recibís este mail, el envío de correo por el Servidor PelbeNia funciona." & vbCrLf &
                         "Las respuestas a este mensaje van a " & responder.Address & "."
            Else
                If v("asunto") Is Nothing OrElse v("cuerpo") Is Nothing Then Return Texto("ERROR", "Faltan el asunto o el texto del mensaje.")
                pdfNombre = Path.GetFileName(If(v("pdf_nombre"), "").Trim())
                If Not pdfNombre.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then Return Texto("ERROR", "El adjunto debe ser un PDF (pdf_nombre: " & v("pdf_nombre") & ").")
                Try
                    pdf = Convert.FromBase64String(If(v("pdf"), ""))
                Catch ex As FormatException
                    Return Texto("ERROR", "El PDF adjunto no está en base64.")
                End Try
                If pdf.Length < 5 OrElse Text.Encoding.ASCII.GetString(pdf, 0, 5) <> "%PDF-" Then Return Texto("ERROR", "El adjunto " & pdfNombre & " no es un PDF.")
                m.Subject = v("asunto")
                m.Body = v("cuerpo")
                m.Attachments.Add(New Attachment(New MemoryStream(pdf), pdfNombre, "application/pdf"))
            End If
            Dim nombre = Entregar(m)
            If pdf IsNot Nothing Then File.WriteAllBytes(Path.Combine(CarpetaSalida, nombre & "-" & pdfNombre), pdf)
        End Using
        Return Texto("OK")
    End Function

    Private ReadOnly Property CarpetaSalida As String
        Get
            Return Path.Combine(Programa.Datos, "salida")
        End Get
    End Property

    ''' <summary>Escribe el mensaje como .eml en la carpeta de salida (con X-Receiver por cada
    ''' destinatario, también el de la copia oculta) y devuelve su nombre sin extensión.</summary>
    Private Function Entregar(m As MailMessage) As String
        Dim temporal = Path.Combine(CarpetaSalida, ".armando")
        Directory.CreateDirectory(temporal)
        ' Unlike a real mail server, this stub never reaches SMTP. With SpecifiedPickupDirectory,
        ' SmtpClient only writes the message as a .eml file into the temporary folder.
        Using sc As New SmtpClient() With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory,
                                           .PickupDirectoryLocation = temporal}
            sc.Send(m)
        End Using
        Dim nombre = Date.Now.ToString("yyyyMMdd-HHmmss-fff")
        For Each f In Directory.GetFiles(temporal, "*.eml")
            File.Move(f, Path.Combine(CarpetaSalida, nombre & ".eml"))
        Next
        Directory.Delete(temporal)
        Return nombre
    End Function

End Module
