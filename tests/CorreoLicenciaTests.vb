' Tests del correo (MailService en modo PELBENIA y SMTP, CobranzaService.EnviarConfirmacion) y de la licencia
' contra el servidor que siempre rechaza, a través del código del programa y contra los stand-ins:
'   - stubs/ServidoresWeb en https://localhost:18443 (facturador-centro.example y licencias.example de
'     tests/App.config): el correo PelbeNia deja cada mensaje en SERVIDORESWEB_DATOS/salida/;
'   - aiosmtpd en localhost:12525 (modo SMTP), que escribe cada mensaje que recibe en SMTP_LOG;
'   - stubs/SqlServer en localhost,11433.
' Variables de entorno que pone el comando de tests: SERVIDORESWEB_DATOS y SMTP_LOG.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Cada test da de alta su emisor (el plan Free admite uno activo, compartido con las otras clases de la
''' colección) y al terminar lo da de baja y deja la configuración de correo como estaba.
''' </summary>
<Collection("Base de datos")>
Public Class CorreoLicenciaTests
    Implements IDisposable

    ''' <summary>
    ''' Port of the local SMTP test server. ModoSmtp saves it as SmtpPort, so it must match the port
    ''' the test command starts that server on.
    ''' </summary>
    Private Const PuertoSmtp As String = "12525"
    ''' <summary>
    ''' Every mail setting a test may touch. The constructor snapshots these keys and Dispose writes
    ''' them back, so a key changed by a test but missing here would carry over into later tests.
    ''' </summary>
    Private Shared ReadOnly ClavesCorreo() As String = {"MailModo", "SmtpHost", "SmtpPort", "SmtpSsl", "SmtpUsuario", "SmtpPassword",
                                                        "MailRemitente", "MailResponderA", "MailToken", "MailAsunto", "MailCuerpo"}
    ''' <summary>
    ''' Shared generator for invoice numbers and CAE digits, used by every instance of the class.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random()
    ''' <summary>
    ''' Random starting invoice number, so invoices from earlier runs against the same database are
    ''' unlikely to repeat a number. FacturaAprobada advances it with Interlocked.Increment, so each
    ''' invoice created in a run gets the next value.
    ''' </summary>
    Private Shared _numero As Long = Azar.Next(40000000, 80000000)

    ''' <summary>
    ''' Values of the mail keys before the test ran, with "" for keys that had no value.
    ''' </summary>
    Private ReadOnly _antes As New Dictionary(Of String, String)
    ''' <summary>
    ''' Eight hex characters from a fresh GUID. They are put into names and addresses so the
    ''' assertions pick out this test's own rows and messages, for example "Estudio " &amp; _u.
    ''' </summary>
    Private ReadOnly _u As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly _emisor As Emisor

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test: it snapshots the
    ''' mail settings and then registers the issuer.
    ''' </summary>
    Public Sub New(base As BaseDatosFixture)
        Dim cfg = Configuracion.Cargar()
        For Each k In ClavesCorreo
            ' Reading with a "" default lets Dispose also restore keys that were blank.
            _antes(k) = cfg.Obtener(k, "")
        Next
        ' Sales point 3 matches the PtoVta that FacturaAprobada stamps, which produces the
        ' "00003-" part the subject assertions expect.
        _emisor = New Emisor With {.Cuit = BaseDatosTests.CuitNuevo(), .RazonSocial = "Estudio " & _u, .CondicionIva = "MONO", .PuntoVenta = 3}
        EmisoresRepo.Guardar(_emisor)
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test, even when its assertions failed. It saves every
    ''' snapshotted key in one Guardar, then deregisters the issuer to free the single active slot
    ''' of the Free plan for the next test in the collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim cfg = Configuracion.Cargar()
        For Each par In _antes
            cfg.Establecer(par.Key, par.Value)
        Next
        cfg.Guardar()
        EmisoresRepo.Baja(_emisor.Id)
    End Sub

    ' ───────────────────────────── Ayudas ─────────────────────────────

    ''' <summary>Guarda las claves de correo como lo hace Configuración → Correo.</summary>
    Private Shared Sub Correo(ParamArray pares() As String)
        ' Loads the current configuration, so keys not named in the call keep their saved values.
        ' Arguments alternate key and value, so Correo("MailResponderA", "x") changes one key; an
        ' odd count makes pares(i + 1) go out of range.
        Dim cfg = Configuracion.Cargar()
        For i = 0 To pares.Length - 1 Step 2
            cfg.Establecer(pares(i), pares(i + 1))
        Next
        cfg.Guardar()
    End Sub

    Private Shared Sub ModoSmtp(responderA As String)
        ' No TLS and no credentials. The fixed sender is the address the From assertions look for.
        Correo("MailModo", "SMTP", "SmtpHost", "localhost", "SmtpPort", PuertoSmtp, "SmtpSsl", "0", "SmtpUsuario", "", "SmtpPassword", "",
               "MailRemitente", "envios@estudio.example", "MailResponderA", responderA)
    End Sub

    Private Function NuevoCliente(email As String) As Cliente
        ' CuitNuevo gives each client a distinct document number. The email is copied onto the
        ' invoice as f.Email, the address the send helpers use.
        Dim c As New Cliente With {.RazonSocial = "Cliente " & _u, .TipoDoc = 80, .NroDoc = BaseDatosTests.CuitNuevo(), .CondicionIva = 5, .Email = email}
        ClientesRepo.Guardar(c)
        Return c
    End Function

    ''' <summary>Una Factura C aprobada del emisor del test, guardada como la deja la emisión.</summary>
    Private Function FacturaAprobada(cli As Cliente, total As Decimal) As Factura
        ' Fills the fields directly instead of going through emission. The CAE joins two
        ' seven-digit random numbers into 14 digits. Periodo is formatted as yyyyMM.
        Dim f As New Factura With {.Fecha = Date.Today, .TipoCbte = 11, .Estado = "Aprobada", .PtoVta = 3,
                                   .Numero = Threading.Interlocked.Increment(_numero), .EmisorId = _emisor.Id, .CuitEmisor = _emisor.Cuit,
                                   .ClienteId = cli.Id, .RazonSocial = cli.RazonSocial, .DocTipo = cli.TipoDoc, .DocNro = cli.NroDoc,
                                   .CondicionIvaReceptor = cli.CondicionIva, .Email = cli.Email, .Periodo = Date.Today.ToString("yyyyMM"),
                                   .Cae = Azar.Next(1000000, 9999999).ToString() & Azar.Next(1000000, 9999999).ToString(),
                                   .CaeVto = Date.Today.AddDays(10)}
        ' One item with zero VAT. The body assertion in the first mail test expects a total of
        ' 1234.5 to appear as "$ 1.234,50".
        f.Items.Add(New FacturaItem With {.Descripcion = "Abono", .Cantidad = 1, .PrecioUnitario = total, .AlicuotaIva = 0, .Subtotal = total, .Mensual = True})
        f.CalcularTotales()
        ' Insertar gives f its Id, which the send helpers and the SQL checks use afterwards.
        ' ActualizarResultado then writes the result fields of the approved invoice.
        FacturasRepo.Insertar(f)
        FacturasRepo.ActualizarResultado(f)
        Return f
    End Function

    ''' <summary>Como "Enviar por mail" de Comprobantes emitidos: PDF, plantillas de la configuración del
    ''' emisor de la factura, envío y marca de enviada.</summary>
    Private Shared Function EnviarComoComprobantes(f As Factura) As String
        ' The PDF path comes from FacturacionService with the general configuration. The mail
        ' settings come from ParaFactura on the invoice as re-read from the database, so templates
        ' and sender follow the invoice's issuer.
        Dim pdf = New FacturacionService(Configuracion.Cargar()).ObtenerPdf(f.Id)
        Dim cfg = Configuracion.ParaFactura(FacturasRepo.Obtener(f.Id))
        MailService.EnviarFactura(cfg, f.Email, MailService.AplicarPlantilla(cfg.Obtener("MailAsunto", ""), f, cfg),
                                  MailService.AplicarPlantilla(cfg.Obtener("MailCuerpo", ""), f, cfg), pdf)
        ' Runs only after EnviarFactura returns, so a send that throws leaves EmailEnviado unset.
        ' The PDF path is returned so the tests can compare it byte for byte with the attachment.
        FacturasRepo.MarcarEmailEnviado(f.Id)
        Return pdf
    End Function

    Private Shared ReadOnly Property Salida As String
        Get
            ' Evaluated on every access. It throws with a readable message when the variable is
            ' unset, instead of failing on a path built from nothing.
            Dim datos = Environment.GetEnvironmentVariable("SERVIDORESWEB_DATOS")
            If String.IsNullOrEmpty(datos) Then Throw New Exception("Falta la variable SERVIDORESWEB_DATOS (ver el comentario de este archivo).")
            Return Path.Combine(datos, "salida")
        End Get
    End Property

    Private Shared Function EmlEntregados() As String()
        ' A missing directory counts as no messages, so the first snapshot works before any
        ' delivery has created it.
        Return If(Directory.Exists(Salida), Directory.GetFiles(Salida, "*.eml"), New String() {})
    End Function

    ''' <summary>Corre el envío y devuelve el único .eml que dejó en la salida el correo PelbeNia.</summary>
    Private Shared Function EntregadoPorPelbeNia(envio As Action) As String
        Dim antes = EmlEntregados()
        envio()
        ' Set difference of the file lists. Single fails the test if the send left no new .eml or
        ' more than one.
        Return EmlEntregados().Except(antes).Single()
    End Function

    ''' <summary>Corre el envío y devuelve el único mensaje que aiosmtpd escribió en SMTP_LOG.</summary>
    Private Shared Function RecibidoPorSmtp(envio As Action) As String
        Dim log = Environment.GetEnvironmentVariable("SMTP_LOG")
        If String.IsNullOrEmpty(log) Then Throw New Exception("Falta la variable SMTP_LOG (ver el comentario de este archivo).")
        ' The log only grows, so only text past its previous length belongs to this send. The
        ' offset is in characters of the decoded text, which matches Substring.
        Dim antes = LeerCompartido(log).Length
        envio()
        Dim nuevo = ""
        ' The server writes the message after the SMTP exchange ends. Polling up to 50 times, 100
        ' ms apart, gives it about five seconds and stops at the first end marker.
        For intento = 1 To 50
            nuevo = LeerCompartido(log).Substring(antes)
            If nuevo.Contains("------------ END MESSAGE ------------") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Singleline lets .*? span lines, and the lazy match keeps two messages apart. If polling
        ' ran out without an end marker there is no match, and Single fails.
        Dim m = Regex.Matches(nuevo, "---------- MESSAGE FOLLOWS ----------\r?\n(.*?)------------ END MESSAGE ------------", RegexOptions.Singleline)
        Return m.Cast(Of Match)().Single().Groups(1).Value
    End Function

    Private Shared Function LeerCompartido(ruta As String) As String
        ' FileShare.ReadWrite allows opening the log while the SMTP server still holds it open for
        ' writing.
        Using fs As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), sr As New StreamReader(fs, Encoding.UTF8)
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>Los valores de un encabezado del mensaje (desplegado y con las palabras codificadas de
    ''' RFC 2047 decodificadas).</summary>
    Private Shared Function Encabezados(mensaje As String, nombre As String) As String()
        ' The header block ends at the first empty line. Removing CR first makes CRLF and LF
        ' messages split the same way.
        Dim cabecera = Regex.Split(mensaje.Replace(vbCr, ""), "\n\n")(0)
        ' Unfolds continuation lines: a newline followed by spaces or tabs becomes one space, so a
        ' folded Subject reads as one line.
        cabecera = Regex.Replace(cabecera, "\n[ \t]+", " ")
        ' Matches "Name:" at the start of a line, ignoring case, so asking for "To" does not pick
        ' up "Reply-To". Every occurrence is returned, so two X-Receiver lines give two elements.
        Return cabecera.Split(ControlChars.Lf).
            Where(Function(l) l.StartsWith(nombre & ":", StringComparison.OrdinalIgnoreCase)).
            Select(Function(l) Decodificar(l.Substring(nombre.Length + 1).Trim())).ToArray()
    End Function

    Private Shared Function Encabezado(mensaje As String, nombre As String) As String
        ' Throws when the header is missing or repeated.
        Return Encabezados(mensaje, nombre).Single()
    End Function

    Private Shared Function Decodificar(valor As String) As String
        ' Whitespace between adjacent encoded words is not part of the text under RFC 2047.
        ' Removing it before decoding joins a subject split across words without stray spaces.
        valor = Regex.Replace(valor, "(\?=)\s+(=\?)", "$1$2")
        ' The groups are the charset, B or Q, and the payload. Text outside encoded words is
        ' returned unchanged.
        Return Regex.Replace(valor, "=\?([^?]+)\?([BbQq])\?([^?]*)\?=",
            Function(m)
                ' The charset name comes from the word itself, and GetEncoding throws for a name
                ' it does not know.
                Dim cod = Encoding.GetEncoding(m.Groups(1).Value)
                If m.Groups(2).Value.ToUpperInvariant() = "B" Then Return cod.GetString(Convert.FromBase64String(m.Groups(3).Value))
                Return cod.GetString(BytesQ(m.Groups(3).Value, True))
            End Function)
    End Function

    ''' <summary>Bytes de un texto quoted-printable (con "_" por espacio en los encabezados).</summary>
    Private Shared Function BytesQ(t As String, encabezado As Boolean) As Byte()
        Dim bytes As New List(Of Byte)
        Dim i = 0
        While i < t.Length
            ' "=" followed by two hex digits becomes one byte. A "=" without them is copied as a
            ' literal character.
            If t(i) = "="c AndAlso i + 2 < t.Length AndAlso Uri.IsHexDigit(t(i + 1)) AndAlso Uri.IsHexDigit(t(i + 2)) Then
                bytes.Add(Convert.ToByte(t.Substring(i + 1, 2), 16)) : i += 3
            Else
                ' Any other character is added as its UTF-8 bytes. In headers (encabezado True),
                ' "_" stands for a space.
                bytes.AddRange(Encoding.UTF8.GetBytes(If(encabezado AndAlso t(i) = "_"c, " ", t(i).ToString()))) : i += 1
            End If
        End While
        Return bytes.ToArray()
    End Function

    ''' <summary>Las partes MIME del mensaje: {encabezados, contenido decodificado}.</summary>
    Private Shared Function Partes(mensaje As String) As List(Of Tuple(Of String, Byte()))
        Dim l As New List(Of Tuple(Of String, Byte()))
        ' Takes the first boundary parameter found anywhere in the message. Without one, the
        ' message is treated as having no parts.
        Dim limite = Regex.Match(mensaje, "boundary=""?([^"";\r\n]+)""?", RegexOptions.IgnoreCase)
        If Not limite.Success Then Return l
        ' Splitting on "--" plus the boundary, Skip(1) drops the preamble. The chunk after the
        ' closing "--boundary--" has no blank line and is skipped by the next check.
        For Each trozo In mensaje.Replace(vbCr, "").Split({"--" & limite.Groups(1).Value}, StringSplitOptions.None).Skip(1)
            Dim corte = trozo.IndexOf(vbLf & vbLf)
            If corte < 0 Then Continue For
            Dim cab = Regex.Replace(trozo.Substring(0, corte), "\n[ \t]+", " ")
            ' +2 skips both LFs of the blank line. The body keeps the newline that came before the
            ' next delimiter.
            Dim cuerpo = trozo.Substring(corte + 2)
            Dim datos As Byte()
            If Regex.IsMatch(cab, "Content-Transfer-Encoding:\s*base64", RegexOptions.IgnoreCase) Then
                ' Base64 bodies are wrapped across lines, so all whitespace is removed before
                ' decoding.
                datos = Convert.FromBase64String(Regex.Replace(cuerpo, "\s", ""))
            ElseIf Regex.IsMatch(cab, "Content-Transfer-Encoding:\s*quoted-printable", RegexOptions.IgnoreCase) Then
                ' Removes soft line breaks ("=" at the end of a line; CR is already gone), then
                ' decodes without the header-only "_" rule.
                datos = BytesQ(Regex.Replace(cuerpo, "=\n", ""), False)
            Else
                ' Other encodings are kept as the UTF-8 bytes of the text.
                datos = Encoding.UTF8.GetBytes(cuerpo)
            End If
            l.Add(Tuple.Create(cab, datos))
        Next
        Return l
    End Function

    ' ───────────────────────────── Correo PelbeNia ─────────────────────────────

    <Fact>
    Public Sub PelbeNia_FacturaConSuPdfYCopiaOcultaRenovandoElTokenYLuegoLaPrueba()
        ' Modo por defecto (sin servidor SMTP) con un token que el servidor no dio.
        Correo("MailModo", "", "SmtpHost", "", "MailRemitente", "", "MailResponderA", "respuestas-" & _u & "@estudio.example",
               "MailToken", "vencido-" & _u, "MailAsunto", "{comprobante} de {empresa}", "MailCuerpo", "Hola {cliente}: adjuntamos tu factura por {total}.")
        ' 1234.5 exercises both the thousands separator and the decimals in the rendered total, "$
        ' 1.234,50".
        Dim f = FacturaAprobada(NuevoCliente("cliente-" & _u & "@ejemplo.com"), 1234.5D)
        Dim pdf As String = Nothing
        ' The lambda assigns the captured pdf variable, so the path is still available after the
        ' helper returns the .eml.
        Dim eml = EntregadoPorPelbeNia(Sub() pdf = EnviarComoComprobantes(f))

        Dim texto = File.ReadAllText(eml, Encoding.UTF8)
        ' Sales point padded to 5 digits and number to 8. For example, number 40000001 gives
        ' "Factura C 00003-40000001".
        Dim comprobante = "Factura C 00003-" & f.Numero.ToString("00000000")
        Assert.Equal(comprobante & " de Estudio " & _u, Encabezado(texto, "Subject"))
        Assert.Contains("Estudio " & _u, Encabezado(texto, "From"))
        Assert.Equal("respuestas-" & _u & "@estudio.example", Encabezado(texto, "Reply-To"))
        Assert.Equal("cliente-" & _u & "@ejemplo.com", Encabezado(texto, "To"))
        ' X-Receiver lists the envelope recipients: the client plus MailService.CopiaFacturas, the
        ' hidden copy, which does not appear in To.
        Assert.Equal({"cliente-" & _u & "@ejemplo.com", MailService.CopiaFacturas}, Encabezados(texto, "X-Receiver"))
        Assert.Contains("Hola Cliente " & _u & ": adjuntamos tu factura por $ 1.234,50.", texto)
        Dim adjunto = Partes(texto).Single(Function(p) p.Item1.Contains("application/pdf"))
        Assert.Contains(Path.GetFileName(pdf), Decodificar(adjunto.Item1))
        Assert.Equal(File.ReadAllBytes(pdf), adjunto.Item2)
        ' The server also stores each attachment next to the .eml, named as the .eml path without
        ' its extension, a dash, and the PDF file name.
        Assert.Equal(File.ReadAllBytes(pdf), File.ReadAllBytes(Path.ChangeExtension(eml, Nothing) & "-" & Path.GetFileName(pdf)))
        Assert.Equal(Date.Today, CDate(Db.Escalar("SELECT EmailEnviado FROM Facturas WHERE Id = @id", Db.P("@id", f.Id))).Date)

        ' El token vencido se renovó una vez y quedó guardado; la prueba sale con él, sin copia oculta.
        Dim token = Configuracion.Cargar().Obtener("MailToken")
        Assert.NotEqual("vencido-" & _u, token)
        Assert.NotEqual("", token)
        Dim prueba = File.ReadAllText(EntregadoPorPelbeNia(Sub() MailService.EnviarPrueba(Configuracion.Cargar(), "yo-" & _u & "@estudio.example")), Encoding.UTF8)
        ' The second send reuses the stored token, so it is not renewed again.
        Assert.Equal(token, Configuracion.Cargar().Obtener("MailToken"))
        Assert.Equal("Prueba de envío - Estudio " & _u, Encabezado(prueba, "Subject"))
        Assert.Equal({"yo-" & _u & "@estudio.example"}, Encabezados(prueba, "X-Receiver"))
        Assert.Equal("respuestas-" & _u & "@estudio.example", Encabezado(prueba, "Reply-To"))
        Assert.Empty(Partes(prueba).Where(Function(p) p.Item1.Contains("application/pdf")))
    End Sub

    <Fact>
    Public Sub Correo_SinDestinatarioSinEmailDeRespuestaSinPdfYSinServidorSmtpNoSaleNada()
        ' A file holding only a PDF header is enough for these checks, which fail before anything
        ' is sent.
        Dim pdf = Path.Combine(Path.GetTempPath(), "correo_" & _u & ".pdf")
        File.WriteAllText(pdf, "%PDF-1.4")
        Correo("MailModo", "PELBENIA", "MailRemitente", "", "MailResponderA", "")
        Dim antes = EmlEntregados()
        Dim cfg = Configuracion.Cargar()
        ' " " counts as no recipient. This check comes before the reply-to check, since
        ' MailResponderA is still blank here.
        Assert.Equal("El cliente no tiene email cargado.",
                     Assert.Throws(Of Exception)(Sub() MailService.EnviarFactura(cfg, " ", "Asunto", "Cuerpo", pdf)).Message)
        Assert.Equal("Cargá tu email para respuestas en Configuración → Correo (ahí van a llegar las respuestas de tus clientes).",
                     Assert.Throws(Of Exception)(Sub() MailService.EnviarFactura(cfg, "a@ejemplo.com", "Asunto", "Cuerpo", pdf)).Message)

        Correo("MailResponderA", "respuestas@estudio.example")
        cfg = Configuracion.Cargar()
        ' Once a reply-to address exists, the next check is that the attachment exists; the path
        ' with ".borrado" appended was never created.
        Assert.Equal("No se encontró el PDF de la factura.",
                     Assert.Throws(Of Exception)(Sub() MailService.EnviarFactura(cfg, "a@ejemplo.com", "Asunto", "Cuerpo", pdf & ".borrado")).Message)

        Correo("MailModo", "SMTP", "SmtpHost", "")
        ' In SMTP mode an empty host is rejected, here through EnviarPrueba.
        Assert.Equal("Falta configurar el servidor SMTP.",
                     Assert.Throws(Of Exception)(Sub() MailService.EnviarPrueba(Configuracion.Cargar(), "a@ejemplo.com")).Message)
        ' None of the failed attempts may leave a message in the output directory.
        Assert.Equal(antes, EmlEntregados())
        File.Delete(pdf)
    End Sub

    ' ───────────────────────────── Confirmación de pago ─────────────────────────────

    <Fact>
    Public Sub Cobranza_ConfirmacionConElReciboAdjuntoMarcaElCobroEnviado()
        Correo("MailModo", "PELBENIA", "SmtpHost", "", "MailResponderA", "cobranzas-" & _u & "@estudio.example")
        Dim f = FacturaAprobada(NuevoCliente("pagador-" & _u & "@ejemplo.com"), 1000)
        ' 400 paid out of 1000 leaves the "$ 600,00" balance asserted below.
        Dim id = CobrosRepo.Registrar(New Cobro With {.FacturaId = f.Id, .Fecha = Date.Today, .Importe = 400, .FormaPago = "EFECTIVO"})
        Dim c = CobrosRepo.Obtener(id)
        ' As used here, index 0 is the address, 1 the subject and 2 the body.
        Dim propuesto = CobranzaService.MailPropuesto(id, conRecibo:=True)

        ' Un envío que el servidor rechaza no marca el cobro.
        Assert.Equal("La dirección del destinatario no es válida: sin-arroba",
                     Assert.Throws(Of Exception)(Sub() CobranzaService.EnviarConfirmacion(id, "sin-arroba", propuesto(1), propuesto(2), True)).Message)
        ' A rejected address leaves ReciboEnviado as Nothing.
        Assert.Null(CobrosRepo.Obtener(id).ReciboEnviado)

        ' En modo PELBENIA el recibo va siempre, aunque no se lo pida.
        Dim eml = EntregadoPorPelbeNia(Sub() CobranzaService.EnviarConfirmacion(id, " " & propuesto(0) & " ", propuesto(1), propuesto(2), False))
        Dim texto = File.ReadAllText(eml, Encoding.UTF8)
        Assert.Equal("Confirmación de pago - Factura C 00003-" & f.Numero.ToString("00000000"), Encabezado(texto, "Subject"))
        ' The address was passed with spaces around it, yet the recipient arrives trimmed.
        Assert.Equal({"pagador-" & _u & "@ejemplo.com"}, Encabezados(texto, "X-Receiver"))
        Assert.Equal("cobranzas-" & _u & "@estudio.example", Encabezado(texto, "Reply-To"))
        Assert.Contains("Te adjuntamos el recibo Nº " & c.ReciboNumero.ToString("00000000") & ".", texto)
        Assert.Contains("Queda un saldo pendiente de $ 600,00.", texto)
        ' Path of the receipt PDF for this payment, compared byte for byte with the attachment.
        Dim recibo = CobranzaService.RutaRecibo(Configuracion.ParaFactura(f), c, f)
        Dim adjunto = Partes(texto).Single(Function(p) p.Item1.Contains("application/pdf"))
        Assert.Contains(Path.GetFileName(recibo), Decodificar(adjunto.Item1))
        Assert.Equal(File.ReadAllBytes(recibo), adjunto.Item2)
        Assert.Equal(Date.Today, CobrosRepo.Obtener(id).ReciboEnviado.Value.Date)
    End Sub

    ' ───────────────────────────── Correo por SMTP ─────────────────────────────

    <Fact>
    Public Sub Smtp_FacturaConfirmacionSinReciboYPruebaLleganAlServidor()
        ModoSmtp("respuestas-" & _u & "@estudio.example")
        ' {vencimiento} is expected to render as today's date in dd/MM/yyyy.
        Correo("MailAsunto", "Tu factura {comprobante}", "MailCuerpo", "Hola {cliente}, vence el {vencimiento}.")
        Dim f = FacturaAprobada(NuevoCliente("cliente-" & _u & "@ejemplo.com"), 800)
        Dim pdf As String = Nothing
        Dim factura = RecibidoPorSmtp(Sub() pdf = EnviarComoComprobantes(f))
        Assert.Equal("Tu factura Factura C 00003-" & f.Numero.ToString("00000000"), Encabezado(factura, "Subject"))
        Assert.Contains("<envios@estudio.example>", Encabezado(factura, "From"))
        Assert.Contains("Estudio " & _u, Encabezado(factura, "From"))
        Assert.Contains("cliente-" & _u & "@ejemplo.com", Encabezado(factura, "To"))
        Assert.Contains("respuestas-" & _u & "@estudio.example", Encabezado(factura, "Reply-To"))
        Dim piezas = Partes(factura)
        ' El texto lleva el pie del programa.
        Dim cuerpo = Encoding.UTF8.GetString(piezas.Single(Function(p) p.Item1.Contains("text/plain")).Item2).Replace(vbCr, "")
        ' In SMTP mode the body is the filled template, an empty line, a "--" line, and
        ' MailService.PieMail.
        Assert.Contains("Hola Cliente " & _u & ", vence el " & Date.Today.ToString("dd/MM/yyyy") & "." & vbLf & vbLf & "--" & vbLf & MailService.PieMail, cuerpo)
        Dim adjunto = piezas.Single(Function(p) p.Item1.Contains("application/pdf"))
        Assert.Contains(Path.GetFileName(pdf), Decodificar(adjunto.Item1))
        Assert.Equal(File.ReadAllBytes(pdf), adjunto.Item2)

        ' Fuera del modo PELBENIA el recibo es opcional: sin él, el mensaje no lleva adjunto.
        Dim id = CobrosRepo.Registrar(New Cobro With {.FacturaId = f.Id, .Fecha = Date.Today, .Importe = 800})
        Dim propuesto = CobranzaService.MailPropuesto(id, conRecibo:=False)
        Dim confirmacion = RecibidoPorSmtp(Sub() CobranzaService.EnviarConfirmacion(id, propuesto(0), propuesto(1), propuesto(2), False))
        Assert.Equal("Confirmación de pago - Factura C 00003-" & f.Numero.ToString("00000000"), Encabezado(confirmacion, "Subject"))
        Assert.DoesNotContain(Partes(confirmacion), Function(p) p.Item1.Contains("application/pdf"))
        ' The payment is marked as sent even though no receipt went with it.
        Assert.Equal(Date.Today, CobrosRepo.Obtener(id).ReciboEnviado.Value.Date)

        Dim prueba = RecibidoPorSmtp(Sub() MailService.EnviarPrueba(Configuracion.Cargar(), "yo-" & _u & "@estudio.example"))
        ' The SMTP test message has its own subject, unlike the "Prueba de envío - …" of the
        ' default mode.
        Assert.Equal("Prueba PelbeNia", Encabezado(prueba, "Subject"))
        Assert.Contains("yo-" & _u & "@estudio.example", Encabezado(prueba, "To"))
    End Sub

    ' ───────────────────────────── Licencia ─────────────────────────────

    ''' <summary>Nada de lo que contesta el servidor de licencias queda guardado: el plan sigue Free.</summary>
    Private Shared Sub SigueFree()
        ' Clears the cached licence state so EsPro is evaluated again, then checks that all four
        ' licence keys are still blank.
        Licencia.Invalidar()
        Assert.False(Licencia.EsPro)
        Dim cfg = Configuracion.Cargar()
        Assert.Equal({"", "", "", ""}, {"Licencia", "LicenciaValidacion", "LicenciaCuits", "PruebaFree"}.Select(Function(k) cfg.Obtener(k)).ToArray())
    End Sub

    <Fact>
    Public Sub Licencia_ActivarValidarYPedirLaPruebaSonRechazados()
        ' Ventana Licencia, "Ya pagué: activar".
        Assert.Equal("No hay ninguna compra de PelbeNia Pro registrada para el equipo " & Licencia.IdEquipo & ".",
                     Assert.Throws(Of Exception)(Function() Licencia.Activar()).Message)
        ' Sin licencia guardada no hay nada que validar.
        Licencia.ValidarOnline()
        ' With no saved licence, both validation calls must return without throwing.
        Licencia.ValidarOnlineSiCorresponde()
        ' El período de prueba del plan Free, para el CUIT del emisor.
        Dim cfg = Configuracion.Cargar()
        ' The message carries the machine ID and the CUIT of the issuer created in the
        ' constructor.
        Assert.Equal("No se puede registrar un período de prueba para el equipo " & Licencia.IdEquipo & " (CUIT " & _emisor.Cuit & ").",
                     Assert.Throws(Of Exception)(Sub() Licencia.ActualizarPrueba(cfg)).Message)
        ' This variant does not throw. Prueba(cfg).Bloqueo then holds the connection message.
        Licencia.ActualizarPruebaSiCorresponde()
        Assert.Equal("No se pudo confirmar el período de prueba con el servidor de PelbeNia. Revisá la conexión a internet y volvé a intentar.",
                     Licencia.Prueba(cfg).Bloqueo)
        SigueFree()
    End Sub

    <Fact>
    Public Sub Licencia_EmitirFrenaEnElCupoDelPlanFreeSinTocarArca()
        Dim cli = NuevoCliente("cliente-" & _u & "@ejemplo.com")
        ' A monthly item is what FacturarCliente would bill. It must still be listed after the
        ' refusal.
        ItemsRepo.Guardar(New ClienteItem With {.ClienteId = cli.Id, .Descripcion = "Abono", .Cantidad = 1, .PrecioUnitario = 100, .AlicuotaIva = 21, .Mensual = True})
        Dim motivo = "No se pudo confirmar el período de prueba con el servidor de PelbeNia. Revisá la conexión a internet y volvé a intentar."
        Dim cfg = Configuracion.Cargar()

        ' With the trial unconfirmed, the quota check throws the trial's block reason, and no
        ' invoices remain.
        Assert.Equal(motivo, Assert.Throws(Of LimiteAlcanzadoException)(Sub() Licencia.VerificarCupo(cfg)).Message)
        Assert.Equal(0, Licencia.Restantes(cfg))
        ' "EMITIR FACTURAS": se corta antes de numerar; no queda ningún comprobante del cliente.
        Dim ex = Assert.Throws(Of LimiteAlcanzadoException)(Function() New FacturacionService(cfg).FacturarCliente(cli.Id, Date.Today))
        Assert.Equal(motivo, ex.Message)
        ' No invoice row exists for the client, so emission stopped before creating one.
        Assert.Equal(0, CInt(Db.Escalar("SELECT COUNT(*) FROM Facturas WHERE ClienteId = @c", Db.P("@c", cli.Id))))
        Assert.Equal({"Abono"}, ItemsRepo.Listar(cli.Id).Select(Function(i) i.Descripcion).ToArray())
        SigueFree()
    End Sub

End Class
