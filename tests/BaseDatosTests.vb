Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Crea la base una sola vez para todos los tests de esta clase, con el mismo InstaladorBase.Verificar
''' que corre el programa al arrancar, sobre el servidor que indica App.config (el stand-in recién
''' arrancado, sin datos).
''' </summary>
Public Class BaseDatosFixture
    ''' <summary>
    ''' True when the program's database was already on the server before this fixture ran. The
    ''' Arranque test asserts False, so that test passes only when the database has not been created
    ''' yet on the configured server.
    ''' </summary>
    Public ReadOnly BaseExistiaAntes As Boolean

    ''' <summary>
    ''' Runs once for the whole collection, in a fixed order. First it checks whether the database
    ''' exists, then Verificar creates or migrates it, and only then does it touch Configuracion,
    ''' whose table lives inside that database.
    ''' </summary>
    Public Sub New()
        ' The target catalog is read from the program's connection string and kept in bd. The
        ' connection then goes to master instead, because opening a catalog that does not exist
        ' yet would fail.
        Dim csb As New SqlConnectionStringBuilder(Db.CadenaConexion)
        Dim bd = csb.InitialCatalog
        csb.InitialCatalog = "master"
        Using cn As New SqlConnection(csb.ConnectionString)
            cn.Open()
            ' DB_ID returns NULL for a database name that is not on the server. ExecuteScalar then
            ' yields DBNull, and BaseExistiaAntes becomes False.
            Using cmd As New SqlCommand("SELECT DB_ID(N'" & bd & "')", cn)
                BaseExistiaAntes = Not IsDBNull(cmd.ExecuteScalar())
            End Using
        End Using
        ' Must come after the existence check, because this call creates the database. Running it
        ' first would make BaseExistiaAntes True every time.
        InstaladorBase.Verificar()
        ' Los PDF que arma el programa (recibos) van a una carpeta temporal.
        Dim cfg = Configuracion.Cargar()
        ' Each fixture gets a new folder name: a GUID in "N" format (32 hex digits, no dashes)
        ' under the temp path. This line only stores the path in the configuration.
        cfg.Establecer("CarpetaPdf", Path.Combine(Path.GetTempPath(), "basedatos_" & Guid.NewGuid().ToString("N")))
        ' Saved to the database so that later Configuracion.Cargar calls read this folder. The
        ' receipt test rebuilds its expected PDF path from that value.
        cfg.Guardar()
        ' Called once here, before any test in the collection builds a receipt or listing PDF.
        FuentesPdf.Registrar()
    End Sub
End Class

''' <summary>
''' Los trabajos que guardan sus datos en SQL Server, a través de los repositorios del programa.
''' Todos comparten una base: cada test usa nombres y CUIT propios, y años propios cuando consulta por
''' fechas. El plan Free admite un solo CUIT activo, así que cada test que da de alta un emisor lo da de
''' baja al terminar. Las facturas se insertan con FacturasRepo.Insertar (el chequeo de licencia de la
''' emisión queda en pie).
''' </summary>
<Collection("Base de datos")>
Public Class BaseDatosTests

    ''' <summary>
    ''' Kept only so the Arranque test can read BaseExistiaAntes. xUnit hands the same fixture
    ''' instance to every test in the collection.
    ''' </summary>
    Private ReadOnly _base As BaseDatosFixture
    ''' <summary>
    ''' One generator shared by all helpers, including the Friend ones other test classes can call.
    ''' Draws go through SyncLock Azar because Random is not thread-safe.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random()
    ''' <summary>
    ''' Start value for invoice numbers, drawn once in 1..39,999,999 when the class is first used. A
    ''' random start makes it unlikely that one run reuses numbers another run already stored in the
    ''' same database. Insertar advances it atomically.
    ''' </summary>
    Private Shared _numero As Long = Azar.Next(1, 40000000)

    Public Sub New(base As BaseDatosFixture)
        _base = base
    End Sub

    ' ───────────────────────────── Ayudas ─────────────────────────────

    Friend Shared Function Unico() As String
        ' The first 8 hex characters of a new GUID, e.g. "3f2a9c1b". Tests append it to names so
        ' they can find their own rows by search text in a shared database.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Un CUIT al azar con dígito verificador válido según el programa.</summary>
    Friend Shared Function CuitNuevo() As Long
        ' The lock is held for the whole search because Azar is shared. The Do loop's only exit is
        ' the Return, so it keeps drawing until some base yields a number that CuitValido accepts.
        SyncLock Azar
            Do
                ' Next(10000000, 100000000) gives an 8-digit n. Adding n × 10 to 20,000,000,000
                ' gives an 11-digit number ending in 0. Example: n = 12,345,678 gives
                ' 20,123,456,780.
                Dim base = 20000000000L + CLng(Azar.Next(10000000, 100000000)) * 10L
                ' Tries the ten possible last digits of that base in order and returns the first
                ' one CuitValido accepts. If none passes, the loop draws a new base.
                For d = 0 To 9
                    If Catalogos.CuitValido(base + d) Then Return base + d
                Next
            Loop
        End SyncLock
    End Function

    ''' <summary>
    ''' Concatenates two 7-digit draws into a 14-character numeric string. Next's upper bound is
    ''' exclusive, so each half is 1000000–9999998 and never grows an eighth digit. This keeps
    ''' Substring(3, 9) in the CAE search test in range.
    ''' </summary>
    Private Shared Function CaeNuevo() As String
        SyncLock Azar
            Return Azar.Next(1000000, 9999999).ToString() & Azar.Next(1000000, 9999999).ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Defaults: TipoDoc 80 with a fresh CUIT, which the listing shows as "CUIT …"; condición IVA
    ''' 5, which the CSV shows as Consumidor Final; emisorId 0, which reads back as no emisor.
    ''' NuevoItem and Insertar read c.Id afterwards, so Guardar has to set it.
    ''' </summary>
    Private Shared Function NuevoCliente(nombre As String, Optional condicionIva As Integer = 5, Optional emisorId As Integer = 0) As Cliente
        Dim c As New Cliente With {.RazonSocial = nombre, .TipoDoc = 80, .NroDoc = CuitNuevo(), .CondicionIva = condicionIva,
                                   .Email = "cliente@ejemplo.com", .EmisorId = emisorId}
        ClientesRepo.Guardar(c)
        Return c
    End Function

    ''' <summary>
    ''' Every item uses a 21% alícuota. mensual True makes a fixed concept ("Mensual (fijo)"); False
    ''' makes a one-off ("Solo próxima factura"). The difference matters for AumentarPrecios and
    ''' EliminarFacturados.
    ''' </summary>
    Private Shared Function NuevoItem(c As Cliente, desc As String, cant As Decimal, precio As Decimal, mensual As Boolean) As ClienteItem
        Dim i As New ClienteItem With {.ClienteId = c.Id, .Descripcion = desc, .Cantidad = cant, .PrecioUnitario = precio,
                                       .AlicuotaIva = 21, .Mensual = mensual}
        ItemsRepo.Guardar(i)
        Return i
    End Function

    ''' <summary>
    ''' Uses punto de venta 3, the same PtoVta that Insertar puts on invoices. Only one emisor may
    ''' be active, so every test that calls this must reach LiberarEmisores in a Finally. Otherwise
    ''' the next test that adds an emisor is refused.
    ''' </summary>
    Private Shared Function NuevoEmisor(nombre As String) As Emisor
        Dim e As New Emisor With {.Cuit = CuitNuevo(), .RazonSocial = nombre, .CondicionIva = "RI", .PuntoVenta = 3}
        EmisoresRepo.Guardar(e)
        Return e
    End Function

    ''' <summary>Deja sin CUIT activo (el plan Free admite uno solo).</summary>
    Private Shared Sub LiberarEmisores()
        ' Gives a baja to each emisor that Listar(True) returns. Callers run this in Finally so
        ' the single active slot is free even when an assertion failed earlier.
        For Each e In EmisoresRepo.Listar(True)
            EmisoresRepo.Baja(e.Id)
        Next
    End Sub

    Private Shared Function Item(desc As String, cant As Decimal, precio As Decimal, alicuota As Decimal) As FacturaItem
        ' The subtotal is computed here, not by the repository: cant × precio rounded to cents,
        ' half away from zero. Example: 1 × 100.55 stays 100.55, and 49.995 would become 50.00.
        ' Every item built here is marked Mensual.
        Return New FacturaItem With {.Descripcion = desc, .Cantidad = cant, .PrecioUnitario = precio, .AlicuotaIva = alicuota,
                                     .Subtotal = Math.Round(cant * precio, 2, MidpointRounding.AwayFromZero), .Mensual = True}
    End Function

    ''' <summary>Completa el receptor y el número, calcula los totales e inserta con FacturasRepo; si trae
    ''' CAE, lo guarda después como el resultado de la autorización (igual que la emisión).</summary>
    Private Shared Function Insertar(f As Factura, cli As Cliente, ParamArray items() As FacturaItem) As Factura
        ' Copies the receptor data from the client onto the invoice, so each invoice row carries
        ' its own name, document, IVA condition and email.
        f.ClienteId = cli.Id : f.RazonSocial = cli.RazonSocial : f.DocTipo = cli.TipoDoc : f.DocNro = cli.NroDoc
        f.CondicionIvaReceptor = cli.CondicionIva : f.Email = cli.Email
        ' PtoVta 3 matches the "00003-" prefix that Numero builds. Interlocked.Increment returns
        ' the new value, so each call gets a distinct number even from concurrent tests.
        f.PtoVta = 3 : f.Numero = Threading.Interlocked.Increment(_numero)
        ' Fills Periodo only when the test left it empty. Example: Fecha 2031-04-01 gives
        ' "203104".
        If f.Periodo = "" Then f.Periodo = f.Fecha.ToString("yyyyMM")
        f.Items.AddRange(items)
        ' Placed after AddRange so the totals include the items just added.
        f.CalcularTotales()
        FacturasRepo.Insertar(f)
        ' Invoices created without a Cae skip this second write and stay exactly as inserted.
        If f.Cae <> "" Then FacturasRepo.ActualizarResultado(f)
        Return f
    End Function

    Private Shared Function Numero(f As Factura) As String
        ' Example: Numero 42 gives "00003-00000042", the display form that the listing assertions
        ' compare against.
        Return "00003-" & f.Numero.ToString("00000000")
    End Function

    Private Shared Function CarpetaTemporal() As String
        ' Unlike the fixture's folder, this one is created on disk, because the listing test
        ' writes its PDF and CSV files straight into it.
        Dim d = Path.Combine(Path.GetTempPath(), "basedatos_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Columnas, tipos y filas de cada tabla que usa el programa (salvo la versión de la base).</summary>
    Private Shared Function Foto() As String
        ' For each table in a fixed list, it writes one header line of column names with their
        ' .NET types, then one line per row. Any change in schema or data therefore changes the
        ' resulting string.
        Dim sb As New StringBuilder()
        For Each t In {"Configuracion", "CondicionesIva", "Clientes", "ClienteItems", "Facturas", "FacturaDetalle",
                       "Cobros", "CuentasCobro", "Emisores", "NombresFantasia"}
            Dim dt = Db.Consultar("SELECT * FROM " & t)
            sb.AppendLine(t & ": " & String.Join(", ", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & " " & c.DataType.Name)))
            For Each r As DataRow In dt.Rows
                ' The VersionBase row is skipped because the migration test moves it from 0 to 7
                ' between snapshots. Including it would make the two snapshots always differ.
                If t = "Configuracion" AndAlso CStr(r("Clave")) = "VersionBase" Then Continue For
                ' Invariant culture formats decimals and dates the same way on any machine, so two
                ' snapshots can be compared as plain text.
                sb.AppendLine(String.Join(" | ", r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
            Next
        Next
        Return sb.ToString()
    End Function

    ' ───────────────────────────── Arranque ─────────────────────────────

    <Fact>
    Public Sub Arranque_CreaLaBaseYVolverAMigrarNoCambiaNada()
        ' La fixture corrió Verificar sobre un servidor sin la base: el script 01 la creó.
        Assert.False(_base.BaseExistiaAntes)
        ' After the scripts run, Verificar leaves VersionBase at "7".
        Assert.Equal("7", Configuracion.Cargar().Obtener("VersionBase"))
        ' The Ids, in ascending order, must equal the sorted catalog values exactly, so any extra
        ' or missing row fails. Each description must also match the catalog's name for that Id.
        Dim condiciones = Db.Consultar("SELECT Id, Descripcion FROM CondicionesIva ORDER BY Id")
        Assert.Equal(Catalogos.CondicionesIva().Select(Function(o) CInt(o.Valor)).OrderBy(Function(x) x).ToArray(),
                     condiciones.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
        For Each r As DataRow In condiciones.Rows
            Assert.Equal(Catalogos.NombreCondicionIva(CInt(r("Id"))), CStr(r("Descripcion")))
        Next

        ' Una base de una versión anterior (p. ej. un respaldo restaurado) vuelve a pasar por todos
        ' los scripts: ninguno cambia tablas, columnas ni datos que ya estaban.
        Dim cli = NuevoCliente("Arranque " & Unico())
        ' The client and its item give the snapshot real data, which re-running the scripts must
        ' leave untouched.
        NuevoItem(cli, "Abono", 1, 100, True)
        Dim cfg = Configuracion.Cargar()
        ' Lowering VersionBase to "0" makes the next Verificar treat the database as outdated and
        ' run every script again.
        cfg.Establecer("VersionBase", "0")
        cfg.Guardar()
        ' This snapshot is taken after lowering the version but before re-running the scripts. It
        ' is compared with one taken afterwards, and VersionBase is excluded from both.
        Dim antes = Foto()
        InstaladorBase.Verificar()
        Assert.Equal("7", Configuracion.Cargar().Obtener("VersionBase"))
        Assert.Equal(antes, Foto())
    End Sub

    ' ───────────────────────────── Configuración ─────────────────────────────

    <Fact>
    Public Sub Configuracion_GuardaConMergeCifraLasClavesYLlevaElEmisorASuTabla()
        Dim u = Unico()
        Dim cuit = CuitNuevo()
        ' Saving CuitEmisor through Configuracion creates an emisor. The Finally releases it so it
        ' does not keep the single active slot for later tests.
        Try
            Dim cfg = Configuracion.Cargar()
            cfg.Establecer("SmtpHost", "smtp-" & u)
            cfg.Establecer("SmtpPassword", "clave " & u)
            cfg.Establecer("CuitEmisor", cuit.ToString())
            cfg.Establecer("RazonSocialEmisor", "Emisor " & u)
            cfg.Establecer("CertificadoPassword", "pfx " & u)
            cfg.Guardar()
            ' A second Guardar that changes one key checks that saving updates the existing row
            ' rather than adding another. The COUNT below confirms there is exactly one row.
            cfg.Establecer("SmtpHost", "otro-" & u)
            cfg.Guardar()

            ' Loaded fresh, so the values come from the database and not from the cfg instance
            ' still in memory.
            Dim leida = Configuracion.Cargar()
            Assert.Equal("otro-" & u, leida.Obtener("SmtpHost"))
            Assert.Equal("clave " & u, leida.Obtener("SmtpPassword"))
            ' CuitEmisor and CertificadoPassword are read through properties. Since those keys are
            ' not stored in Configuracion (checked below), their values must come from the
            ' Emisores table.
            Assert.Equal(cuit, leida.CuitEmisor)
            Assert.Equal("Emisor " & u, leida.Obtener("RazonSocialEmisor"))
            Assert.Equal("pfx " & u, leida.CertificadoPassword)

            ' MERGE: una fila por clave; los secretos, cifrados; las claves del emisor no van a Configuracion.
            Assert.Equal(1, CInt(Db.Escalar("SELECT COUNT(*) FROM Configuracion WHERE Clave = 'SmtpHost'")))
            Dim guardada = CStr(Db.Escalar("SELECT Valor FROM Configuracion WHERE Clave = 'SmtpPassword'"))
            ' Besides the prefix, the stored text must not contain the test's unique marker. This
            ' shows the plain value was not written.
            Assert.StartsWith("enc:", guardada)
            Assert.DoesNotContain(u, guardada)
            Assert.Equal(0, CInt(Db.Escalar("SELECT COUNT(*) FROM Configuracion WHERE Clave IN ('CuitEmisor', 'CertificadoPassword', 'NombreComercial', 'EmisorId')")))
            ' The emisor created through Configuracion is found by its CUIT and must be both
            ' active and principal.
            Dim e = EmisoresRepo.PorCuit(cuit)
            Assert.True(e.Activo AndAlso e.Principal)
            Assert.Equal("pfx " & u, e.CertificadoPassword)
            Assert.StartsWith("enc:", CStr(Db.Escalar("SELECT CertificadoPassword FROM Emisores WHERE Id = @id", Db.P("@id", e.Id))))

            ' Destildar "certificado propio" sin cambiar otro dato del emisor borra el certificado guardado.
            Dim propio = Configuracion.ParaEmisor(e.Id)
            propio.Establecer("CertificadoPath", "cert_" & u & ".pfx")
            propio.Guardar()
            Dim heredado = Configuracion.ParaEmisor(e.Id)
            Assert.Equal("1", heredado.Obtener("CertificadoPropio"))
            ' Only CertificadoPropio changes here, so the empty CertificadoPath read afterwards
            ' comes from unticking it alone.
            heredado.Establecer("CertificadoPropio", "0")
            heredado.Guardar()
            Assert.Equal("", EmisoresRepo.Obtener(e.Id).CertificadoPath)
        Finally
            LiberarEmisores()
        End Try
    End Sub

    ' ───────────────────────────── Clientes y conceptos ─────────────────────────────

    <Fact>
    Public Sub Clientes_ListaYBuscaConConceptosYProximaFactura()
        Dim u = Unico()
        ' The name uses Ñ so the search can check case-insensitive matching of that letter.
        ' Frecuencia 3 lists as "Trimestral", and the explicit próximo dates list as a date range.
        Dim srl As New Cliente With {.RazonSocial = "Ñandú " & u.ToUpperInvariant() & " SRL", .TipoDoc = 80, .NroDoc = CuitNuevo(),
                                     .CondicionIva = 1, .Email = "srl@ejemplo.com", .Frecuencia = 3,
                                     .ProximoDesde = #2026-03-01#, .ProximoHasta = #2026-05-31#}
        ClientesRepo.Guardar(srl)
        ' TipoDoc 96 lists as "DNI". Frecuencia 5 lists as "5 meses", and with no próximo dates
        ' the period shows "(mes calendario)".
        Dim hijos As New Cliente With {.RazonSocial = "Ñandú " & u.ToUpperInvariant() & " Hijos", .TipoDoc = 96, .NroDoc = Azar.Next(10000000, 99999999),
                                       .CondicionIva = 5, .Frecuencia = 5}
        ClientesRepo.Guardar(hijos)
        NuevoItem(srl, "Instalación", 1, 100, False)
        NuevoItem(srl, "Abono", 1.5D, 33.33D, True)

        ' Búsqueda sin distinguir mayúsculas (también Ñ/ñ), ordenada por razón social.
        Dim dt = ClientesRepo.ListarTabla("  ñandú " & u & " ")
        ' In razón social order, "… Hijos" sorts before "… SRL", which is why hijos comes first.
        Assert.Equal({hijos.Id, srl.Id}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
        Dim h = dt.Rows(0), s = dt.Rows(1)
        Assert.Equal("CUIT " & srl.NroDoc, s("Documento"))
        Assert.Equal("DNI " & hijos.NroDoc, h("Documento"))
        Assert.Equal("IVA Responsable Inscripto", s("Condición IVA"))
        Assert.Equal("Trimestral", s("Frecuencia"))
        Assert.Equal("5 meses", h("Frecuencia"))
        Assert.Equal("01/03/2026 al 31/05/2026", s("Próximo período"))
        Assert.Equal("(mes calendario)", h("Próximo período"))
        Assert.Equal(2, CInt(s("Conceptos")))
        Assert.Equal(0, CInt(h("Conceptos")))
        ' 1,5 × 33,33 = 49,995 → 50,00; más 100.
        Assert.Equal(GetType(Decimal), dt.Columns("Próxima factura").DataType)
        ' 150 = 100 for Instalación plus 50.00 for the rounded Abono. Hijos has no concepts, so
        ' its value is 0 rather than empty.
        Assert.Equal(150D, CDec(s("Próxima factura")))
        Assert.Equal(0D, CDec(h("Próxima factura")))
        ' Empty because srl is not billed under any fantasy name.
        Assert.Equal("", s("Se factura como"))

        ' Por número de documento.
        Dim porDoc = ClientesRepo.ListarTabla(srl.NroDoc.ToString().Substring(1, 9))
        Assert.Equal({srl.Id}, porDoc.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())

        ' Al elegirlo: sus conceptos, los fijos primero, con subtotal redondeado.
        Dim items = ItemsRepo.ListarTabla(srl.Id)
        Assert.Equal({"Abono", "Instalación"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Descripción"))).ToArray())
        Assert.Equal({"Mensual (fijo)", "Solo próxima factura"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Tipo"))).ToArray())
        Assert.Equal(GetType(Decimal), items.Columns("Subtotal").DataType)
        Assert.Equal({50D, 100D}, items.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Subtotal"))).ToArray())
    End Sub

    ''' <summary>
    ''' Covers a full round trip of one client: the insert returns an Id, and an edit that clears
    ''' the optional dates stores them as NULL.
    ''' </summary>
    <Fact>
    Public Sub Clientes_AltaYEdicion()
        Dim u = Unico()
        ' The razón social and Whatsapp values carry surrounding spaces, which the read-back shows
        ' removed. The other text fields come back exactly as given.
        Dim c As New Cliente With {.RazonSocial = "  Ana " & u & "  ", .TipoDoc = 86, .NroDoc = CuitNuevo(), .CondicionIva = 6,
                                   .Domicilio = "San Martín 123", .Localidad = "Resistencia", .Email = "ana@ejemplo.com",
                                   .Whatsapp = " 3624 123456 ", .Observaciones = "Paga por transferencia", .Frecuencia = 2,
                                   .ProximoDesde = #2026-02-01#, .ProximoHasta = #2026-03-31#}
        ' On insert, Guardar returns the new Id. On an existing client it returns the same Id, as
        ' checked after the edit.
        Dim id = ClientesRepo.Guardar(c)
        Assert.True(id > 0)
        Dim leido = ClientesRepo.Obtener(id)
        Assert.Equal("Ana " & u, leido.RazonSocial)
        ' Everything is converted to Long so TipoDoc, NroDoc, CondicionIva and Frecuencia, which
        ' have different integer types, fit in one array.
        Assert.Equal({86L, c.NroDoc, 6L, 2L}, {CLng(leido.TipoDoc), leido.NroDoc, CLng(leido.CondicionIva), CLng(leido.Frecuencia)})
        Assert.Equal({"San Martín 123", "Resistencia", "ana@ejemplo.com", "3624 123456", "Paga por transferencia"},
                     {leido.Domicilio, leido.Localidad, leido.Email, leido.Whatsapp, leido.Observaciones})
        Assert.Equal(#2026-02-01#, leido.ProximoDesde.Value)
        Assert.Equal(#2026-03-31#, leido.ProximoHasta.Value)
        Assert.Equal(0, leido.EmisorId)
        Assert.True(leido.Activo)

        leido.RazonSocial = "Ana María " & u
        leido.Frecuencia = 1
        ' Setting the dates to Nothing must store NULL, which Assert.Null checks after the reload.
        leido.ProximoDesde = Nothing
        leido.ProximoHasta = Nothing
        Assert.Equal(id, ClientesRepo.Guardar(leido))
        Dim editado = ClientesRepo.Obtener(id)
        Assert.Equal("Ana María " & u, editado.RazonSocial)
        Assert.Equal(1, editado.Frecuencia)
        Assert.Null(editado.ProximoDesde)
        Assert.Null(editado.ProximoHasta)
    End Sub

    ''' <summary>
    ''' Baja hides the client from the searchable list and from ListarConItems, but keeps the row
    ''' and its concepts.
    ''' </summary>
    <Fact>
    Public Sub Clientes_BajaLogica()
        Dim u = Unico()
        Dim c = NuevoCliente("Baja " & u)
        NuevoItem(c, "Abono", 1, 100, True)
        ' While active, a client with at least one concept appears in ListarConItems.
        Assert.Contains(ClientesRepo.ListarConItems(), Function(x) x.Id = c.Id)

        ClientesRepo.Baja(c.Id)
        ' After Baja, a search by the client's own unique name returns no rows.
        Assert.Equal(0, ClientesRepo.ListarTabla("Baja " & u).Rows.Count)
        Assert.DoesNotContain(ClientesRepo.ListarConItems(), Function(x) x.Id = c.Id)
        ' No se borra: el cliente y sus conceptos siguen ahí.
        Assert.False(ClientesRepo.Obtener(c.Id).Activo)
        Assert.Single(ItemsRepo.Listar(c.Id))
    End Sub

    ''' <summary>
    ''' Price increases touch only fixed (monthly) concepts, either for one client or for all
    ''' clients. Each percentage is applied to the stored, already rounded price.
    ''' </summary>
    <Fact>
    Public Sub Conceptos_AumentarPreciosSoloALosMensuales()
        Dim u = Unico()
        Dim a = NuevoCliente("Aumento A " & u), b = NuevoCliente("Aumento B " & u)
        ' Client A gets two fixed concepts and one one-off; client B gets one fixed concept. This
        ' lets the test tell a per-client increase from a global one.
        Dim items = {NuevoItem(a, "Abono", 1, 99.99D, True), NuevoItem(a, "Soporte", 3, 10D, True),
                     NuevoItem(a, "Instalación", 1, 50D, False), NuevoItem(b, "Abono", 1, 200D, True)}
        ' Rereads every price from the database on each call, so the results reflect the latest
        ' increase.
        Dim precios = Function() items.Select(Function(i) ItemsRepo.Obtener(i.Id).PrecioUnitario).ToArray()

        ' Un cliente: cuenta y cambia sólo sus fijos; 99,99 + 10 % = 109,989 → 109,99.
        Assert.Equal(2, ItemsRepo.AumentarPrecios(10D, a.Id))
        ' Only A's fixed concepts change: 3 × 10 → 11 each. Instalación stays 50, and B's 200 is
        ' untouched.
        Assert.Equal({109.99D, 11D, 50D, 200D}, precios())
        ' Todos los clientes: sobre el precio ya redondeado.
        Assert.True(ItemsRepo.AumentarPrecios(5D) >= 3)
        ' 109.99 × 1.05 = 115.4895 → 115.49; 11 × 1.05 = 11.55; 200 × 1.05 = 210. The one-off
        ' stays at 50.
        Assert.Equal({115.49D, 11.55D, 50D, 210D}, precios())
    End Sub

    ''' <summary>
    ''' Walks a concept through insert, edit, delete, and the cleanup that runs after invoicing.
    ''' </summary>
    <Fact>
    Public Sub Conceptos_AltaEdicionBorradoYBorradoTrasFacturar()
        Dim c = NuevoCliente("Conceptos " & Unico())
        ' The description is padded with spaces; the listing below shows it trimmed.
        Dim unaVez As New ClienteItem With {.ClienteId = c.Id, .Descripcion = "  Instalación  ", .Cantidad = 1, .PrecioUnitario = 500, .Mensual = False}
        ItemsRepo.Guardar(unaVez)
        ' Mensual is not set on this concept, yet it reads back True below. The 10.5% alícuota is
        ' kept through the edit.
        Dim fijo As New ClienteItem With {.ClienteId = c.Id, .Descripcion = "Abono", .Cantidad = 1, .PrecioUnitario = 1000, .AlicuotaIva = 10.5D}
        ItemsRepo.Guardar(fijo)
        Assert.Equal({"Abono", "Instalación"}, ItemsRepo.Listar(c.Id).Select(Function(i) i.Descripcion).ToArray())

        ' Three fields change on the same object, and the second Guardar updates the existing row
        ' under the same Id.
        fijo.Descripcion = "Abono mensual" : fijo.Cantidad = 2 : fijo.PrecioUnitario = 1200
        ItemsRepo.Guardar(fijo)
        Dim leido = ItemsRepo.Obtener(fijo.Id)
        Assert.Equal("Abono mensual", leido.Descripcion)
        Assert.Equal(2D, leido.Cantidad)
        Assert.Equal(1200D, leido.PrecioUnitario)
        Assert.Equal(10.5D, leido.AlicuotaIva)
        Assert.True(leido.Mensual AndAlso leido.Activo)
        Assert.Equal(c.Id, leido.ClienteId)

        ' After Eliminar the row is gone, not just marked inactive: Obtener returns Nothing.
        ItemsRepo.Eliminar(unaVez.Id)
        Assert.Null(ItemsRepo.Obtener(unaVez.Id))

        ' Tras facturar se borran los "solo próxima factura"; los fijos quedan.
        Dim otraVez = NuevoItem(c, "Visita", 1, 300, False)
        ' Of the two Ids passed, only the one-off concept is deleted and the fixed one survives.
        ' An empty array must complete without error and delete nothing.
        ItemsRepo.EliminarFacturados({fijo.Id, otraVez.Id})
        ItemsRepo.EliminarFacturados(New Integer() {})
        Assert.Equal({fijo.Id}, ItemsRepo.Listar(c.Id).Select(Function(i) i.Id).ToArray())
    End Sub

    ' ───────────────────────────── Emisores ─────────────────────────────

    <Fact>
    Public Sub Emisores_AgregarEditarConFantasiaYBaja()
        Dim u = Unico()
        Dim cli As Cliente = Nothing
        Try
            ' The razón social is padded with spaces and read back trimmed. Punto de venta 4 and
            ' the certificate password are kept, and the password is stored with the "enc:"
            ' prefix.
            Dim e As New Emisor With {.Cuit = CuitNuevo(), .RazonSocial = "  Estudio " & u & "  ", .CondicionIva = "RI", .PuntoVenta = 4,
                                      .CertificadoPassword = "pfx " & u}
            EmisoresRepo.Guardar(e)
            Dim leido = EmisoresRepo.Obtener(e.Id)
            Assert.Equal("Estudio " & u, leido.RazonSocial)
            Assert.Equal(4, leido.PuntoVenta)
            Assert.Equal("pfx " & u, leido.CertificadoPassword)
            Assert.StartsWith("enc:", CStr(Db.Escalar("SELECT CertificadoPassword FROM Emisores WHERE Id = @id", Db.P("@id", e.Id))))
            ' As the only active emisor, it becomes principal. CantidadActivos = 1 depends on
            ' earlier tests having released their emisores.
            Assert.True(leido.Principal AndAlso leido.Activo)
            Assert.Equal(e.Id, EmisoresRepo.Principal().Id)
            Assert.Equal(1, EmisoresRepo.CantidadActivos())

            ' Editar (no suma un CUIT al cupo) y agregarle un nombre de fantasía.
            e.Domicilio = "Av. Alberdi 500"
            EmisoresRepo.Guardar(e)
            Assert.Equal("Av. Alberdi 500", EmisoresRepo.Obtener(e.Id).Domicilio)
            Dim fan As New NombreFantasia With {.EmisorId = e.Id, .Nombre = "Marca " & u, .EmailRespuesta = "marca@ejemplo.com"}
            ' GuardarFantasia sets fan.Id, which the client below uses.
            EmisoresRepo.GuardarFantasia(fan)
            Assert.Equal({"Marca " & u}, EmisoresRepo.Fantasias(e.Id).Select(Function(x) x.Nombre).ToArray())

            ' El cliente que se factura como esa fantasía lo muestra en la lista.
            cli = New Cliente With {.RazonSocial = "Cliente " & u, .NroDoc = CuitNuevo(), .EmisorId = e.Id, .FantasiaId = fan.Id}
            ClientesRepo.Guardar(cli)
            Assert.Equal("Marca " & u, ClientesRepo.ListarTabla("Cliente " & u).Rows(0)("Se factura como"))

            ' The client is given a baja first because the emisor cannot be removed while clients
            ' bill from it, as the next test shows.
            ClientesRepo.Baja(cli.Id)
            EmisoresRepo.Baja(e.Id)
            Assert.DoesNotContain(EmisoresRepo.Listar(), Function(x) x.Id = e.Id)
            ' With no other active emisor left, there is no principal, so Principal returns
            ' Nothing.
            Assert.Null(EmisoresRepo.Principal())
            Assert.False(EmisoresRepo.Obtener(e.Id).Activo)
        Finally
            ' cli.Id > 0 only when the client was actually saved before a failure.
            If cli IsNot Nothing AndAlso cli.Id > 0 Then ClientesRepo.Baja(cli.Id)
            LiberarEmisores()
        End Try
    End Sub

    ''' <summary>
    ''' Checks, in order: CUIT validation, duplicate CUITs, the single-active-CUIT limit, the
    ''' principal rule, the block on baja while clients bill from the emisor, and re-registering a
    ''' CUIT after its baja.
    ''' </summary>
    <Fact>
    Public Sub Emisores_CuitValidoUnicoPrincipalClientesYCupoDelPlan()
        Dim u = Unico()
        Dim cli As Cliente = Nothing
        Try
            ' Validation rejects this fixed CUIT with this exact message.
            Dim ex = Assert.Throws(Of Exception)(Sub() EmisoresRepo.Guardar(New Emisor With {.Cuit = 20123456785, .RazonSocial = "Mal " & u}))
            Assert.Equal("El CUIT del emisor no es válido.", ex.Message)

            Dim a = NuevoEmisor("A " & u)
            ' Using a's CUIT while a is active is refused as a duplicate.
            ex = Assert.Throws(Of Exception)(Sub() EmisoresRepo.Guardar(New Emisor With {.Cuit = a.Cuit, .RazonSocial = "Otro " & u}))
            Assert.Equal("Ya hay un emisor con ese CUIT.", ex.Message)
            ' Plan Free: un solo CUIT activo.
            Dim b As New Emisor With {.Cuit = CuitNuevo(), .RazonSocial = "B " & u}
            ' With a active, a second CUIT is refused. b.Id stays 0, showing nothing was saved, so
            ' b can be saved later as a new row.
            ex = Assert.Throws(Of Exception)(Sub() EmisoresRepo.Guardar(b))
            Assert.StartsWith("El plan Free permite facturar desde un solo CUIT.", ex.Message)
            Assert.Equal(0, b.Id)

            ' Siempre queda un principal: desmarcarlo no lo deja sin principal.
            a.Principal = False
            ' Unmarking principal on the only active emisor is ignored, and it reads back as
            ' principal.
            EmisoresRepo.Guardar(a)
            Assert.True(EmisoresRepo.Obtener(a.Id).Principal)

            ' No se da de baja con clientes que se facturan desde él.
            cli = NuevoCliente("Cliente " & u, emisorId:=a.Id)
            ' The baja is blocked while cli bills from a, and a stays active.
            ex = Assert.Throws(Of Exception)(Sub() EmisoresRepo.Baja(a.Id))
            Assert.StartsWith("Hay clientes que se facturan desde este CUIT.", ex.Message)
            Assert.True(EmisoresRepo.Obtener(a.Id).Activo)
            ClientesRepo.Baja(cli.Id)
            EmisoresRepo.Baja(a.Id)

            ' Dado de baja, libera el cupo, y el nuevo queda principal.
            EmisoresRepo.Guardar(b)
            Assert.True(EmisoresRepo.Obtener(b.Id).Principal)
            Assert.False(EmisoresRepo.Obtener(a.Id).Principal)
            ' Un CUIT dado de baja se puede volver a dar de alta; PorCuit prefiere el activo.
            EmisoresRepo.Baja(b.Id)
            ' a2 reuses a's CUIT, which is allowed because a is inactive. It becomes a new row,
            ' and PorCuit returns it rather than the old one.
            Dim a2 = New Emisor With {.Cuit = a.Cuit, .RazonSocial = "A otra vez " & u}
            EmisoresRepo.Guardar(a2)
            Assert.NotEqual(a.Id, a2.Id)
            Assert.Equal(a2.Id, EmisoresRepo.PorCuit(a.Cuit).Id)
        Finally
            ' Runs whether or not the assertions passed, so the client from this test does not
            ' keep the emisor busy.
            If cli IsNot Nothing Then ClientesRepo.Baja(cli.Id)
            LiberarEmisores()
        End Try
    End Sub

    ' ───────────────────────────── Comprobantes ─────────────────────────────

    <Fact>
    Public Sub Facturas_InsertarConItemsYListarPorFechas()
        Dim u = Unico()
        Dim cli = NuevoCliente("Comprobantes " & u, condicionIva:=1)
        ' A Factura A (TipoCbte 1), approved with a CAE, a service period and a due date. Its
        ' items are 2 × 1500 at 21% and 1 × 100 at 10.5%.
        Dim a = Insertar(New Factura With {.Fecha = #2031-03-01#, .TipoCbte = 1, .Estado = "Aprobada", .Cae = CaeNuevo(),
                                          .FchServDesde = #2031-03-01#, .FchServHasta = #2031-03-31#, .FchVtoPago = #2031-03-11#},
                         cli, Item("Abono", 2, 1500, 21), Item("Extra", 1, 100, 10.5D))
        ' A rejected Factura C with an explicit Periodo, dated on the last day of the range to
        ' check that the end date is inclusive.
        Dim c = Insertar(New Factura With {.Fecha = #2031-03-31#, .TipoCbte = 11, .Estado = "Rechazada", .Periodo = "203103",
                                          .Mensaje = "10016: rechazo"}, cli, Item("Abono", 1, 500, 21))
        ' Dated April 1, just past the range end, so it must not be listed.
        Insertar(New Factura With {.Fecha = #2031-04-01#, .TipoCbte = 11, .Estado = "Aprobada"}, cli, Item("Abono", 1, 500, 21))

        Dim leida = FacturasRepo.Obtener(a.Id)
        Assert.Equal({"Abono", "Extra"}, leida.Items.Select(Function(i) i.Descripcion).ToArray())
        Assert.Equal({3000D, 100D}, leida.Items.Select(Function(i) i.Subtotal).ToArray())
        ' Neto 3000 + 100 = 3100. IVA 3000 × 21% = 630 plus 100 × 10.5% = 10.5, giving 640.5.
        ' Total 3100 + 640.5 = 3740.5.
        Assert.Equal({3100D, 640.5D, 3740.5D}, {leida.Neto, leida.Iva, leida.Total})
        Assert.Equal(#2031-03-11#, leida.FchVtoPago.Value)
        Assert.Equal(a.Cae, leida.Cae)
        ' Licencia.UsoDelMes cuenta por la fecha de creación, que pone la base.
        Assert.Equal(Date.Today, CDate(Db.Escalar("SELECT FechaCreacion FROM Facturas WHERE Id = @id", Db.P("@id", a.Id))).Date)

        ' Del 1 al 31 inclusive, lo más nuevo primero.
        Dim dt = FacturasRepo.ListarTabla(#2031-03-01#, #2031-03-31#, "comprobantes " & u)
        ' c, dated March 31, comes before a, dated March 1. The lowercase search text still
        ' matched the capitalised name.
        Assert.Equal({c.Id, a.Id}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
        Dim fa = dt.Rows(1), fc = dt.Rows(0)
        Assert.Equal("Factura A " & Numero(a), fa("Comprobante"))
        Assert.Equal("Factura C " & Numero(c), fc("Comprobante"))
        ' With service dates the period shows as a range. With only Periodo "203103" it shows as
        ' "03/2031".
        Assert.Equal("01/03/2031 al 31/03/2031", fa("Período"))
        Assert.Equal("03/2031", fc("Período"))
        Assert.Equal(GetType(DateTime), dt.Columns("Fecha").DataType)
        Assert.Equal(GetType(Decimal), dt.Columns("Total").DataType)
        Assert.Equal(#2031-03-01#, fa("Fecha"))
        Assert.Equal(3740.5D, CDec(fa("Total")))
        Assert.Equal(0D, CDec(fa("Acreditado")))
        Assert.Equal({"Aprobada", "Rechazada"}, {CStr(fa("Estado")), CStr(fc("Estado"))})
        Assert.Equal("10016: rechazo", fc("Mensaje"))
        ' The mail was never sent, so the column holds an empty string rather than a date.
        Assert.Equal("", fa("Mail enviado"))
    End Sub

    ''' <summary>
    ''' An insert that fails partway must leave neither the header nor any detail row; once the data
    ''' is corrected, the same invoice inserts completely.
    ''' </summary>
    <Fact>
    Public Sub Facturas_InsertarQueFallaEnUnItemNoDejaNada()
        Dim u = Unico()
        Dim cli = NuevoCliente("Rollback " & u)
        Dim f As New Factura With {.Fecha = #2031-05-10#, .TipoCbte = 11, .Estado = "Pendiente"}
        ' A Nothing description makes the second item fail with a SqlException, after the header
        ' and first item have already been sent.
        Dim roto As New FacturaItem With {.Descripcion = Nothing, .Cantidad = 1, .PrecioUnitario = 50, .AlicuotaIva = 21, .Subtotal = 50}
        Assert.Throws(Of SqlException)(Sub() Insertar(f, cli, Item("Abono", 1, 100, 21), roto))

        ' Ni la cabecera ni el primer ítem quedaron.
        Assert.Equal(0, FacturasRepo.ListarTabla(#2031-05-10#, #2031-05-10#, "Rollback " & u).Rows.Count)
        Assert.Null(FacturasRepo.Obtener(f.Id))
        Assert.Equal(0, CInt(Db.Escalar("SELECT COUNT(*) FROM FacturaDetalle WHERE FacturaId = @id", Db.P("@id", f.Id))))

        ' Corregido, se inserta entero.
        roto.Descripcion = "Extra"
        ' Calls the repository directly because f already has its number, totals and both items.
        ' The helper would append the items again and take a new number.
        FacturasRepo.Insertar(f)
        Assert.Equal({"Abono", "Extra"}, FacturasRepo.Obtener(f.Id).Items.Select(Function(i) i.Descripcion).ToArray())
    End Sub

    ''' <summary>
    ''' Uses one invoice with credit and debit notes of different states to test the "Acreditado"
    ''' amount, the search by CAE, the filters by emisor and by Ids, and the mail-sent date.
    ''' </summary>
    <Fact>
    Public Sub Facturas_ListarPorBusquedaIdsYEmisorConLoAcreditado()
        Dim u = Unico()
        Try
            Dim e = NuevoEmisor("Estudio " & u)
            Dim fan As New NombreFantasia With {.EmisorId = e.Id, .Nombre = "Marca " & u}
            EmisoresRepo.GuardarFantasia(fan)
            Dim cli = NuevoCliente("Acreditado " & u)
            ' fa is approved with a CAE and issued by e under the fantasy name.
            Dim fa = Insertar(New Factura With {.Fecha = #2036-02-10#, .TipoCbte = 11, .Estado = "Aprobada", .Cae = CaeNuevo(),
                                               .EmisorId = e.Id, .FantasiaId = fan.Id}, cli, Item("Abono", 1, 1000, 21))
            ' An approved credit note for 300, linked to fa and issued by e.
            Dim nc = Insertar(New Factura With {.Fecha = #2036-02-20#, .TipoCbte = 13, .Estado = "Aprobada", .Cae = CaeNuevo(),
                                               .FacturaAsociadaId = fa.Id, .EmisorId = e.Id}, cli, Item("Abono", 1, 300, 21))
            ' A rejected credit note for 500 and an approved debit note for 50, both linked to fa.
            ' Neither may reduce fa, and neither carries an EmisorId.
            Insertar(New Factura With {.Fecha = #2036-02-21#, .TipoCbte = 13, .Estado = "Rechazada", .FacturaAsociadaId = fa.Id},
                     cli, Item("Abono", 1, 500, 21))
            Insertar(New Factura With {.Fecha = #2036-02-22#, .TipoCbte = 12, .Estado = "Aprobada", .Cae = CaeNuevo(), .FacturaAsociadaId = fa.Id},
                     cli, Item("Recargo", 1, 50, 21))
            Dim fb = Insertar(New Factura With {.Fecha = #2036-02-15#, .TipoCbte = 11, .Estado = "Aprobada"}, cli, Item("Abono", 1, 700, 21))

            ' Sólo cuentan las notas de crédito aprobadas (no la de débito).
            Assert.Equal(300D, FacturasRepo.TotalAcreditado(fa.Id))
            Assert.Equal(0D, FacturasRepo.TotalAcreditado(fb.Id))

            ' Por un pedazo del CAE.
            Dim porCae = FacturasRepo.ListarTabla(#2036-02-01#, #2036-02-28#, fa.Cae.Substring(3, 9))
            Assert.Single(porCae.Rows)
            Assert.Equal(fa.Id, CInt(porCae.Rows(0)("Id")))
            Assert.Equal(300D, CDec(porCae.Rows(0)("Acreditado")))
            ' The Emisor column shows the fantasy name because fa has a FantasiaId.
            Assert.Equal("Marca " & u, porCae.Rows(0)("Emisor"))

            ' Por emisor: sólo los suyos.
            Dim porEmisor = FacturasRepo.ListarTabla(#2036-02-01#, #2036-02-28#, "", emisorId:=e.Id)
            Assert.Equal({nc.Id, fa.Id}, porEmisor.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
            Assert.Equal("Nota de Crédito C " & Numero(nc), porEmisor.Rows(0)("Comprobante"))
            Assert.Equal("Estudio " & u, porEmisor.Rows(0)("Emisor"))

            ' Por ids (la tanda recién emitida): ignora fechas y búsqueda; una lista vacía no trae nada.
            Dim porIds = FacturasRepo.ListarTabla(#2000-01-01#, #2000-01-01#, "nada", New List(Of Integer) From {fa.Id, fb.Id})
            Assert.Equal({fb.Id, fa.Id}, porIds.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
            ' An empty Id list returns no rows at all, rather than everything in the date range.
            Assert.Equal(0, FacturasRepo.ListarTabla(#2036-02-01#, #2036-02-28#, "", New List(Of Integer)).Rows.Count)

            ' Mail enviado: la fecha del envío.
            FacturasRepo.MarcarEmailEnviado(fb.Id)
            Dim enviada = FacturasRepo.ListarTabla(#2036-02-01#, #2036-02-28#, "", New List(Of Integer) From {fb.Id}).Rows(0)
            Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), CStr(enviada("Mail enviado")))
        Finally
            LiberarEmisores()
        End Try
    End Sub

    ''' <summary>
    ''' Only approved invoices for the client and month count; rejected comprobantes and credit
    ''' notes do not.
    ''' </summary>
    <Fact>
    Public Sub Facturas_YaFacturadoSoloPorFacturasAprobadasDelMismoPeriodo()
        Dim u = Unico()
        Dim cli = NuevoCliente("Periodo " & u), otro = NuevoCliente("Periodo otro " & u)
        ' An approved comprobante of type 6 covering June for cli, which makes June billed.
        Insertar(New Factura With {.Fecha = #2036-06-01#, .TipoCbte = 6, .Estado = "Aprobada",
                                  .FchServDesde = #2036-06-01#, .FchServHasta = #2036-06-30#}, cli, Item("Abono", 1, 100, 21))
        ' A rejected comprobante for July, so July stays unbilled.
        Insertar(New Factura With {.Fecha = #2036-06-01#, .TipoCbte = 11, .Estado = "Rechazada",
                                  .FchServDesde = #2036-07-01#, .FchServHasta = #2036-07-31#}, cli, Item("Abono", 1, 100, 21))
        ' An approved credit note (type 13) for otro's June, which must not mark June as billed
        ' for that client.
        Insertar(New Factura With {.Fecha = #2036-06-01#, .TipoCbte = 13, .Estado = "Aprobada",
                                  .FchServDesde = #2036-06-01#, .FchServHasta = #2036-06-30#}, otro, Item("Abono", 1, 100, 21))

        ' A date with a time of day inside June still counts as June.
        Assert.True(FacturasRepo.YaFacturado(cli.Id, #2036-06-01 10:30:00 AM#))
        Assert.False(FacturasRepo.YaFacturado(cli.Id, #2036-07-01#))
        Assert.False(FacturasRepo.YaFacturado(otro.Id, #2036-06-01#))
    End Sub

    ' ───────────────────────────── Cobranzas ─────────────────────────────

    <Fact>
    Public Sub Cobranzas_ListaPorEstadoConTotales()
        Dim u = Unico()
        ' Totals are taken before inserting because invoices from other tests remain in the shared
        ' database. The assertions below compare differences only.
        Dim antes = CobrosRepo.TotalesPendientes()
        Dim cli = NuevoCliente("Deudor " & u)
        ' No due date, and 2011 is long past, so it is overdue. Días vencida is counted from its
        ' invoice date.
        Dim vencida = Insertar(New Factura With {.Fecha = #2011-05-02#, .TipoCbte = 11, .Estado = "Aprobada"}, cli, Item("Abono", 1, 1000, 21))
        ' Due in 2099, so it shows as "A cobrar".
        Dim aCobrar = Insertar(New Factura With {.Fecha = #2011-05-03#, .TipoCbte = 11, .Estado = "Aprobada", .FchVtoPago = #2099-12-31#},
                               cli, Item("Abono", 1, 500, 21))
        ' Fully paid by the 200 cobro registered below.
        Dim cobrada = Insertar(New Factura With {.Fecha = #2011-05-04#, .TipoCbte = 11, .Estado = "Aprobada", .FchVtoPago = #2099-12-31#},
                               cli, Item("Abono", 1, 200, 21))
        ' An approved credit note for 100 on vencida brings its saldo to 900.
        Insertar(New Factura With {.Fecha = #2011-05-05#, .TipoCbte = 13, .Estado = "Aprobada", .FacturaAsociadaId = vencida.Id},
                 cli, Item("Abono", 1, 100, 21))
        ' Rejected, so it appears under no estado.
        Insertar(New Factura With {.Fecha = #2011-05-06#, .TipoCbte = 11, .Estado = "Rechazada"}, cli, Item("Abono", 1, 300, 21))
        CobrosRepo.Registrar(New Cobro With {.FacturaId = cobrada.Id, .Fecha = #2011-05-20#, .Importe = 200})

        Dim ids = Function(estado As String) CobrosRepo.ListarFacturas(estado, "deudor " & u, #2011-05-01#, #2011-05-31#).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray()
        ' PENDIENTE holds every unpaid invoice, overdue or not. VENCIDA holds only overdue ones,
        ' and COBRADA only paid ones.
        Assert.Equal({vencida.Id, aCobrar.Id}, ids("PENDIENTE"))
        Assert.Equal({vencida.Id}, ids("VENCIDA"))
        Assert.Equal({cobrada.Id}, ids("COBRADA"))
        Dim dt = CobrosRepo.ListarFacturas("TODAS", "deudor " & u, #2011-05-01#, #2011-05-31#)
        Assert.Equal({vencida.Id, aCobrar.Id, cobrada.Id}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
        Dim v = dt.Rows(0), p = dt.Rows(1), c = dt.Rows(2)
        Assert.Equal({"Vencida", "A cobrar", "Cobrada"}, {CStr(v("Estado")), CStr(p("Estado")), CStr(c("Estado"))})
        Assert.Equal("Factura C " & Numero(vencida), v("Comprobante"))
        Assert.Equal(GetType(Decimal), dt.Columns("Saldo").DataType)
        Assert.Equal(GetType(DateTime), dt.Columns("Vencimiento").DataType)
        Assert.Equal(100D, CDec(v("Notas de crédito")))
        Assert.Equal({900D, 500D, 0D}, {CDec(v("Saldo")), CDec(p("Saldo")), CDec(c("Saldo"))})
        ' With no due date, the day count starts at the invoice date.
        Assert.Equal((Date.Today - #2011-05-02#).Days, CInt(v("Días vencida")))
        ' An invoice that is not overdue has DBNull here, not zero.
        Assert.True(IsDBNull(p("Días vencida")))
        Assert.Equal(#2011-05-20#, CDate(c("Último cobro")))

        Dim despues = CobrosRepo.TotalesPendientes()
        ' Pendiente grows by 900 + 500 = 1400, while Vencido grows only by vencida's 900.
        Assert.Equal(1400D, despues.Pendiente - antes.Pendiente)
        Assert.Equal(900D, despues.Vencido - antes.Vencido)
        Assert.Equal(2, despues.CantPendientes - antes.CantPendientes)
        Assert.Equal(1, despues.CantVencidas - antes.CantVencidas)
    End Sub

    ''' <summary>
    ''' Registers a partial cobro into a new account and checks the receipt file's path and the text
    ''' inside it.
    ''' </summary>
    <Fact>
    Public Sub Cobranzas_RegistrarCobroYAbrirElRecibo()
        Dim u = Unico()
        ' Id 0 creates a new account. The detalle is padded with spaces and read back trimmed.
        CobrosRepo.GuardarCuenta(0, "Banco " & u, " CBU 0170 ", True)
        Dim cuentas = CobrosRepo.Cuentas()
        Assert.Equal(GetType(Boolean), cuentas.Columns("Activa").DataType)
        Dim cuenta = cuentas.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Nombre")) = "Banco " & u)
        Assert.Equal("CBU 0170", cuenta("Detalle"))

        Dim cli = NuevoCliente("Pagador " & u)
        Dim f = Insertar(New Factura With {.Fecha = #2011-06-01#, .TipoCbte = 11, .Estado = "Aprobada", .Cae = CaeNuevo()},
                         cli, Item("Abono", 1, 1000, 21))
        ' FormaPago is not set here, yet it reads back as TRANSFERENCIA.
        Dim id = CobrosRepo.Registrar(New Cobro With {.FacturaId = f.Id, .Fecha = #2011-06-10#, .Importe = 400,
                                                      .CuentaId = CInt(cuenta("Id")), .NumeroOperacion = "OP-" & u})
        Dim c = CobrosRepo.Obtener(id)
        Assert.Equal({"400", "TRANSFERENCIA", "Banco " & u, "OP-" & u}, {c.Importe.ToString("0"), c.FormaPago, c.CuentaNombre, c.NumeroOperacion})
        Assert.True(c.ReciboNumero > 0)
        Assert.False(c.Anulado)
        Assert.Null(c.Cuotas)
        ' 1000 − 400 = 600.
        Assert.Equal(600D, CobrosRepo.Saldo(f.Id))

        ' The receipt goes under CarpetaPdf, in Recibos and a yyyy-MM folder taken from the
        ' cobro's date. The file name holds the 8-digit receipt number and the client name.
        Dim ruta = CobranzaService.GenerarRecibo(id)
        Assert.Equal(Path.Combine(Configuracion.Cargar().CarpetaPdf, "Recibos", "2011-06", "Recibo_" & c.ReciboNumero.ToString("00000000") & "_Pagador " & u & ".pdf"), ruta)
        Dim texto = ReglasTests.ExtraerTexto(ruta)
        Assert.Contains("RECIBO", texto)
        Assert.Contains("Nº " & c.ReciboNumero.ToString("00000000"), texto)
        Assert.Contains("Pagador " & u, texto)
        ' The amount appears in words, with the cents as "00/100".
        Assert.Contains("Cuatrocientos con 00/100", texto)
        Assert.Contains("Pago parcial de Factura C " & Numero(f), texto)
        ' The receipt prints the 600 left to pay.
        Assert.Contains("$ 600,00", texto)
        Assert.Contains("Banco " & u, texto)
    End Sub

    ''' <summary>
    ''' Checks the list of cobros for one invoice, the "Pago total" versus "Pago parcial" text on
    ''' receipts, and what happens after an anulación.
    ''' </summary>
    <Fact>
    Public Sub Cobranzas_CobrosDeUnaFacturaReciboYAnulacion()
        Dim u = Unico()
        Dim cli = NuevoCliente("Cobros " & u)
        Dim f = Insertar(New Factura With {.Fecha = #2011-08-01#, .TipoCbte = 11, .Estado = "Aprobada"}, cli, Item("Abono", 1, 300, 21))
        ' Two cobros of 100 and 200 that together cancel the 300 invoice.
        Dim c1 = CobrosRepo.Registrar(New Cobro With {.FacturaId = f.Id, .Fecha = #2011-08-05#, .Importe = 100, .FormaPago = "EFECTIVO"})
        Dim c2 = CobrosRepo.Registrar(New Cobro With {.FacturaId = f.Id, .Fecha = #2011-08-09#, .Importe = 200, .FormaPago = "MERCADOPAGO"})
        ' Only c1 is marked as sent, so its row shows today's date and c2's row shows an empty
        ' string.
        CobrosRepo.MarcarReciboEnviado(c1)

        Dim dt = CobrosRepo.ListarDeFactura(f.Id)
        Assert.Equal({c1, c2}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
        Assert.Equal({"Efectivo", "Mercado Pago"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Forma de pago"))).ToArray())
        Assert.Equal({Date.Today.ToString("dd/MM/yyyy"), ""}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Confirmación enviada"))).ToArray())

        ' El que cancela dice "Pago total"; el recibo anterior, reimpreso, conserva su saldo.
        Dim total = ReglasTests.ExtraerTexto(CobranzaService.GenerarRecibo(c2))
        Assert.Contains("Pago total", total)
        Assert.Contains("La factura queda totalmente cancelada.", total)
        ' Reprinted after c2, c1's receipt still shows the saldo as it stood after c1 (200), not
        ' the current 0.
        Dim reimpreso = ReglasTests.ExtraerTexto(CobranzaService.GenerarRecibo(c1))
        Assert.Contains("Pago parcial", reimpreso)
        Assert.Contains("$ 200,00", reimpreso)

        ' After the anulación, the row shows ANULADO, the saldo returns to 200, and no receipt can
        ' be generated for it.
        CobrosRepo.Anular(c2)
        Assert.Equal("ANULADO", CStr(CobrosRepo.ListarDeFactura(f.Id).Rows(1)("Confirmación enviada")))
        Assert.Equal(200D, CobrosRepo.Saldo(f.Id))
        Dim ex = Assert.Throws(Of Exception)(Sub() CobranzaService.GenerarRecibo(c2))
        Assert.Equal("El cobro está anulado.", ex.Message)
    End Sub

    ''' <summary>
    ''' Checks the saldo with approved credit notes, the limits on a cobro's amount, receipt
    ''' numbering that skips annulled cobros, and the partial-payment display.
    ''' </summary>
    <Fact>
    Public Sub Cobranzas_SaldoConNotasDeCreditoLimitesNumeracionYPagoParcial()
        Dim u = Unico()
        Dim cli = NuevoCliente("Saldo " & u)
        Dim f = Insertar(New Factura With {.Fecha = #2011-07-01#, .TipoCbte = 11, .Estado = "Aprobada"}, cli, Item("Abono", 1, 1000, 21))
        Insertar(New Factura With {.Fecha = #2011-07-02#, .TipoCbte = 13, .Estado = "Aprobada", .FacturaAsociadaId = f.Id}, cli, Item("Abono", 1, 200, 21))
        Insertar(New Factura With {.Fecha = #2011-07-03#, .TipoCbte = 13, .Estado = "Rechazada", .FacturaAsociadaId = f.Id}, cli, Item("Abono", 1, 300, 21))
        ' Una nota de débito asociada no baja el saldo de la factura.
        Insertar(New Factura With {.Fecha = #2011-07-04#, .TipoCbte = 12, .Estado = "Aprobada", .FacturaAsociadaId = f.Id}, cli, Item("Recargo", 1, 150, 21))
        ' 1000 − 200 (approved credit note) = 800. The rejected 300 note and the 150 debit note
        ' are ignored.
        Assert.Equal(800D, CobrosRepo.Saldo(f.Id))

        ' Builds a cobro on f for a given amount, always on the same date.
        Dim cobro = Function(importe As Decimal) New Cobro With {.FacturaId = f.Id, .Fecha = #2011-07-10#, .Importe = importe}
        ' Zero is refused, and 800.01 exceeds the 800 saldo by one cent. The message shows both
        ' amounts with comma decimals.
        Assert.Equal("El importe tiene que ser mayor a cero.", Assert.Throws(Of Exception)(Sub() CobrosRepo.Registrar(cobro(0))).Message)
        Assert.StartsWith("El importe ($ 800,01) es mayor que el saldo de la factura ($ 800,00)",
                          Assert.Throws(Of Exception)(Sub() CobrosRepo.Registrar(cobro(800.01D))).Message)

        ' Números de recibo correlativos; uno anulado no se reutiliza.
        Dim n1 = CobrosRepo.Obtener(CobrosRepo.Registrar(cobro(300))).ReciboNumero
        Dim id2 = CobrosRepo.Registrar(cobro(100))
        Assert.Equal(n1 + 1, CobrosRepo.Obtener(id2).ReciboNumero)
        ' Annulling the 100 cobro brings the saldo back to 800 − 300 = 500.
        CobrosRepo.Anular(id2)
        Assert.Equal(500D, CobrosRepo.Saldo(f.Id))

        ' Vencida con un pago: se muestra como pago parcial. Se busca por número exacto.
        Dim fila = CobrosRepo.ListarFacturas("VENCIDA", CStr(f.Numero), #2011-07-01#, #2011-07-31#).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Pago parcial", fila("Estado"))
        Assert.Equal({200D, 300D, 500D}, {CDec(fila("Notas de crédito")), CDec(fila("Cobrado")), CDec(fila("Saldo"))})

        ' The next receipt is n1 + 2: number n1 + 1 belongs to the annulled cobro and is not given
        ' out again.
        Dim id3 = CobrosRepo.Registrar(cobro(500))
        Assert.Equal(n1 + 2, CobrosRepo.Obtener(id3).ReciboNumero)
        Assert.Equal(0D, CobrosRepo.Saldo(f.Id))
        Assert.Equal("Cobrada", CobrosRepo.ListarFacturas("COBRADA", CStr(f.Numero), #2011-07-01#, #2011-07-31#).Rows(0)("Estado"))
    End Sub

    ' ───────────────────────────── Tablero y listado ─────────────────────────────

    <Fact>
    Public Sub Tablero_MesesAniosResumenYMejoresClientes()
        Dim u = Unico()
        Dim a = NuevoCliente("Tablero A " & u), b = NuevoCliente("Tablero B " & u), c = NuevoCliente("Tablero C " & u)
        ' A's 1000 invoice and its 200 credit note in January, plus a rejected 9999 in March. B
        ' has 500 and 400 in March, and C has 50 in May.
        Dim a1 = Insertar(New Factura With {.Fecha = #2061-01-10#, .TipoCbte = 11, .Estado = "Aprobada"}, a, Item("Abono", 1, 1000, 21))
        Insertar(New Factura With {.Fecha = #2061-01-20#, .TipoCbte = 13, .Estado = "Aprobada", .FacturaAsociadaId = a1.Id}, a, Item("Abono", 1, 200, 21))
        Insertar(New Factura With {.Fecha = #2061-03-07#, .TipoCbte = 11, .Estado = "Rechazada"}, a, Item("Abono", 1, 9999, 21))
        Dim b1 = Insertar(New Factura With {.Fecha = #2061-03-05#, .TipoCbte = 11, .Estado = "Aprobada"}, b, Item("Abono", 1, 500, 21))
        Insertar(New Factura With {.Fecha = #2061-03-06#, .TipoCbte = 11, .Estado = "Aprobada"}, b, Item("Abono", 1, 400, 21))
        Insertar(New Factura With {.Fecha = #2061-05-15#, .TipoCbte = 11, .Estado = "Aprobada"}, c, Item("Abono", 1, 50, 21))
        FacturasRepo.MarcarEmailEnviado(b1.Id)

        ' January 1000 − 200 = 800. March 500 + 400 = 900, with the rejected invoice left out. May
        ' is 50.
        Assert.Equal({800D, 0D, 900D, 0D, 50D, 0D, 0D, 0D, 0D, 0D, 0D, 0D}, Estadisticas.PorMes(2061))
        ' PorAnio(2062, 3) covers the three years ending in 2062, with keys in ascending order.
        ' 2061 totals 800 + 900 + 50 = 1750.
        Dim anios = Estadisticas.PorAnio(2062, 3)
        Assert.Equal({2060, 2061, 2062}, anios.Keys.ToArray())
        Assert.Equal({0D, 1750D, 0D}, anios.Values.ToArray())

        Dim r = Estadisticas.ResumenEntre(#2061-01-01#, #2061-12-31#)
        Assert.Equal({1750D, 200D}, {r.Total, r.TotalNotasCredito})
        ' Four approved invoices, one credit note, and three distinct clients.
        Assert.Equal({4, 1, 3}, {r.Facturas, r.NotasCredito, r.Clientes})
        ' A month with no comprobantes returns zeros in every field.
        Dim vacio = Estadisticas.ResumenEntre(#2061-02-01#, #2061-02-28#)
        Assert.Equal({0D, 0D}, {vacio.Total, vacio.TotalNotasCredito})
        Assert.Equal({0, 0, 0}, {vacio.Facturas, vacio.NotasCredito, vacio.Clientes})
        ' b1 is the only comprobante marked as sent, and SinEnviar for the year reports 4.
        Assert.Equal(4, Estadisticas.SinEnviar(#2061-01-01#, #2061-12-31#))

        ' Limited to 2: B (two invoices, 900) ranks ahead of A (one invoice, 800 after its credit
        ' note), and C is dropped.
        Dim top = Estadisticas.TopClientes(#2061-01-01#, #2061-12-31#, 2)
        Assert.Equal({"Tablero B " & u, "Tablero A " & u}, top.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("Cliente"))).ToArray())
        Assert.Equal({2, 1}, top.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("Comprobantes"))).ToArray())
        Assert.Equal({900D, 800D}, top.Rows.Cast(Of DataRow).Select(Function(x) CDec(x("Total"))).ToArray())

        ' El gráfico se dibuja con una comparación vacía.
        Using grafico As New GraficoBarras With {.Size = New Size(400, 200)}, bmp As New Bitmap(400, 200)
            grafico.Cargar({"Ene"}, {100D}, {})
            grafico.DrawToBitmap(bmp, New Rectangle(0, 0, 400, 200))
        End Using
    End Sub

    ''' <summary>
    ''' Checks the accountant's listing by date range, with and without credit notes, the IVA totals
    ''' per alícuota, and the filter by emisor.
    ''' </summary>
    <Fact>
    Public Sub ListadoContador_PorFechasYCuitConOSinNotasEIvaPorAlicuota()
        Dim u = Unico()
        Try
            Dim e = NuevoEmisor("Estudio " & u)
            Dim ri = NuevoCliente("Contador RI " & u, condicionIva:=1)
            Dim cf = NuevoCliente("Contador CF " & u)
            ' fa has two alícuotas. nc is a credit note of 50 at 21% on fa. fc has no EmisorId but
            ' a CuitEmisor set directly. The rejected invoice must not appear.
            Dim fa = Insertar(New Factura With {.Fecha = #2071-04-05#, .TipoCbte = 1, .Estado = "Aprobada", .EmisorId = e.Id},
                              ri, Item("Abono", 1, 100.55D, 21), Item("Extra", 2, 50, 10.5D))
            Dim nc = Insertar(New Factura With {.Fecha = #2071-04-06#, .TipoCbte = 3, .Estado = "Aprobada", .EmisorId = e.Id,
                                               .FacturaAsociadaId = fa.Id}, ri, Item("Abono", 1, 50, 21))
            Dim fc = Insertar(New Factura With {.Fecha = #2071-04-07#, .TipoCbte = 11, .Estado = "Aprobada", .CuitEmisor = 20123456786},
                              cf, Item("Abono", 1, 300, 21))
            Insertar(New Factura With {.Fecha = #2071-04-08#, .TipoCbte = 1, .Estado = "Rechazada", .EmisorId = e.Id}, ri, Item("Abono", 1, 999, 21))

            ' Sin emisor primero; el CUIT sale del emisor o, si no hay, del comprobante.
            Dim filas = Estadisticas.Listado(#2071-04-01#, #2071-04-30#, True)
            ' fc comes first because it has no emisor, followed by fa and nc.
            Assert.Equal({fc.Numero, fa.Numero, nc.Numero}, filas.Select(Function(x) x.Numero).ToArray())
            Assert.Equal({20123456786L, e.Cuit, e.Cuit}, filas.Select(Function(x) x.CuitEmisor).ToArray())
            Assert.Equal({"", "Estudio " & u, "Estudio " & u}, filas.Select(Function(x) x.Emisor).ToArray())
            ' The credit note has factor −1, while its Total and Iva stay positive.
            Assert.Equal({1, 1, -1}, filas.Select(Function(x) x.Factor).ToArray())
            ' fa: 200.55 + 21.12 + 10.50 = 232.17. nc: 50 + 10.50 = 60.50. fc: 300, with Iva 0.
            Assert.Equal({300D, 232.17D, 60.5D}, filas.Select(Function(x) x.Total).ToArray())
            Assert.Equal({0D, 31.62D, 10.5D}, filas.Select(Function(x) x.Iva).ToArray())
            Assert.Equal("Nota de Crédito A", filas(2).Comprobante)
            Assert.Equal(Catalogos.FormatearCuit(ri.NroDoc), filas(2).Documento)
            ' With False, the credit note is left out.
            Assert.Equal({fc.Numero, fa.Numero}, Estadisticas.Listado(#2071-04-01#, #2071-04-30#, False).Select(Function(x) x.Numero).ToArray())

            ' IVA por alícuota, línea por línea (100,55 × 21 % = 21,1155 → 21,12); la factura C no entra.
            Dim conNc = Estadisticas.IvaPorAlicuota(#2071-04-01#, #2071-04-30#, True)
            ' Keys in ascending order. Each value is {neto, IVA}, with the credit note subtracted.
            Assert.Equal({10.5D, 21D}, conNc.Keys.ToArray())
            Assert.Equal({100D, 10.5D}, conNc(10.5D))
            ' 21%: 100.55 − 50 = 50.55 neto, and 21.12 − 10.50 = 10.62 IVA.
            Assert.Equal({50.55D, 10.62D}, conNc(21D))
            ' Without notes, only fa's 21% line remains.
            Assert.Equal({100.55D, 21.12D}, Estadisticas.IvaPorAlicuota(#2071-04-01#, #2071-04-30#, False)(21D))

            ' Un CUIT.
            Try
                ' FiltroEmisor is shared static state that Listado reads. It is reset in Finally
                ' so later listings see every emisor again.
                Estadisticas.FiltroEmisor = e.Id
                Assert.Equal({fa.Numero, nc.Numero}, Estadisticas.Listado(#2071-04-01#, #2071-04-30#, True).Select(Function(x) x.Numero).ToArray())
            Finally
                Estadisticas.FiltroEmisor = 0
            End Try
        Finally
            LiberarEmisores()
        End Try
    End Sub

    ''' <summary>
    ''' Generates the PDF and CSV listings for a full date range and for a single CUIT, checking
    ''' their text, totals and CSV layout.
    ''' </summary>
    <Fact>
    Public Sub ListadoContador_PdfYCsvDeUnRangoConNotaDeCreditoYDeUnCuit()
        Dim u = Unico()
        Dim carpeta = CarpetaTemporal()
        Try
            Dim e = NuevoEmisor("Estudio " & u)
            Dim ri = NuevoCliente("Listado RI " & u, condicionIva:=1)
            ' The semicolon in the name forces the CSV to quote that field.
            Dim cf = NuevoCliente("Pérez; Hijos " & u)
            Dim fa = Insertar(New Factura With {.Fecha = #2081-04-05#, .TipoCbte = 1, .Estado = "Aprobada", .EmisorId = e.Id, .Cae = CaeNuevo()},
                              ri, Item("Abono", 1, 100.55D, 21), Item("Extra", 2, 50, 10.5D))
            Dim nc = Insertar(New Factura With {.Fecha = #2081-04-06#, .TipoCbte = 3, .Estado = "Aprobada", .EmisorId = e.Id, .Cae = CaeNuevo(),
                                               .FacturaAsociadaId = fa.Id}, ri, Item("Abono", 1, 50, 21))
            Dim fc = Insertar(New Factura With {.Fecha = #2081-04-07#, .TipoCbte = 11, .Estado = "Aprobada", .Cae = CaeNuevo()},
                              cf, Item("Abono", 1, 300, 21))
            Dim emisorTxt = "Estudio " & u & " (" & Catalogos.FormatearCuit(e.Cuit) & ")"

            ' Todo el rango, con la nota de crédito restando.
            Dim pdf = Path.Combine(carpeta, "listado.pdf")
            ' The PDF text must show the labels and figures, including −60,50 for the credit note,
            ' 450,55 neto and 471,67 total.
            PdfListado.Generar(#2081-04-01#, #2081-04-30#, True, pdf)
            Dim texto = ReglasTests.ExtraerTexto(pdf)
            For Each esperado In {"Todos los emisores", "Con notas de crédito", "(sin emisor)", emisorTxt, "Nota de Crédito A",
                                  "-60,50", "3 comprobantes", "450,55", "471,67", "IVA por alícuota", "Neto 50,55", "IVA 10,62"}
                Assert.Contains(esperado, texto)
            Next

            Dim csv = Path.Combine(carpeta, "listado.csv")
            PdfListado.ExportarCsv(#2081-04-01#, #2081-04-30#, True, csv)
            ' The CSV must start with these three bytes, ahead of the header line.
            Assert.Equal({&HEF, &HBB, &HBF}, File.ReadAllBytes(csv).Take(3).Select(Function(x) CInt(x)).ToArray())
            ' Semicolon-separated with comma decimals, and the credit note's amounts are negative.
            ' Totals: neto 300 + 200,55 − 50 = 450,55; IVA 31,62 − 10,50 = 21,12; total 471,67.
            Assert.Equal({
                "Emisor;Fecha;Comprobante;Número;Cliente;CUIT / Doc.;Condición IVA;Neto;IVA;Total;CAE",
                ";07/04/2081;Factura C;" & Numero(fc) & ";""Pérez; Hijos " & u & """;" & Catalogos.FormatearCuit(cf.NroDoc) & ";Consumidor Final;300,00;0,00;300,00;" & fc.Cae,
                emisorTxt & ";05/04/2081;Factura A;" & Numero(fa) & ";Listado RI " & u & ";" & Catalogos.FormatearCuit(ri.NroDoc) & ";IVA Responsable Inscripto;200,55;31,62;232,17;" & fa.Cae,
                emisorTxt & ";06/04/2081;Nota de Crédito A;" & Numero(nc) & ";Listado RI " & u & ";" & Catalogos.FormatearCuit(ri.NroDoc) & ";IVA Responsable Inscripto;-50,00;-10,50;-60,50;" & nc.Cae,
                "Totales;;;;;;;450,55;21,12;471,67;"}, File.ReadAllLines(csv, Encoding.UTF8))

            ' Un CUIT: sólo sus comprobantes, y el filtro no queda puesto para el resto del programa.
            Dim pdfCuit = Path.Combine(carpeta, "cuit.pdf")
            ' Passing e.Id limits the listing to that emisor: 2 comprobantes, 232,17 − 60,50 =
            ' 171,67, and cf's invoice is absent.
            PdfListado.Generar(#2081-04-01#, #2081-04-30#, True, pdfCuit, e.Id)
            Dim textoCuit = ReglasTests.ExtraerTexto(pdfCuit)
            Assert.Contains("CUIT " & Catalogos.FormatearCuit(e.Cuit), textoCuit)
            Assert.Contains("2 comprobantes", textoCuit)
            Assert.Contains("171,67", textoCuit)
            Assert.DoesNotContain("Hijos " & u, textoCuit)
            Dim csvCuit = Path.Combine(carpeta, "cuit.csv")
            PdfListado.ExportarCsv(#2081-04-01#, #2081-04-30#, True, csvCuit, e.Id)
            Dim lineas = File.ReadAllLines(csvCuit, Encoding.UTF8)
            ' The header, two rows and the totals line make four lines. Neto 200,55 − 50 = 150,55.
            Assert.Equal(4, lineas.Length)
            Assert.Equal("Totales;;;;;;;150,55;21,12;171,67;", lineas(3))
            ' Passing an emisor to Generar and ExportarCsv leaves FiltroEmisor at 0 afterwards.
            Assert.Equal(0, Estadisticas.FiltroEmisor)
        Finally
            LiberarEmisores()
        End Try
    End Sub
End Class
