Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Management
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Public Class LimiteAlcanzadoException
    Inherits Exception
    Public Sub New(mensaje As String)
        MyBase.New(mensaje)
    End Sub
End Class

Public Class EstadoPrueba
    Property Validado As Boolean
    Property Inicio As Date?
    Property Vence As Date?
    Property Consultado As Date?
    Property Bloqueo As String = ""
    ReadOnly Property DiasRestantes As Integer
        Get
            If Vence Is Nothing Then Return 0
            Return Math.Max(0, CInt((Vence.Value - Date.Today).TotalDays))
        End Get
    End Property
End Class

Public Class EstadoLicencia
    Property EsPro As Boolean
    Property Codigo As String = ""
    Property Email As String = ""
    Property FechaCompra As Date?
    Property UltimaValidacion As Date?
    Property Aviso As String = ""
End Class

''' <summary>
''' Modelos y lógica de licencia del programa (Free y Pro).
'''
'''   - La licencia Pro es un código firmado, atado a un equipo, que se valida acá
'''     con la clave pública.
'''   - La firma ES el código: cambiar algo a mano (p. ej. PRO por FREE) rompe la
'''     firma y se ignora.
'''   - Las licencias Pro se validan con el servidor al activar y UNA vez por semana.
'''   - El cupo del Free (20 comprobantes por mes) se cuenta también contra LO QUE
'''     ARCA REGISTRÓ, así que no se evita borrando datos de la PC.
''' </summary>
Public Module Licencia

    Public Const LimiteFree As Integer = 20
    Public Const LimiteCuitsFree As Integer = 1
    Public Const LimiteCuitsPro As Integer = 20
    Public Const UrlServidor As String = "https://licencias.example"

    ' La licencia se revalida con el servidor al activarla y, una vez pasado este
    ' tiempo, desde ValidarOnlineSiCorresponde.
    Private Const DiasRevalidar As Integer = 7
    ' Días sin validar la licencia con el servidor tras los cuales deja de
    ' reconocerse como Pro.
    Private Const DiasGracia As Integer = 30

    ''' <summary>Antigüedad máxima de la última consulta al servidor antes de refrescar
    ''' la prueba (ver ActualizarPruebaSiCorresponde). La duración total del período de
    ''' prueba la define el propio servidor al registrarlo (ver Prueba).</summary>
    Private Const HorasRefrescoPrueba As Integer = 24
    ''' <summary>Días sin contacto con el servidor antes de exigir internet para seguir
    ''' usando el plan de prueba gratuito. Mientras tanto el período queda activo.</summary>
    Private Const DiasPruebaSinConexion As Integer = 30

    '================================================================================
    '  CLAVE PÚBLICA de firma de licencias. La clave privada no se distribuye.
    '================================================================================
    Private Const ClavePublicaXml As String = "<RSAKeyValue><Modulus>xX5e1R19GX7eZSdf28OLF1q+/zcWzXMqTn9wKnQkKJSXANxD59XT5+xtWQzubqshqJWEMIwOLkMiAHg0eYSN5cw66/3pItKCN6Gf+PKxnonj4mpd5u1Xv5m3Z+RmGTwqz1QYAMYEVJBwqLXTOVpLCcukyJjG/aPTd18i2He3xAGXgrkWDIjU2jAbIltT0OyWo8jPgUF0zDNRD+EK/p1pYKSMwSybFKS4z8ucavN5F1t1rYK6pmxDSSvbOk/vJMsDRxci421+hzS0hX/iTRc3Kb5YZRyP+eDKqsGZ10uZdGSixHUpGPoyAYs/kbVkvQCcK6oYRVE6l/qTDj3rAa8Cbw==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    ' ===== Identificador del equipo =====

    ' Identifica el equipo con el MachineGuid de Windows y varios componentes de
    ' hardware.
    Private _idEquipo As String
    Public ReadOnly Property IdEquipo As String
        Get
            If _idEquipo Is Nothing Then
                Dim partes As New List(Of String) From {
                    LeerMachineGuid(),
                    Wmi("SELECT UUID FROM Win32_ComputerSystemProduct", "UUID"),
                    Wmi("SELECT SerialNumber FROM Win32_BaseBoard", "SerialNumber")}
                Using sha As SHA256 = SHA256.Create()
                    ' Each part that could not be read adds an empty field. The separator
                    ' count stays fixed and an ID is still produced.
                    Dim h As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(String.Join("|", partes).ToUpperInvariant() & "|PelbeNia-equipo-v1"))
                    ' Only the first 10 of the 32 hash bytes are used: 20 upper-case hex
                    ' characters.
                    Dim hex As String = BitConverter.ToString(h, 0, 10).Replace("-", "")
                    ' Five groups of 4 characters joined by dashes, e.g.
                    ' "1A2B-3C4D-5E6F-7081-92A3". It is computed once per process.
                    _idEquipo = String.Join("-", Enumerable.Range(0, 5).Select(Function(i) hex.Substring(i * 4, 4)))
                End Using
            End If
            Return _idEquipo
        End Get
    End Property

    ''' <summary>MachineGuid del registro de Windows: clave bajo HKLM\SOFTWARE\Microsoft\
    ''' Cryptography establecida durante la instalación, legible sin permisos de admin.
    ''' Funciona en x86 y x64 gracias a la apertura explícita de la vista 64 bits.</summary>
    Private Function LeerMachineGuid() As String
        Try
            Using baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(
                      Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                Using k As Microsoft.Win32.RegistryKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    ' Opening the 64-bit view explicitly reads the same key from a 32-bit
                    ' process.
                    Return If(k?.GetValue("MachineGuid")?.ToString(), "")
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function Wmi(consulta As String, propiedad As String) As String
        Try
            Using q As New ManagementObjectSearcher(consulta)
                For Each m As ManagementObject In q.Get()
                    Dim v As Object = m(propiedad)
                    ' The first non-blank value among the results is used. Errors and empty
                    ' results give "".
                    If v IsNot Nothing AndAlso v.ToString().Trim() <> "" Then Return v.ToString().Trim()
                Next
            End Using
        Catch
        End Try
        Return ""
    End Function

    ' ===== Estado =====

    Private _estado As EstadoLicencia = Nothing
    Private ReadOnly _lock As New Object

    Public Function Estado() As EstadoLicencia
        SyncLock _lock
            ' The result is cached until Invalidar. Guardar calls it, so state read after
            ' saving is recalculated.
            If _estado Is Nothing Then _estado = Calcular(Configuracion.Cargar())
            Return _estado
        End SyncLock
    End Function

    Public ReadOnly Property EsPro As Boolean
        Get
            Return Estado().EsPro
        End Get
    End Property

    Public Sub Invalidar()
        SyncLock _lock
            _estado = Nothing
        End SyncLock
    End Sub

    Public ReadOnly Property ClaveConfigurada As Boolean
        Get
            ' While the key still holds the marker text, LeerFirmado rejects everything and no
            ' license validates.
            Return Not ClavePublicaXml.Contains("PEGAR_AQUI")
        End Get
    End Property

    Private Function Calcular(cfg As Configuracion) As EstadoLicencia
        Dim est As New EstadoLicencia()
        Dim lic As String = cfg.Obtener("Licencia", "")
        If lic = "" Then Return est

        Dim cod = LeerFirmado(lic)
        ' License fields: 0 marker, 1 plan, 2 code, 3 machine ID, 4 purchase date yyyyMMdd, 5
        ' email.
        If cod Is Nothing OrElse cod.Length < 6 OrElse cod(0) <> "PELBENIA1" OrElse cod(1) <> "PRO" Then
            est.Aviso = "La licencia guardada no es válida."
            Return est
        End If
        If cod(3) <> IdEquipo Then
            est.Aviso = "La licencia guardada corresponde a otro equipo."
            Return est
        End If
        est.Codigo = cod(2)
        est.Email = cod(5)
        Dim fc As DateTime
        If DateTime.TryParseExact(cod(4), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, fc) Then est.FechaCompra = fc

        ' ¿Hay una validación con el servidor para esta licencia y este equipo, y
        ' sigue vigente?
        Dim val = LeerFirmado(cfg.Obtener("LicenciaValidacion", ""))
        ' Validation fields: 0 "VAL", 1 status, 2 license code, 3 machine ID, 4 UTC timestamp
        ' yyyyMMddHHmmss. Code and machine are matched before the status is looked at.
        If val Is Nothing OrElse val.Length < 5 OrElse val(0) <> "VAL" OrElse val(2) <> est.Codigo OrElse val(3) <> IdEquipo Then
            est.Aviso = "Falta validar la licencia con el servidor. Conectate a internet y tocá Activar."
            Return est
        End If
        If val(1) <> "ACTIVA" Then
            est.Aviso = "La licencia fue dada de baja (" & val(1) & ")."
            Return est
        End If
        Dim vv As DateTime
        If Not DateTime.TryParseExact(val(4), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, vv) Then
            est.Aviso = "Validación de licencia inválida."
            Return est
        End If
        est.UltimaValidacion = vv.ToLocalTime()
        ' Si pasó demasiado tiempo sin validar (o el reloj está atrasado), deja de
        ' reconocerse como Pro hasta volver a validar.
        Dim dSinVal As Double = (DateTime.UtcNow - vv).TotalDays
        ' Up to 2 days in the future is tolerated for clock drift. Example: validated 31 days
        ' ago gives 31 > 30, so the license is not Pro until it validates again.
        If dSinVal > DiasGracia OrElse dSinVal < -2 Then
            est.Aviso = "Hace más de " & DiasGracia & " días que la licencia no se valida. Conectate a internet y tocá Activar."
            Return est
        End If

        est.EsPro = True
        Return est
    End Function

    ' ===== Firma =====

    ''' <summary>Verifica y decodifica una licencia "payloadBase64.firma". Devuelve los
    ''' campos del payload, o Nothing si la firma no valida (licencia forjada/alterada) o
    ''' si no está configurada la clave pública.</summary>
    Private Function LeerFirmado(texto As String) As String()
        Try
            If String.IsNullOrWhiteSpace(texto) OrElse Not ClaveConfigurada Then Return Nothing
            Dim partes() As String = texto.Trim().Split("."c)
            If partes.Length <> 2 Then Return Nothing
            ' The signature covers the ASCII bytes of the Base64 text as received, not the
            ' decoded payload.
            Dim datos As Byte() = Encoding.ASCII.GetBytes(partes(0))
            Dim firma As Byte() = Convert.FromBase64String(partes(1))
            Dim xml As XDocument = XDocument.Parse(ClavePublicaXml)
            Dim p As New RSAParameters() With {
                .Modulus = Convert.FromBase64String(xml.Root.Element("Modulus").Value),
                .Exponent = Convert.FromBase64String(xml.Root.Element("Exponent").Value)}
            Using rsa As New RSACng()
                rsa.ImportParameters(p)
                If Not rsa.VerifyData(datos, firma, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Return Nothing
            End Using
            ' The field count is not checked here. Every caller checks Length before indexing.
            Return Encoding.UTF8.GetString(Convert.FromBase64String(partes(0))).Split("|"c)
        Catch
            Return Nothing
        End Try
    End Function

    ' ===== Llamadas al servidor =====

    ''' <summary>Hace un POST al servidor con user-agent identificado y devuelve las
    ''' líneas de la respuesta (sin \r). Protocolo común de prueba, activación
    ''' y validación.</summary>
    Private Function Post(ruta As String, valores As NameValueCollection) As String()
        ' This sets the protocol for the whole process, not just this request.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Using wc As New WebClient()
            wc.Headers.Add(HttpRequestHeader.UserAgent, "PelbeNia/" & Ui.Version)
            Dim respuesta As Byte() = wc.UploadValues(Afip.UrlServicio(UrlServidor & ruta), "POST", valores)
            ' Line endings are normalized, so CRLF and LF responses split the same way.
            Return Encoding.UTF8.GetString(respuesta).Replace(vbCr, "").Split(ControlChars.Lf)
        End Using
    End Function

    ' ===== Activación =====

    ''' <summary>Activa el plan Pro en este equipo. Devuelve un mensaje de éxito; lanza
    ''' excepción con un mensaje legible si el servidor no lo permite (licencia
    ''' inválida, dada de baja, sin conexión, etc.).</summary>
    Public Function Activar() As String
        If Not ClaveConfigurada Then Throw New Exception("Falta configurar la clave pública de licencias en el programa.")
        Dim r = Post("/api/activar.php", New NameValueCollection From {{"mid", IdEquipo}, {"version", Ui.Version}})
        ' Split always returns at least one element, so r(0) exists even for an empty body.
        If r(0).Trim() = "OK" Then
            If r.Length < 3 Then Throw New Exception("Respuesta incompleta del servidor.")
            Dim lic As String = r(1).Trim()
            Dim validacion As String = r(2).Trim()
            ' No aceptamos una licencia para otro equipo.
            Dim cod = LeerFirmado(lic)
            ' The license's machine ID is checked before saving. The validation line is
            ' checked afterwards by Calcular through Estado.
            If cod Is Nothing OrElse cod.Length < 4 OrElse cod(3) <> IdEquipo Then Throw New Exception("La licencia recibida no es válida para este equipo.")
            Guardar(lic, validacion)
            Dim est = Estado()
            ' The license may be saved and still not count as Pro, e.g. with a status other
            ' than ACTIVA. The reason is then raised as the error.
            If Not est.EsPro Then Throw New Exception(est.Aviso)
            Return "¡Listo! PelbeNia Pro quedó activado en este equipo."
        End If
        Throw New Exception(If(r.Length > 1, r(1), "No se pudo activar la licencia."))
    End Function

    ' ===== Validación =====
    Public Sub ValidarOnline()
        Dim lic As String = Configuracion.Cargar().Obtener("Licencia", "")
        If lic = "" Then Return
        Dim cod = LeerFirmado(lic)
        If cod Is Nothing OrElse cod.Length < 4 Then Return
        Dim r = Post("/api/validar.php", New NameValueCollection From {{"mid", IdEquipo}, {"codigo", cod(2)}, {"version", Ui.Version}})
        If r(0).Trim() = "OK" AndAlso r.Length >= 2 Then
            Dim val = LeerFirmado(r(1).Trim())
            ' Only the validation is replaced; the stored license stays. Status and code are
            ' not checked here. Calcular checks them on the next read, so a revoked status is
            ' saved and then reported.
            If val IsNot Nothing AndAlso val.Length >= 5 AndAlso val(0) = "VAL" AndAlso val(3) = IdEquipo Then
                Guardar(lic, r(1).Trim())
            End If
        End If
    End Sub

    Public Sub ValidarOnlineSiCorresponde()
        Try
            If Configuracion.Cargar().Obtener("Licencia", "") = "" Then Return
            Dim est = Estado()
            ' Without a usable validation, UltimaValidacion is empty and a server check is
            ' always tried.
            If est.UltimaValidacion.HasValue AndAlso (DateTime.Now - est.UltimaValidacion.Value).TotalDays < DiasRevalidar Then Return
            ValidarOnline()
        Catch
        End Try
    End Sub

    Private Sub Guardar(lic As String, validacion As String)
        Dim cfg = Configuracion.Cargar()
        cfg.Establecer("Licencia", lic)
        cfg.Establecer("LicenciaValidacion", validacion)
        cfg.Guardar()
        Invalidar()
    End Sub

    ' ===== Límite de CUIT por plan =====

    Public Sub VerificarCantidadCuits(cantidad As Integer)
        If EsPro Then
            ' The count passed in is compared with the limit of the current plan. Going over
            ' raises an error with a readable message.
            If cantidad > LimiteCuitsPro Then Throw New Exception("PelbeNia Pro permite facturar desde hasta " & LimiteCuitsPro & " CUIT distintos.")
        ElseIf cantidad > LimiteCuitsFree Then
            Throw New Exception("El plan Free permite facturar desde un solo CUIT." & vbCrLf & vbCrLf &
                                "Con PelbeNia Pro podés facturar desde hasta " & LimiteCuitsPro & " CUIT, cada uno con sus nombres de fantasía.")
        End If
    End Sub

    ' ===== CUIT registrados en la licencia Pro =====

    Public Function CuitsPro() As HashSet(Of Long)
        Dim s As New HashSet(Of Long)
        Dim c = LeerFirmado(Configuracion.Cargar().Obtener("LicenciaCuits", ""))
        ' CUITS fields: 0 marker, 1 license code, 2 machine ID, 3 comma-separated CUITs. A
        ' mismatch gives an empty set, so nothing counts as registered.
        If c Is Nothing OrElse c.Length < 5 OrElse c(0) <> "CUITS" OrElse c(2) <> IdEquipo OrElse c(1) <> Estado().Codigo Then Return s
        For Each v In c(3).Split(","c)
            Dim n As Long
            ' Entries that are not numbers are skipped.
            If Long.TryParse(v, n) Then s.Add(n)
        Next
        Return s
    End Function

    Public Function RegistrarCuitsPro(cuits As IEnumerable(Of Long)) As String
        Dim est = Estado()
        If Not est.EsPro Then Return ""
        ' The server receives the whole list, duplicates removed, not just the new CUIT.
        Dim vinculo As String = String.Join(",", cuits.Distinct())
        Dim r = Post("/api/cuits.php", New NameValueCollection From {
            {"mid", IdEquipo}, {"codigo", est.Codigo}, {"cuits", vinculo}, {"version", Ui.Version}})
        If r(0).Trim() <> "OK" OrElse r.Length < 2 Then Throw New Exception(If(r.Length > 1, r(1), "No se pudieron registrar los CUIT."))
        Dim f = LeerFirmado(r(1).Trim())
        If f Is Nothing OrElse f.Length < 5 OrElse f(0) <> "CUITS" OrElse f(2) <> IdEquipo Then Throw New Exception("Respuesta inválida del servidor.")
        Dim cfg = Configuracion.Cargar()
        cfg.Establecer("LicenciaCuits", r(1).Trim())
        cfg.Guardar()
        ' An optional third line is a notice from the server, shown with the limit message.
        Return If(r.Length > 2, r(2).Trim(), "")
    End Function

    ' Si el CUIT actual no está todavía registrado en la licencia Pro, lo registra en
    ' el servidor; si no se puede, corta con el mensaje del límite.
    Private Sub VerificarCuitPro(cfg As Configuracion)
        If cfg.CuitEmisor = 0 OrElse CuitsPro().Contains(cfg.CuitEmisor) Then Return
        ' Registra el CUIT actual más los otros que ya tiene cargados en el padrón.
        Dim vinculo As New List(Of Long)(EmisoresRepo.Listar(True).Select(Function(e) e.Cuit))
        ' The list keeps every emitter already in the registry, so registering one CUIT does
        ' not drop the others.
        If Not vinculo.Contains(cfg.CuitEmisor) Then vinculo.Add(cfg.CuitEmisor)
        Dim aviso As String
        Try
            aviso = RegistrarCuitsPro(vinculo)
        Catch ex As Exception
            Throw New LimiteAlcanzadoException("No se pudo registrar el CUIT " & Catalogos.FormatearCuit(cfg.CuitEmisor) & " en tu licencia Pro (" & ex.Message & "). Revisá la conexión a internet y volvé a intentar.")
        End Try
        ' The server can answer OK and still leave this CUIT out once the Pro limit is
        ' reached. Only the saved signed list decides.
        If Not CuitsPro().Contains(cfg.CuitEmisor) Then Throw New LimiteAlcanzadoException("Tu licencia Pro ya tiene " & LimiteCuitsPro & " CUIT registrados y no admite el " & Catalogos.FormatearCuit(cfg.CuitEmisor) & "." & If(aviso <> "", vbCrLf & aviso, "") & vbCrLf & "Si dejaste de usar alguno, escribinos para liberarlo.")
    End Sub

    Public Function UrlCompra() As String
        ' The ID is escaped for use in the query string.
        Return UrlServidor & "/comprar.php?mid=" & Uri.EscapeDataString(IdEquipo)
    End Function

    ' ===== Período de prueba del plan Free =====

    ''' <summary>Obtiene del servidor (firmada) la prueba de este equipo y CUIT emisor y
    ''' la guarda en la configuración.</summary>
    Public Sub ActualizarPrueba(cfg As Configuracion)
        Dim r = Post("/api/prueba.php", New NameValueCollection From {{"mid", IdEquipo}, {"cuit", If(cfg.CuitEmisor = 0, "", cfg.CuitEmisor.ToString())}, {"version", Ui.Version}})
        If r(0).Trim() <> "OK" OrElse r.Length < 2 Then Throw New Exception(If(r.Length > 1, r(1), "Respuesta inválida del servidor."))
        Dim p = LeerFirmado(r(1).Trim())
        ' Trial fields: 0 marker, 1 machine ID, 2 start yyyyMMdd, 3 end yyyyMMdd, 4 UTC query
        ' time, optional 5 CUIT.
        If p Is Nothing OrElse p.Length < 5 OrElse p(0) <> "PRUEBA" OrElse p(1) <> IdEquipo Then Throw New Exception("La respuesta del servidor no es válida.")
        Dim c = Configuracion.Cargar()
        c.Establecer("PruebaFree", r(1).Trim())
        c.Guardar()
        ' The change is written to the saved configuration and also to the caller's cfg, so a
        ' later Prueba(cfg) sees it without reloading.
        cfg.Establecer("PruebaFree", r(1).Trim())
    End Sub

    Public Function Prueba(cfg As Configuracion) As EstadoPrueba
        Dim e As New EstadoPrueba()
        Dim p = LeerFirmado(cfg.Obtener("PruebaFree", ""))
        If p Is Nothing OrElse p.Length < 5 OrElse p(0) <> "PRUEBA" OrElse p(1) <> IdEquipo Then
            e.Bloqueo = "No se pudo confirmar el período de prueba con el servidor de PelbeNia. Revisá la conexión a internet y volvé a intentar."
            Return e
        End If
        Dim ini, ven, v As DateTime
        Dim ci = CultureInfo.InvariantCulture
        If Not DateTime.TryParseExact(p(2), "yyyyMMdd", ci, DateTimeStyles.None, ini) OrElse
           Not DateTime.TryParseExact(p(3), "yyyyMMdd", ci, DateTimeStyles.None, ven) OrElse
           Not DateTime.TryParseExact(p(4), "yyyyMMddHHmmss", ci, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, v) Then
            e.Bloqueo = "La información del período de prueba no es válida."
            Return e
        End If
        e.Inicio = ini
        e.Vence = ven
        e.Consultado = v.ToLocalTime()
        ' Si la prueba del equipo corresponde a un CUIT distinto del actual, se bloquea:
        ' el plan Free admite un solo CUIT.
        If p.Length >= 6 AndAlso p(5) <> "" AndAlso cfg.CuitEmisor <> 0 Then
            If p(5) <> cfg.CuitEmisor.ToString() Then
                Dim pc As Long
                Long.TryParse(p(5), pc)
                e.Bloqueo = "El plan Free permite facturar con un solo CUIT, y en este equipo ya se usa el " & Catalogos.FormatearCuit(pc) & "." & vbCrLf &
                            "Con PelbeNia Pro podés facturar desde hasta " & LimiteCuitsPro & " CUIT."
                Return e
            End If
        End If
        ' Guardia contra el reloj atrasado, igual que la licencia Pro.
        Dim dSin As Double = (DateTime.UtcNow - v).TotalDays
        ' 2 days of clock drift are tolerated, the same as in Calcular. A larger gap blocks
        ' until the date is corrected.
        If dSin < -2 Then
            e.Bloqueo = "La fecha de la computadora es anterior a la última consulta al servidor. Corregí la fecha y la hora de Windows."
            Return e
        ElseIf dSin > DiasPruebaSinConexion Then
            e.Bloqueo = "Hace más de " & DiasPruebaSinConexion & " días que PelbeNia no se conecta con su servidor. Revisá la conexión a internet."
            Return e
        End If
        ' Se toma la fecha más reciente entre hoy y la última consulta al servidor, por
        ' si el reloj de la computadora está atrasado.
        Dim hoy As DateTime = If(v.ToLocalTime().Date > DateTime.Today, v.ToLocalTime().Date, DateTime.Today)
        ' The end day itself is already blocked.
        If hoy >= ven Then
            e.Bloqueo = "Terminó el período de prueba del plan Free (" & MesesPrueba(ini, ven) & " meses, " &
                        "desde el " & ini.ToString("dd/MM/yyyy") & "). " &
                        "Para seguir emitiendo comprobantes, pasate a PelbeNia Pro (pago único)." & vbCrLf &
                        "Tus datos, facturas y PDF siguen disponibles."
            Return e
        End If
        e.Validado = True
        Return e
    End Function

    Private Function MesesPrueba(ini As DateTime, ven As DateTime) As Integer
        ' Only months count, not days: from month 11 of one year to month 2 of the next gives
        ' 12 + 2 - 11 = 3. The same month gives at least 1.
        Return Math.Max(1, (ven.Year - ini.Year) * 12 + ven.Month - ini.Month)
    End Function

    Public Function MotivoBloqueoFree(cfg As Configuracion) As String
        If EsPro Then Return ""
        Dim est As EstadoPrueba = Prueba(cfg)
        ' A refresh is tried when the data is older than 24 hours or not valid. If the server
        ' cannot be reached, the earlier result stands.
        If Not est.Consultado.HasValue OrElse (DateTime.Now - est.Consultado.Value).TotalHours > HorasRefrescoPrueba OrElse Not est.Validado Then
            Try
                ActualizarPrueba(cfg)
                est = Prueba(cfg)
            Catch
            End Try
        End If
        Return est.Bloqueo
    End Function

    Public Sub ActualizarPruebaSiCorresponde()
        Try
            If EsPro Then Return
            Dim cfg = Configuracion.Cargar()
            Dim est As EstadoPrueba = Prueba(cfg)
            ' Without a query time, e.g. no stored trial, the server is always asked.
            If est.Consultado.HasValue AndAlso (DateTime.Now - est.Consultado.Value).TotalHours < HorasRefrescoPrueba Then Return
            ActualizarPrueba(cfg)
        Catch
        End Try
    End Sub

    ''' <summary>Devuelve la cantidad de comprobantes emitidos en el mes calendario
    ''' actual (facturas y notas de crédito de cualquier letra): el mayor entre la base
    ''' local, el contador local y lo que registró ARCA.</summary>
    Public Function UsoDelMes(cfg As Configuracion) As Integer
        Dim uso As Integer = 0
        Try
            Dim ini As New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)
            uso = CInt(Db.Escalar("SELECT COUNT(*) FROM Facturas WHERE Estado = 'Aprobada' AND FechaCreacion >= @d AND TipoCbte IN (1,3,6,8,11,13)",
                Db.P("@d", ini)))
        Catch
        End Try
        ' The highest of the three sources wins. Deleting local invoices or the registry
        ' counter does not lower the count below what ARCA recorded.
        Return Math.Max(uso, Math.Max(LeerContador(), ContarEnArca(cfg)))
    End Function

    Public Function Restantes(cfg As Configuracion) As Integer
        ' Pro has no monthly limit.
        If EsPro Then Return Integer.MaxValue
        ' A blocked trial leaves 0 receipts, whatever the monthly count is.
        If MotivoBloqueoFree(cfg) <> "" Then Return 0
        Return Math.Max(0, LimiteFree - UsoDelMes(cfg))
    End Function

    ''' <summary>Antes de autorizar un comprobante valida lo que corresponda a cada plan:
    ''' en Pro, que el CUIT esté vinculado; en Free, que el plan siga activo y que no se
    ''' haya alcanzado el límite mensual del plan.</summary>
    Public Sub VerificarCupo(cfg As Configuracion)
        ' Pro only needs the CUIT to be linked. The monthly limit applies to Free only.
        If EsPro Then VerificarCuitPro(cfg) : Return
        Dim motivo As String = MotivoBloqueoFree(cfg)
        If motivo <> "" Then Throw New LimiteAlcanzadoException(motivo)
        ' Counted before issuing, so 20 receipts are allowed and the 21st is refused.
        If UsoDelMes(cfg) >= LimiteFree Then
            Throw New LimiteAlcanzadoException("Llegaste al límite del plan Free: " & LimiteFree & " comprobantes (facturas y notas de crédito) por mes. " &
                        "Pasate a PelbeNia Pro para emitir sin límites.")
        End If
    End Sub

    ''' <summary>Se llama tras cada autorización: suma uno al contador local y a la
    ''' cuenta de ARCA guardada en memoria.</summary>
    Public Sub RegistrarEmision()
        SyncLock _lock
            GuardarContador(LeerContador() + 1)
            ' -1 means there is no cached ARCA count. Otherwise the cache would miss this
            ' receipt for up to 30 minutes.
            If _arcaCuenta >= 0 Then _arcaCuenta += 1
        End SyncLock
    End Sub

    Private ReadOnly Property ClaveHmac As Byte()
        Get
            Using sha As SHA256 = SHA256.Create()
                Return sha.ComputeHash(Encoding.UTF8.GetBytes(IdEquipo & "|PelbeNia-uso-v1|PelbeNia"))
            End Using
        End Get
    End Property

    Private Function Hmac(texto As String) As String
        Using h As New HMACSHA256(ClaveHmac)
            Return Convert.ToBase64String(h.ComputeHash(Encoding.UTF8.GetBytes(texto)))
        End Using
    End Function

    Private Function LeerContador() As Integer
        Try
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\PelbeNia")
                Dim codificado As String = TryCast(k?.GetValue("Uso"), String)
                If codificado Is Nothing Then Return 0
                ' Formato: yyyyMM | n | hmac
                Dim p() As String = Encoding.UTF8.GetString(Convert.FromBase64String(codificado)).Split("|"c)
                ' A counter stored in an earlier month reads as 0, so the count starts over
                ' each calendar month.
                If p.Length <> 3 OrElse p(0) <> Date.Today.ToString("yyyyMM") Then Return 0
                ' The HMAC key comes from IdEquipo, so a value edited by hand or copied from
                ' another computer reads as 0.
                If Hmac(p(0) & "|" & p(1)) <> p(2) Then Return 0
                Return CInt(p(1))
            End Using
        Catch
            Return 0
        End Try
    End Function

    Private Sub GuardarContador(n As Integer)
        Try
            Dim mes As String = Date.Today.ToString("yyyyMM")
            ' Example stored before Base64: "yyyyMM|7|<hmac of 'yyyyMM|7'>". The month is
            ' taken at write time.
            Dim valor As String = mes & "|" & n & "|" & Hmac(mes & "|" & n)
            Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\PelbeNia")
                k.SetValue("Uso", Convert.ToBase64String(Encoding.UTF8.GetBytes(valor)))
            End Using
        Catch
        End Try
    End Sub

    Private _arcaCuenta As Integer = -1
    Private _arcaClave As String = ""
    Private _arcaHora As DateTime

    Private Function ContarEnArca(cfg As Configuracion) As Integer
        ' Without a CUIT or a certificate ARCA cannot be queried, and this source counts as 0.
        If cfg.CuitEmisor = 0 OrElse cfg.CertificadoPath = "" Then Return 0
        Dim clave As String = cfg.CuitEmisor & "|" & cfg.PuntoVenta & "|" & cfg.Produccion & "|" & Date.Today.ToString("yyyyMM")
        SyncLock _lock
            ' Cached for 30 minutes per CUIT, point of sale, environment and month. A new
            ' month changes the key, so the cache never carries over. RegistrarEmision adds to
            ' the cached value between queries.
            If _arcaCuenta >= 0 AndAlso _arcaClave = clave AndAlso (DateTime.Now - _arcaHora).TotalMinutes < 30 Then Return _arcaCuenta
        End SyncLock
        Try
            Dim w = New Wsfe(cfg)
            Dim inicio As New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)
            ' Only one family of types is counted, chosen by EmiteFacturaC. Together the two
            ' lists are the same types the local query in UsoDelMes counts.
            Dim tipos() As Integer = If(cfg.EmiteFacturaC, {11, 13}, {1, 3, 6, 8})
            Dim total As Integer = 0
            For Each tipo In tipos
                Dim ult As Long = w.UltimoAutorizado(cfg.PuntoVenta, tipo)
                If ult <= 0 Then Continue For
                Dim f = w.FechaComprobante(cfg.PuntoVenta, tipo, ult)
                If Not f.HasValue OrElse f.Value < inicio Then Continue For
                Dim a As Long = 1, b As Long = ult
                While a < b
                    ' Binary search for the first number from 1 to ult whose date falls in
                    ' this month. A missing date counts as earlier, and dates are taken to
                    ' rise with the number. For example, if ult = 120 and number 101 is the
                    ' first one this month, a ends at 101 and 120 - 101 + 1 = 20 are counted.
                    Dim m As Long = (a + b) \ 2
                    Dim fm = w.FechaComprobante(cfg.PuntoVenta, tipo, m)
                    If Not fm.HasValue OrElse fm.Value < inicio Then a = m + 1 Else b = m
                End While
                ' a <= ult here, because ult's own date already passed the month check, so the
                ' count is at least 1.
                total += CInt(ult - a + 1)
            Next
            SyncLock _lock
                _arcaCuenta = total
                _arcaClave = clave
                _arcaHora = DateTime.Now
            End SyncLock
            Return total
        Catch
            ' Any failure gives 0 and leaves the cache untouched, so the next call asks ARCA
            ' again.
            Return 0
        End Try
    End Function

End Module
