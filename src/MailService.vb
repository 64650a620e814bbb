Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Public Module MailService

    Public Const PieMail As String = "Factura generada por PelbeNia - www.facturador-centro.example"

    ' Copia ciega de cada factura enviada.
    Public Const CopiaFacturas As String = "facturacion@facturador-centro.example"

    ' Con "PELBENIA" el mail sale por el Servidor PelbeNia, sin que el negocio
    ' tenga que configurar nada. "SMTP" queda para los que prefieren su
    ' propia cuenta de correo.
    Public Function ModoEnvio(cfg As Configuracion) As String
        Dim def As String = If(cfg.Obtener("SmtpHost", "") = "", "PELBENIA", "SMTP")
        Return cfg.Obtener("MailModo", def).ToUpperInvariant()
    End Function

    ' Envio genérico (recordatorios y pruebas): no lleva copia ciega.
    Public Sub Enviar(cfg As Configuracion, para As String, asunto As String, cuerpo As String, adjunto As String, Optional ccoFacturas As Boolean = False)
        If String.IsNullOrWhiteSpace(para) Then Throw New Exception("El cliente no tiene email cargado.")
        If ModoEnvio(cfg) = "PELBENIA" Then
            EnviarPorPelbeNia(cfg, para, asunto, cuerpo, adjunto, prueba:=False, ccoFacturas:=ccoFacturas)
        Else
            EnviarPorSmtp(cfg, para, asunto, cuerpo, adjunto, ccoFacturas)
        End If
    End Sub

    ' Envio de una factura: lleva la copia ciega a CopiaFacturas.
    Public Sub EnviarFactura(cfg As Configuracion, para As String, asunto As String, cuerpo As String, adjunto As String)
        Enviar(cfg, para, asunto, cuerpo, adjunto, ccoFacturas:=True)
    End Sub

    ' Email de respuestas: a donde llega lo que el cliente le responde al mail de la factura.
    Private Function ResponderA(cfg As Configuracion) As String
        Return cfg.Obtener("MailResponderAFantasia", cfg.Obtener("MailResponderA", cfg.Obtener("MailRemitente", "")))
    End Function

    Public Sub EnviarPrueba(cfg As Configuracion, para As String)
        If ModoEnvio(cfg) = "PELBENIA" Then
            EnviarPorPelbeNia(cfg, para, "", "", Nothing, prueba:=True)
        Else
            EnviarPorSmtp(cfg, para, "Prueba PelbeNia", "Si recibís este mail, la configuración de correo funciona.", Nothing)
        End If
    End Sub

    ' -----------------------------------------------------------------
    ' Envío por el Servidor PelbeNia. Acá solo viaja un token propio de
    ' este equipo.
    ' -----------------------------------------------------------------
    Private Sub EnviarPorPelbeNia(cfg As Configuracion, para As String, asunto As String, cuerpo As String, adjunto As String, prueba As Boolean, Optional ccoFacturas As Boolean = False)
        Dim replyTo As String = ResponderA(cfg)
        If replyTo = "" Then
            Throw New Exception("Cargá tu email para respuestas en Configuración → Correo (ahí van a llegar las respuestas de tus clientes).")
        End If

        Dim valores As New Collections.Specialized.NameValueCollection()
        valores("mid") = Licencia.IdEquipo
        valores("para") = para
        valores("responder_a") = replyTo
        valores("remitente") = If(cfg.NombreComercial = "", "PelbeNia", cfg.NombreComercial)
        valores("prueba") = If(prueba, "1", "0")
        valores("cco") = If(ccoFacturas, "1", "0")

        If Not prueba Then
            If String.IsNullOrEmpty(adjunto) OrElse Not File.Exists(adjunto) Then
                Throw New Exception("No se encontró el PDF de la factura.")
            End If
            valores("asunto") = asunto
            valores("cuerpo") = cuerpo
            valores("pdf_nombre") = Path.GetFileName(adjunto)
            valores("pdf") = Convert.ToBase64String(File.ReadAllBytes(adjunto))
        End If

        ' Intento con el token que tenga; si está vencido, se renueva una vez.
        For intento As Integer = 1 To 2
            valores("token") = TokenServidor(cfg, renovar:=(intento = 2))
            Dim resp = PostServidor("/api/mail_enviar.php", valores)
            Dim estado As String = resp(0).Trim()
            If estado = "OK" Then Return
            If estado <> "TOKEN" Then
                Throw New Exception(If(resp.Length > 1, resp(1), "No se pudo enviar el mail."))
            End If
        Next
        Throw New Exception("No se pudo registrar este equipo en el Servidor PelbeNia.")
    End Sub

    Private Function TokenServidor(cfg As Configuracion, renovar As Boolean) As String
        Dim tok As String = If(renovar, "", Configuracion.Cargar().Obtener("MailToken", ""))
        If tok <> "" Then Return tok

        Dim resp = PostServidor("/api/mail_registrar.php", New Collections.Specialized.NameValueCollection From {
            {"mid", Licencia.IdEquipo},
            {"version", Ui.Version}})
        If resp(0).Trim() <> "OK" OrElse resp.Length < 2 Then
            Throw New Exception(If(resp.Length > 1, resp(1), "No se pudo registrar el equipo."))
        End If
        tok = resp(1).Trim()
        Dim c As Configuracion = Configuracion.Cargar()
        c.Establecer("MailToken", tok)
        c.Guardar()
        cfg.Establecer("MailToken", tok)
        Return tok
    End Function

    Private Function PostServidor(ruta As String, valores As Collections.Specialized.NameValueCollection) As String()
        ' .NET 4.7 WinForms no habilita TLS 1.2 por defecto, y el servidor exige TLS.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Try
            Using wc As New WebClient()
                wc.Headers.Add(HttpRequestHeader.UserAgent, "PelbeNia/" & Ui.Version)
                Dim bytes As Byte() = wc.UploadValues(Afip.UrlServicio("https://facturador-centro.example" & ruta), "POST", valores)
                Return Encoding.UTF8.GetString(bytes).Replace(vbCr, "").Split(ControlChars.Lf)
            End Using
        Catch ex As Net.WebException
            Throw New Exception("No se pudo conectar con el Servidor PelbeNia. Revisá la conexión a internet.", ex)
        End Try
    End Function

    ' -----------------------------------------------------------------
    ' Envío por SMTP propio (para el que prefiere su propia cuenta de
    ' correo/dominio en vez del servidor PelbeNia).
    ' -----------------------------------------------------------------
    Private Sub EnviarPorSmtp(cfg As Configuracion, para As String, asunto As String, cuerpo As String, adjunto As String, Optional ccoFacturas As Boolean = False)
        Dim host As String = cfg.Obtener("SmtpHost", "")
        If host = "" Then Throw New Exception("Falta configurar el servidor SMTP.")

        Using m As New MailMessage()
            Dim remitente As String = cfg.Obtener("MailRemitente", cfg.Obtener("SmtpUsuario", ""))
            m.From = New MailAddress(remitente, If(cfg.NombreComercial = "", remitente, cfg.NombreComercial))

            ' Puede haber más de un destinatario separados por coma o punto y coma.
            For Each dest As String In para.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                m.[To].Add(dest.Trim())
            Next

            m.Subject = asunto

            ' Las respuestas van al email del comercio, no a la casilla de envío.
            Dim replyTo As String = cfg.Obtener("MailResponderAFantasia", cfg.Obtener("MailResponderA", ""))
            If replyTo <> "" Then m.ReplyToList.Add(replyTo)

            If ccoFacturas Then m.Bcc.Add(CopiaFacturas)

            m.Body = (cuerpo & "").TrimEnd() & vbCrLf & vbCrLf & "--" & vbCrLf & PieMail
            m.BodyEncoding = Encoding.UTF8
            m.SubjectEncoding = Encoding.UTF8

            If Not String.IsNullOrEmpty(adjunto) AndAlso File.Exists(adjunto) Then
                m.Attachments.Add(New Attachment(adjunto, "application/pdf"))
            End If

            Dim port As Integer
            If Not Integer.TryParse(cfg.Obtener("SmtpPort", "587"), port) Then port = 587

            Using sc As New SmtpClient(host, port)
                sc.EnableSsl = cfg.Obtener("SmtpSsl", "1") = "1"
                sc.DeliveryMethod = SmtpDeliveryMethod.Network
                sc.UseDefaultCredentials = False
                sc.Credentials = New NetworkCredential(cfg.Obtener("SmtpUsuario", ""), cfg.Obtener("SmtpPassword", ""))
                sc.Timeout = 60000
                sc.Send(m)
            End Using
        End Using
    End Sub

    ' Reemplaza las etiquetas del asunto/cuerpo por los datos de la factura.
    Public Function AplicarPlantilla(texto As String, f As Factura, cfg As Configuracion) As String
        Dim vto As String = If(f.FchVtoPago.HasValue, f.FchVtoPago.Value.ToString("dd/MM/yyyy"), f.Fecha.ToString("dd/MM/yyyy"))
        Dim t As String = If(texto, "")
        t = t.Replace("{cliente}", f.RazonSocial)
        t = t.Replace("{comprobante}", Catalogos.NombreComprobante(f.TipoCbte) & " " & f.NumeroFormateado)
        t = t.Replace("{periodo}", f.PeriodoTexto)
        t = t.Replace("{total}", Ui.Moneda(f.Total))
        t = t.Replace("{vencimiento}", vto)
        t = t.Replace("{cae}", f.Cae)
        t = t.Replace("{empresa}", cfg.NombreComercial)
        Return t
    End Function

End Module
