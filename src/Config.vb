Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Configuración de la aplicación persistida en la tabla Configuracion (pares clave/valor).
''' Los secretos (contraseñas) se guardan cifrados con DPAPI.
''' </summary>
Public Class Configuracion
    Private ReadOnly _v As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' Claves que el usuario realmente modificó en esta sesión. Se usan al guardar el emisor.
    Private ReadOnly _cambiados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly ClavesCifradas() As String = {"CertificadoPassword", "SmtpPassword",
                                                          "CertClavePendiente", "MailToken"}

    ' Claves del emisor que ahora viven en la tabla Emisor (uno por CUIT, con su certificado).
    ' Se leen y guardan a través de EmisoresRepo. El alias "Emisor" se sirve en memoria como
    ' emisor activo y por eso no figura acá.
    Private Shared ReadOnly ClavesEmisor() As String = {"CuitEmisor", "RazonSocialEmisor",
        "DomicilioEmisor", "CondicionIvaEmisor", "IngresosBrutos", "InicioActividades",
        "LogoPath", "CertificadoPath", "CertificadoPassword", "PuntoVenta"}

    ' Id del emisor (tabla Emisor) al que pertenece esta configuración. 0 = sin asignar.
    Private _emisorId As Integer

    ''' <summary>
    ''' Changing this entropy makes every stored "enc:" value decrypt to "".
    ''' </summary>
    Private Shared ReadOnly Entropia As Byte() = Encoding.UTF8.GetBytes("FacturadorArca.v1")

    Public Shared Function Cargar() As Configuracion
        Dim c As New Configuracion()
        For Each r As DataRow In Db.Consultar("SELECT Clave, Valor FROM Configuracion").Rows
            Dim clave = CStr(r("Clave"))
            Dim valor = Db.Texto(r("Valor"))
            ' If decryption fails (for example after the database is moved to another machine),
            ' the value reads as "" and Obtener returns the default.
            If valor.StartsWith("enc:") Then valor = Descifrar(valor.Substring(4))
            c._v(clave) = valor
        Next
        ' Sobrescribe los datos del emisor con los del registro de la tabla Emisor (el activo).
        ' Así todo el resto del sistema sigue leyendo CuitEmisor/Produccion/etc. sin cambios.
        c.AplicarEmisor(EmisoresRepo.Principal(), Nothing)
        Return c
    End Function

    ''' <summary>Carga la configuración enfocada en un emisor (CUIT) puntual, para facturar o
    ''' enviar mails "como" ese emisor. Si se indica una fantasía de ese emisor, el emisor muestra
    ''' su nombre y usa su logo/mail de respuesta.</summary>
    Public Shared Function ParaEmisor(emisorId As Integer, Optional fantasiaId As Integer = 0) As Configuracion
        Dim c = Cargar()
        If emisorId > 0 Then
            Dim e = EmisoresRepo.Obtener(emisorId)
            If e Is Nothing Then
                ' An explicit issuer that does not exist throws rather than falling back to the
                ' principal one.
                Throw New Exception("No se encontró el emisor (CUIT) #" & emisorId & ".")
            End If
            c.AplicarEmisor(e, EmisoresRepo.ObtenerFantasia(fantasiaId))
        ElseIf fantasiaId > 0 Then
            ' Fantasía sin emisor forzado: se toma el emisor principal con esa fantasía.
            c.AplicarEmisor(EmisoresRepo.Principal(), EmisoresRepo.ObtenerFantasia(fantasiaId))
        End If
        Return c
    End Function

    Public Shared Function ParaFactura(f As Factura) As Configuracion
        Return Configuracion.ParaEmisor(f.EmisorId, f.FantasiaId)
    End Function

    Public Shared Function ParaCliente(cli As Cliente) As Configuracion
        Return Configuracion.ParaEmisor(cli.EmisorId, cli.FantasiaId)
    End Function

    Private Sub AplicarEmisor(e As Emisor, fan As NombreFantasia)
        ' With no issuer, _emisorId stays 0 and the trade name falls back to the razón social
        ' stored in Configuracion.
        If e Is Nothing Then
            _v("NombreComercial") = Obtener("RazonSocialEmisor")
            Return
        End If
        _emisorId = e.Id
        _v("EmisorId") = e.Id.ToString()
        _v("CuitEmisor") = e.Cuit.ToString()
        _v("RazonSocialEmisor") = e.RazonSocial
        _v("DomicilioEmisor") = e.Domicilio
        _v("CondicionIvaEmisor") = e.CondicionIva
        _v("IngresosBrutos") = e.IngresosBrutos
        _v("InicioActividades") = e.InicioActividades
        _v("LogoPath") = e.LogoPath
        _v("PuntoVenta") = e.PuntoVenta.ToString()
        _v("CertificadoPath") = e.CertificadoPath
        _v("CertificadoPassword") = e.CertificadoPassword
        ' CUITs agregados con su propio certificado lo usan; los demás heredan el del CUIT
        ' principal para que puedan facturar sin tener que cargarlo uno por uno.
        _v("CertificadoPropio") = If(e.CertificadoPath <> "", "1", "0")
        If e.CertificadoPath = "" Then
            Dim principal = EmisoresRepo.Principal()
            If principal IsNot Nothing AndAlso principal.Id <> e.Id Then
                _v("CertificadoPath") = principal.CertificadoPath
                _v("CertificadoPassword") = principal.CertificadoPassword
            End If
        End If
        _v("NombreComercial") = e.RazonSocial
        _v("FantasiaId") = ""
        _v("MailResponderAFantasia") = ""
        ' A fantasy name belonging to another issuer is ignored. The issuer keeps its own name,
        ' logo and an empty reply address.
        If fan IsNot Nothing AndAlso fan.EmisorId = e.Id Then
            _v("FantasiaId") = fan.Id.ToString()
            _v("NombreComercial") = fan.Nombre
            ' La fantasía, si tiene logo propio, reemplaza al del emisor; también el mail de respuesta.
            If fan.LogoPath <> "" Then _v("LogoPath") = fan.LogoPath
            _v("MailResponderAFantasia") = fan.EmailRespuesta
        End If
        ' Values loaded from the issuer are not user edits. Without this, the next Guardar would
        ' write them all back to the Emisor row.
        _cambiados.Clear()
    End Sub

    Public Function Obtener(clave As String, Optional porDefecto As String = "") As String
        Dim v As String = Nothing
        ' A stored empty string counts as missing, so the default is returned.
        If _v.TryGetValue(clave, v) AndAlso Not String.IsNullOrEmpty(v) Then Return v
        Return porDefecto
    End Function

    Public Sub Establecer(clave As String, valor As String)
        ' Nothing is stored as "".
        valor = If(valor, "")
        Dim actual As String = Nothing
        ' Setting a key to the value it already has does not mark it as changed.
        If Not _v.TryGetValue(clave, actual) OrElse actual <> valor Then
            _cambiados.Add(clave)
        End If
        _v(clave) = valor
    End Sub

    Public ReadOnly Property NombreComercial() As String
        Get
            Return Obtener("NombreComercial", Obtener("RazonSocialEmisor"))
        End Get
    End Property

    Public ReadOnly Property EmisorId() As Integer
        Get
            Return _emisorId
        End Get
    End Property

    Public Sub Guardar()
        ' Se escriben las claves en memoria con MERGE (guardar lo mismo dos veces no genera dos
        ' registros). Las contraseñas se cifran antes de grabarse.
        ' Las claves del emisor se guardan en el registro de la tabla Emisor; el resto en Configuracion.
        Dim metaEmisor() As String = {"EmisorId", "FantasiaId", "NombreComercial", "MailResponderAFantasia", "CertificadoPropio"}
        For Each par In _v
            ' These keys are derived each time an issuer is applied, so they are never persisted.
            If metaEmisor.Contains(par.Key, StringComparer.OrdinalIgnoreCase) Then Continue For
            ' When EmisoresRepo is unavailable, issuer keys fall through and are written to
            ' Configuracion instead, with passwords encrypted.
            If ClavesEmisor.Contains(par.Key, StringComparer.OrdinalIgnoreCase) AndAlso EmisoresRepo.Disponible() Then Continue For
            Dim valor = par.Value
            ' Empty passwords are stored as plain "" without the "enc:" prefix.
            If ClavesCifradas.Contains(par.Key, StringComparer.OrdinalIgnoreCase) AndAlso valor <> "" Then
                valor = "enc:" & Cifrar(valor)
            End If
            Db.Ejecutar("MERGE Configuracion AS t USING (SELECT @k AS Clave, @v AS Valor) AS s ON t.Clave = s.Clave" & vbLf &
                        " WHEN MATCHED THEN UPDATE SET Valor = s.Valor" & vbLf &
                        " WHEN NOT MATCHED THEN INSERT (Clave, Valor) VALUES (s.Clave, s.Valor);",
                        Db.P("@k", par.Key), Db.P("@v", valor))
        Next
        ' Issuer keys are saved after the general keys. The change set is cleared only after both
        ' steps, so GuardarEmisor still sees the edits.
        GuardarEmisor()
        _cambiados.Clear()
    End Sub

    ' Persiste las claves del emisor editadas en esta sesión en el registro de la tabla Emisor
    ' (creando el emisor si el CUIT ingresado todavía no existe). Los CUITs nuevos quedan activos.
    Private Sub GuardarEmisor()
        If Not EmisoresRepo.Disponible() Then Return
        ' Nothing is written to Emisor unless at least one issuer key, or the own-certificate choice,
        ' changed in this session.
        Dim hayEmisor = ClavesEmisor.Any(Function(k) _cambiados.Contains(k)) OrElse _cambiados.Contains("CertificadoPropio")
        If Not hayEmisor Then Return
        Dim e = EmisoresRepo.Obtener(_emisorId)
        If e Is Nothing Then
            ' A CUIT that does not parse reads as 0. In that case the edits are dropped without an
            ' error.
            If CuitEmisor = 0 Then Return
            e = EmisoresRepo.PorCuit(CuitEmisor)
            If e Is Nothing Then
                e = New Emisor With {.Cuit = CuitEmisor}
            End If
            e.Activo = True
        End If
        ' ¿El usuario marcó explícitamente usar el certificado cargado en el emisor principal?
        Dim usarHeredado = Obtener("CertificadoPropio", "1") = "0"
        For Each k In _cambiados
            Dim v = Obtener(k, "")
            Select Case k.ToLowerInvariant()
                Case "cuitemisor" : e.Cuit = CuitEmisor
                Case "razonsocialemisor" : e.RazonSocial = v
                Case "domicilioemisor" : e.Domicilio = v
                Case "condicionivaemisor" : e.CondicionIva = v.ToUpperInvariant()
                Case "ingresosbrutos" : e.IngresosBrutos = v
                Case "inicioactividades" : e.InicioActividades = v
                Case "logopath"
                    ' El logo por defecto del emisor; el de la fantasía lo sirve Configuracion.
                    If Obtener("FantasiaId", "") = "" Then e.LogoPath = v
                Case "certificadopath" : e.CertificadoPath = v : usarHeredado = False
                Case "certificadopassword" : e.CertificadoPassword = v : usarHeredado = False
                Case "puntoventa" : e.PuntoVenta = EnteroDe("PuntoVenta", 1)
            End Select
        Next
        ' Destildar "Este CUIT tiene su propio certificado" limpia el certificado guardado para que
        ' el CUIT herede el del principal.
        If usarHeredado Then
            e.CertificadoPath = ""
            e.CertificadoPassword = ""
        End If
        ' A CUIT saved without a razón social gets a name such as "CUIT 20111111112".
        If String.IsNullOrWhiteSpace(e.RazonSocial) Then e.RazonSocial = "CUIT " & e.Cuit
        _emisorId = EmisoresRepo.Guardar(e)
        _v("EmisorId") = _emisorId.ToString()
    End Sub

    Public ReadOnly Property CuitEmisor() As Long
        Get
            Dim n As Long
            ' Dashes are removed, so "20-11111111-2" becomes 20111111112. Anything unparseable
            ' gives 0.
            Long.TryParse(Obtener("CuitEmisor", "").Replace("-", "").Trim(), n)
            Return n
        End Get
    End Property
    Public ReadOnly Property PuntoVenta() As Integer
        Get
            Return EnteroDe("PuntoVenta", 1)
        End Get
    End Property
    ' Condición del emisor ante IVA. Define el tipo de comprobante (RI → Factura A, resto → Factura C).
    ' Valores posibles: RI (Responsable Inscripto), MONO (Monotributista / Exento).
    Public ReadOnly Property CondicionIvaEmisor() As String
        Get
            Return Obtener("CondicionIvaEmisor", "MONO").ToUpperInvariant()
        End Get
    End Property
    Public ReadOnly Property EmiteFacturaC() As Boolean
        ' Un Responsable Inscripto emite Factura A; el resto emite Factura C.
        Get
            ' Any value other than exactly "RI", including an empty one, emits Factura C.
            Return CondicionIvaEmisor <> "RI"
        End Get
    End Property
    Public ReadOnly Property Produccion() As Boolean
        Get
            ' Only "1" or a missing or empty value means production. Any other value means the
            ' test environment.
            Return Obtener("Produccion", "1") = "1"
        End Get
    End Property
    Public ReadOnly Property Concepto() As Integer
        Get
            Return EnteroDe("Concepto", 2)
        End Get
    End Property
    Public ReadOnly Property DiasVtoPago() As Integer
        Get
            Return EnteroDe("DiasVtoPago", 10)
        End Get
    End Property
    Public ReadOnly Property UsarCobranzas() As Boolean
        Get
            Return Obtener("UsarCobranzas", "0") = "1"
        End Get
    End Property
    Public ReadOnly Property CertificadoPath() As String
        Get
            Return Obtener("CertificadoPath")
        End Get
    End Property
    Public ReadOnly Property CertificadoPassword() As String
        Get
            Return Obtener("CertificadoPassword")
        End Get
    End Property

    Public ReadOnly Property CarpetaPdf() As String
        Get
            Return Obtener("CarpetaPdf", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Facturas ARCA"))
        End Get
    End Property

    Private Function EnteroDe(clave As String, porDefecto As Integer) As Integer
        Dim v As Integer
        If Integer.TryParse(Obtener(clave), v) Then Return v
        Return porDefecto
    End Function

    Public Shared Function Cifrar(texto As String) As String
        ' LocalMachine scope lets any account on this machine decrypt, but no other machine can.
        Dim protegidos = ProtectedData.Protect(Encoding.UTF8.GetBytes(texto), Entropia, DataProtectionScope.LocalMachine)
        Return Convert.ToBase64String(protegidos)
    End Function

    Public Shared Function Descifrar(base64 As String) As String
        Try
            Dim claros = ProtectedData.Unprotect(Convert.FromBase64String(base64), Entropia, DataProtectionScope.LocalMachine)
            Return Encoding.UTF8.GetString(claros)
        Catch
            ' Callers cannot tell a failed decryption from an empty secret.
            Return ""
        End Try
    End Function
End Class

''' <summary>
''' Crea (en instalaciones nuevas) y migra (en existentes) la base de datos
''' aplicando los scripts SQL embebidos como recursos en orden, uno por versión.
''' Cada script usa el nombre de base de datos FacturadorArca; si en la cadena de
''' conexión activa la base tiene otro nombre, el script se adapta antes de ejecutarse.
''' </summary>
Public Module InstaladorBase
    ' Orden de aplicación. Cada entrada corresponde a una versión de la base.
    Private ReadOnly Scripts() As String = {
        "Sql.01_CrearBase.sql",
        "Sql.02_PeriodosFacturacion.sql",
        "Sql.03_NotasCredito.sql",
        "Sql.04_CorregirAcentos.sql",
        "Sql.05_Cobros.sql",
        "Sql.06_MultiCuit.sql",
        "Sql.07_Whatsapp.sql"
    }

    Public ReadOnly Property CarpetaDatos() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "FacturadorArca", "Datos")
        End Get
    End Property

    Public Sub Verificar()
        Dim csb As New SqlConnectionStringBuilder(Db.CadenaConexion)
        Dim bd = If(String.IsNullOrEmpty(csb.InitialCatalog), "FacturadorArca", csb.InitialCatalog)
        Dim esLocalDb = csb.DataSource.ToLowerInvariant().Contains("(localdb)")
        ' Connecting to master works even when the target database does not exist yet.
        csb.InitialCatalog = "master"
        ' This raises the connect timeout to at least 60 seconds and never lowers a larger value.
        If csb.ConnectTimeout < 60 Then csb.ConnectTimeout = 60

        Using cn As New SqlConnection(csb.ConnectionString)
            cn.Open()

            ' Si la base no existe, crearla: en LocalDB se adjunta el archivo de la carpeta
            ' de datos (ahí quedan las facturas, los certificados y el backup automático).
            If IsDBNull(EscalarEn(cn, "SELECT DB_ID(N'" & bd.Replace("'", "''") & "')")) Then
                ' Only LocalDB creates the database here. On any other server a missing database
                ' stays missing.
                If esLocalDb Then
                    Directory.CreateDirectory(CarpetaDatos)
                    Dim mdf = Path.Combine(CarpetaDatos, bd & ".mdf")
                    Dim ldf = Path.Combine(CarpetaDatos, bd & "_log.ldf")
                    Dim sqlCrear As String
                    ' An existing .mdf is attached rather than recreated, so its data survives. If
                    ' the .ldf is missing, the log is rebuilt.
                    If File.Exists(mdf) Then
                        If File.Exists(ldf) Then
                            sqlCrear = $"CREATE DATABASE [{bd}] ON (FILENAME = N'{mdf}'), (FILENAME = N'{ldf}') FOR ATTACH"
                        Else
                            sqlCrear = $"CREATE DATABASE [{bd}] ON (FILENAME = N'{mdf}') FOR ATTACH_REBUILD_LOG"
                        End If
                    Else
                        sqlCrear = $"CREATE DATABASE [{bd}] ON PRIMARY (NAME = N'{bd}', FILENAME = N'{mdf}') LOG ON (NAME = N'{bd}_log', FILENAME = N'{ldf}')"
                    End If
                    EjecutarEn(cn, sqlCrear)
                End If
            End If

            ' Versión actual de la base (0 si recién se creó).
            Dim versionActual As Integer = 0
            ' Returns nothing when the database or the Configuracion table is missing, which
            ' leaves the version at 0.
            Dim valor = EscalarEn(cn, $"IF DB_ID(N'{bd}') IS NOT NULL AND OBJECT_ID(N'[{bd}].dbo.Configuracion') IS NOT NULL " &
                                      $"SELECT Valor FROM [{bd}].dbo.Configuracion WHERE Clave = 'VersionBase'")
            If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
                ' An unparseable value leaves version 0, so every script runs again. This relies
                ' on each script being idempotent.
                Integer.TryParse(CStr(valor), versionActual)
            End If
            If versionActual >= Scripts.Length Then Return

            ' Aplicar, en orden, las migraciones pendientes (cada uno es idempotente).
            For i = versionActual To Scripts.Length - 1
                Dim sql = LeerRecurso(Scripts(i))
                ' Adaptar los nombres de base a la elegida (por defecto FacturadorArca).
                sql = sql.Replace("FacturadorArca", bd)
                ' Ejecutar por lotes: los scripts usan separadores GO válidos en SSMS.
                Dim lotes = System.Text.RegularExpressions.Regex.Split(sql, "^\s*GO\s*$",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
                    System.Text.RegularExpressions.RegexOptions.Multiline)
                For Each lote In lotes
                    If lote.Trim() <> "" Then EjecutarEn(cn, lote)
                Next
            Next

            ' Sella la versión en la base con el nombre actual.
            cn.ChangeDatabase(bd)
            ' The version is stamped only after every batch succeeded. If a batch throws, the old
            ' version stays, and the next start resumes from the first pending script.
            EjecutarEn(cn, "MERGE Configuracion AS t USING (SELECT 'VersionBase' AS Clave, N'" & Scripts.Length & "' AS Valor) AS s ON t.Clave = s.Clave" &
                    " WHEN MATCHED THEN UPDATE SET Valor = s.Valor" &
                    " WHEN NOT MATCHED THEN INSERT (Clave, Valor) VALUES (s.Clave, s.Valor);")
        End Using
    End Sub

    Private Function LeerRecurso(nombre As String) As String
        Using fs = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(nombre)
            ' A script missing from the assembly stops the migration before any of its batches
            ' run.
            If fs Is Nothing Then Throw New Exception("No se encontró el script embebido " & nombre)
            Using sr As New StreamReader(fs, Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    Private Sub EjecutarEn(cn As SqlConnection, sql As String)
        Using cmd As New SqlCommand(sql, cn)
            ' Migration batches may run for a long time, so the timeout is 300 seconds.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function EscalarEn(cn As SqlConnection, sql As String) As Object
        Using cmd As New SqlCommand(sql, cn)
            cmd.CommandTimeout = 120
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
