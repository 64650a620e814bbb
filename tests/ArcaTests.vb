' Tests de los servicios web de ARCA (WSAA, WSFE, padrón), del asistente de certificado y de los pasos de
' la emisión que siguen al chequeo de licencia, a través del código del programa y contra los stand-ins:
'   - stubs/ServidoresWeb sirviendo https://localhost:18443 (los hosts de ARCA de tests/App.config), con
'     su cert.pem agregado con cert-sync --user;
'   - stubs/SqlServer en localhost,11433 (la conexión de tests/App.config).
' Variables de entorno que pone el comando de tests:
'   SERVIDORESWEB_DLL    ruta absoluta de stubs/ServidoresWeb/bin/Debug/net10.0/ServidoresWeb.dll
'   SERVIDORESWEB_DATOS  carpeta de datos del stand-in web que está sirviendo (su CA firma el .crt)
Imports System.Diagnostics
Imports System.IO
Imports Xunit.Abstractions
Imports Xunit.Sdk

''' <summary>
''' La base de los tests que guardan en SQL Server, creada una sola vez (BaseDatosFixture) para todas las
''' clases de esta colección, que corren de a una: comparten los emisores (el plan Free admite uno activo).
''' </summary>
<CollectionDefinition("Base de datos")>
Public Class ColeccionBaseDatos
    Implements ICollectionFixture(Of BaseDatosFixture)
End Class

''' <summary>
''' Deja un emisor que está en el padrón del stand-in (Responsable Inscripto, punto de venta 7) con el
''' certificado que el usuario obtiene con el asistente: pedido (paso 1), el .crt que firma el "sitio de
''' ARCA" del stand-in (pasos 2-3) y la carga del .crt. Al final lo da de baja.
''' </summary>
Public Class ArcaFixture
    Implements IDisposable

    Public Const CuitEmisor As Long = 30712345671
    Public Const PuntoVenta As Integer = 7
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "arca_" & Guid.NewGuid().ToString("N"))
    ''' <summary>El .crt del primer pedido.</summary>
    Public ReadOnly RutaCrt As String

    Public Sub New()
        InstaladorBase.Verificar()
        ' Los tickets guardados por el programa son de la CA de otra carpeta del stand-in (LEEME.md).
        For Each ta In Directory.GetFiles(Afip.CarpetaDatos, "TA_*.xml")
            File.Delete(ta)
        Next
        Dim pedido = GeneradorCertificado.GenerarPedido(CuitEmisor, "SERVICIOS DEL SUR S.A.", "pruebas", Carpeta)
        RutaCrt = Firmar(pedido.RutaCsr)
        GeneradorCertificado.CargarCertificado(RutaCrt)
        Dim cfg = Configuracion.Cargar()
        cfg.Establecer("CondicionIvaEmisor", "RI")
        cfg.Establecer("PuntoVenta", PuntoVenta.ToString())
        cfg.Establecer("CarpetaPdf", Path.Combine(Carpeta, "pdf"))
        cfg.Guardar()
        FuentesPdf.Registrar()
    End Sub

    ''' <summary>El paso del sitio de ARCA: el comando "firmar" del stand-in convierte el .csr en .crt.</summary>
    Public Shared Function Firmar(rutaCsr As String) As String
        Dim dll = Environment.GetEnvironmentVariable("SERVIDORESWEB_DLL")
        Dim datos = Environment.GetEnvironmentVariable("SERVIDORESWEB_DATOS")
        If String.IsNullOrEmpty(dll) OrElse String.IsNullOrEmpty(datos) Then _
            Throw New Exception("Faltan las variables SERVIDORESWEB_DLL y SERVIDORESWEB_DATOS (ver el comentario de ArcaTests.vb).")
        Dim rutaCrt = Path.ChangeExtension(rutaCsr, ".crt")
        Dim psi As New ProcessStartInfo("dotnet", $"""{dll}"" firmar ""{rutaCsr}"" ""{rutaCrt}"" ""{datos}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            Dim salida = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("firmar terminó con " & p.ExitCode & ": " & salida)
        End Using
        Return rutaCrt
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim e = EmisoresRepo.PorCuit(CuitEmisor)
        If e IsNot Nothing AndAlso e.Activo Then EmisoresRepo.Baja(e.Id)
    End Sub
End Class

''' <summary>
''' WSAA da un solo ticket por certificado y servicio mientras esté vigente: el test del ticket nuevo
''' tiene que ser el primero en pedirlo, y los de WSAA van antes de que el test del asistente cambie el
''' certificado. Los demás van por nombre.
''' </summary>
Public Class WsaaPrimero
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As ITestCase)(casos As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return casos.OrderBy(Function(c) If(c.TestMethod.Method.Name = NameOf(ArcaTests.Wsaa_TicketNuevoYReusoDesdeLaCacheYDesdeSuArchivo), 0,
                                            If(c.TestMethod.Method.Name.StartsWith("Wsaa_"), 1, 2))).
                     ThenBy(Function(c) c.TestMethod.Method.Name)
    End Function
End Class

''' <summary>Otra sesión del programa (otro AppDomain: sin los tickets en memoria de esta).</summary>
Public Class OtraSesion
    Inherits MarshalByRefObject

    Public Function PedirTicket(servicio As String) As String
        Try
            Return "token " & Wsaa.ObtenerTicket(Configuracion.Cargar(), servicio).Token
        Catch ex As Exception
            Return "error " & ex.Message
        End Try
    End Function

    ''' <summary>"token ..." o "error mensaje" de ObtenerTicket en otra sesión, que se cierra al terminar.</summary>
    Public Shared Function Ticket(servicio As String) As String
        Dim asm = GetType(OtraSesion).Assembly
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(asm.Location),
                                              .ConfigurationFile = asm.Location & ".config"}
        Dim dominio = AppDomain.CreateDomain("sesion_" & Guid.NewGuid().ToString("N"), Nothing, setup)
        Try
            Return CType(dominio.CreateInstanceAndUnwrap(asm.FullName, GetType(OtraSesion).FullName), OtraSesion).PedirTicket(servicio)
        Finally
            AppDomain.Unload(dominio)
        End Try
    End Function
End Class

<Collection("Base de datos"), TestCaseOrderer("FacturadorArca.Tests.WsaaPrimero", "FacturadorArca.Tests")>
Public Class ArcaTests
    Implements IClassFixture(Of ArcaFixture)

    Private ReadOnly _arca As ArcaFixture

    ''' <summary>La base ya la creó BaseDatosFixture (la de la colección); ArcaFixture dejó el emisor con su certificado.</summary>
    Public Sub New(base As BaseDatosFixture, arca As ArcaFixture)
        _arca = arca
    End Sub

    ' ───────────────────────────── Ayudas ─────────────────────────────

    Private Shared Function Concepto(desc As String, precio As Decimal, Optional mensual As Boolean = True) As ClienteItem
        Return New ClienteItem With {.Descripcion = desc, .Cantidad = 1, .PrecioUnitario = precio, .AlicuotaIva = 21, .Mensual = mensual}
    End Function

    ''' <summary>Un cliente monotributista del padrón (recibe Factura A de un RI).</summary>
    Private Shared Function ClienteMonotributo() As Cliente
        Return New Cliente With {.RazonSocial = "PEREZ JUAN CARLOS", .TipoDoc = 80, .NroDoc = 20234567897, .CondicionIva = 6}
    End Function

    ''' <summary>Numera como FacturacionService (último autorizado + 1) y pide el CAE.</summary>
    Private Shared Function Emitir(w As Wsfe, f As Factura) As RespuestaCae
        f.Numero = w.UltimoAutorizado(f.PtoVta, f.TipoCbte) + 1
        Dim r = w.SolicitarCae(f)
        If r.Aprobado Then f.Cae = r.Cae : f.CaeVto = r.CaeVto : f.Estado = "Aprobada"
        Return r
    End Function

    ''' <summary>Nota de crédito parcial armada como FacturacionService.EmitirNotaCredito.</summary>
    Private Shared Function NotaCredito(orig As Factura, importe As Decimal) As Factura
        Dim f As New Factura With {.Fecha = Date.Today, .Periodo = orig.Periodo, .TipoCbte = Catalogos.TipoNotaCredito(orig.TipoCbte),
            .PtoVta = orig.PtoVta, .CuitEmisor = orig.CuitEmisor, .DocTipo = orig.DocTipo, .DocNro = orig.DocNro,
            .CondicionIvaReceptor = orig.CondicionIvaReceptor, .RazonSocial = orig.RazonSocial, .Concepto = orig.Concepto,
            .FchServDesde = orig.FchServDesde, .FchServHasta = orig.FchServHasta, .Asociada = orig}
        f.Items.Add(New FacturaItem With {.Descripcion = "Bonificación", .Cantidad = 1, .PrecioUnitario = importe, .AlicuotaIva = 21, .Subtotal = importe})
        f.CalcularTotales()
        Return f
    End Function

    ' ───────────────────────────── WSAA ─────────────────────────────

    <Fact>
    Public Sub Wsaa_TicketNuevoYReusoDesdeLaCacheYDesdeSuArchivo()
        Dim antes = Date.Now
        Dim ta = Wsaa.ObtenerTicket(Configuracion.Cargar(), "wsfe")
        Assert.False(String.IsNullOrEmpty(ta.Token))
        Assert.False(String.IsNullOrEmpty(ta.Sign))
        Assert.InRange(ta.Expiracion, antes.AddHours(12).AddMinutes(-1), Date.Now.AddHours(12).AddMinutes(1))
        Dim archivo = Directory.GetFiles(Afip.CarpetaDatos, "TA_wsfe_prod_*.xml").Single()
        Assert.Equal(ta.Token, TicketAcceso.DesdeXml(File.ReadAllText(archivo)).Token)

        ' En esta sesión, el mismo ticket de la memoria.
        Assert.Same(ta, Wsaa.ObtenerTicket(Configuracion.Cargar(), "wsfe"))
        ' Otra sesión lo lee del archivo (WSAA no daría otro mientras éste esté vigente).
        Assert.Equal("token " & ta.Token, OtraSesion.Ticket("wsfe"))
    End Sub

    <Fact>
    Public Sub Wsaa_SinCertificadoYTicketVigenteQueEstaPcNoTiene()
        Dim sinCert As New Configuracion()
        sinCert.Establecer("CuitEmisor", "20123456786")
        Assert.Equal("El emisor 20123456786 no tiene certificado de ARCA configurado.",
                     Assert.Throws(Of Exception)(Sub() Wsaa.ObtenerTicket(sinCert, "wsfe")).Message)

        ' Sin el archivo guardado, otra sesión pide un ticket nuevo y WSAA contesta que ya hay uno vigente.
        Wsaa.ObtenerTicket(Configuracion.Cargar(), "wsfe")
        Dim archivo = Directory.GetFiles(Afip.CarpetaDatos, "TA_wsfe_prod_*.xml").Single()
        Dim guardado = File.ReadAllText(archivo)
        File.Delete(archivo)
        Try
            Dim r = OtraSesion.Ticket("wsfe")
            Assert.StartsWith("error ARCA indica que ya existe un ticket de acceso vigente que esta PC no tiene guardado", r)
            Assert.Contains("El CEE ya posee un TA valido para el acceso al WSN solicitado", r)
        Finally
            File.WriteAllText(archivo, guardado)
        End Try
    End Sub

    ' ───────────────────────────── WSFE ─────────────────────────────

    <Fact>
    Public Sub Wsfe_DummyYUltimoAutorizado()
        Dim w As New Wsfe(Configuracion.Cargar())
        Assert.Equal("AppServer=OK  DbServer=OK  AuthServer=OK", w.Dummy())
        Dim f = New FacturacionService(Configuracion.Cargar()).ArmarFactura(ClienteMonotributo(), New List(Of ClienteItem) From {Concepto("Abono", 100)}, Date.Today)
        Dim ultimo = w.UltimoAutorizado(ArcaFixture.PuntoVenta, 1)
        Assert.True(Emitir(w, f).Aprobado)
        Assert.Equal(ultimo + 1, w.UltimoAutorizado(ArcaFixture.PuntoVenta, 1))
    End Sub

    <Fact>
    Public Sub Wsfe_SolicitarCaeAprobadoParaAByCYNotaDeCredito()
        Dim cfg = Configuracion.Cargar()
        Dim w As New Wsfe(cfg)
        Dim svc As New FacturacionService(cfg)
        Dim items As New List(Of ClienteItem) From {Concepto("Abono", 1000), Concepto("Soporte", 250.5D)}

        Dim a = svc.ArmarFactura(ClienteMonotributo(), items, Date.Today)
        Dim consumidor As New Cliente With {.RazonSocial = "Consumidor final", .TipoDoc = 99, .NroDoc = 0, .CondicionIva = 5}
        Dim b = svc.ArmarFactura(consumidor, items, Date.Today)
        ' El mismo CUIT como monotributista emite Factura C, sin IVA.
        Dim mono = Configuracion.Cargar()
        mono.Establecer("CondicionIvaEmisor", "MONO")
        Dim c = New FacturacionService(mono).ArmarFactura(ClienteMonotributo(), items, Date.Today)
        Assert.Equal({1, 6, 11}, {a.TipoCbte, b.TipoCbte, c.TipoCbte})
        Assert.Equal({1513.11D, 1513.11D, 1250.5D}, {a.Total, b.Total, c.Total})

        For Each f In {a, b, c}
            Dim r = Emitir(w, f)
            Assert.True(r.Aprobado, f.TipoCbte & ": " & r.Mensaje)
            Assert.Matches("^\d{14}$", r.Cae)
            Assert.Equal(Date.Today.AddDays(10), r.CaeVto.Value)
            Assert.Equal("", r.Mensaje)
        Next

        Dim nc = NotaCredito(a, 100)
        Dim rnc = Emitir(w, nc)
        Assert.True(rnc.Aprobado, rnc.Mensaje)
        Assert.Equal(3, nc.TipoCbte)
        Assert.Matches("^\d{14}$", rnc.Cae)
        Assert.Equal("", rnc.Mensaje)
    End Sub

    <Fact>
    Public Sub Wsfe_SolicitarCaeRechazadoConSuMensaje()
        Dim w As New Wsfe(Configuracion.Cargar())
        Dim f = New FacturacionService(Configuracion.Cargar()).ArmarFactura(ClienteMonotributo(), New List(Of ClienteItem) From {Concepto("Abono", 100)}, Date.Today)

        ' Un número salteado: el detalle vuelve con Resultado R y la observación de ARCA.
        f.Numero = w.UltimoAutorizado(f.PtoVta, f.TipoCbte) + 2
        Dim r = w.SolicitarCae(f)
        Assert.False(r.Aprobado)
        Assert.Equal("", r.Cae)
        Assert.Equal("Obs: 10016: El numero o fecha del comprobante no se corresponde con el proximo a autorizar. Consultar metodo FECompUltimoAutorizado.", r.Mensaje)

        ' Un error de cabecera no trae detalle: el mensaje es el error.
        f.PtoVta = 0
        f.Numero = 1
        r = w.SolicitarCae(f)
        Assert.False(r.Aprobado)
        Assert.Equal("Error: 10004: Campo <PtoVta> debe estar comprendido entre 1 y 99998.", r.Mensaje)
    End Sub

    <Fact>
    Public Sub Wsfe_ConsultarComprobanteYFechaComprobante()
        Dim w As New Wsfe(Configuracion.Cargar())
        Dim f = New FacturacionService(Configuracion.Cargar()).ArmarFactura(ClienteMonotributo(), New List(Of ClienteItem) From {Concepto("Abono", 100)}, Date.Today)
        Assert.True(Emitir(w, f).Aprobado)

        Dim c = w.ConsultarComprobante(f.PtoVta, f.TipoCbte, f.Numero)
        Assert.True(c.Aprobado)
        Assert.Equal(f.Cae, c.Cae)
        Assert.Equal(f.CaeVto, c.CaeVto)
        Assert.Equal("Recuperado mediante FECompConsultar", c.Mensaje)
        Assert.Equal(CType(Date.Today, Date?), w.FechaComprobante(f.PtoVta, f.TipoCbte, f.Numero))
    End Sub

    <Fact>
    Public Sub Wsfe_ErroresDeArcaEnUltimoAutorizadoYComprobanteInexistente()
        Dim w As New Wsfe(Configuracion.Cargar())
        Assert.Equal("ARCA (último comprobante autorizado): 10004: Campo <PtoVta> debe estar comprendido entre 1 y 99998.",
                     Assert.Throws(Of Exception)(Sub() w.UltimoAutorizado(0, 1)).Message)
        Dim siguiente = w.UltimoAutorizado(ArcaFixture.PuntoVenta, 6) + 1
        Assert.Null(w.ConsultarComprobante(ArcaFixture.PuntoVenta, 6, siguiente))
        Assert.Null(w.FechaComprobante(ArcaFixture.PuntoVenta, 6, siguiente))
    End Sub

    ' ───────────────────────────── Padrón ─────────────────────────────

    <Fact>
    Public Sub Padron_ResponsableInscripto()
        Dim d = New Padron(Configuracion.Cargar()).Consultar(30712345671)
        Assert.Equal("SERVICIOS DEL SUR S.A.", d.RazonSocial)
        Assert.Equal("AV COLON 1234", d.Domicilio)
        Assert.Equal("CORDOBA (CP 5000)", d.Localidad)
        Assert.Equal(1, d.CondicionIva)
        Assert.Equal("ACTIVO", d.EstadoClave)
        Assert.Equal("", d.Avisos)
    End Sub

    <Fact>
    Public Sub Padron_MonotributistaPersonaFisicaYExentoSinLocalidad()
        Dim p As New Padron(Configuracion.Cargar())
        Dim m = p.Consultar(20234567897)
        Assert.Equal("PEREZ JUAN CARLOS", m.RazonSocial)
        Assert.Equal("GODOY CRUZ, MENDOZA (CP 5501)", m.Localidad)
        Assert.Equal(6, m.CondicionIva)
        Dim e = p.Consultar(30500012346)
        Assert.Equal("CIUDAD AUTONOMA BUENOS AIRES (CP 1424)", e.Localidad)
        Assert.Equal(4, e.CondicionIva)
    End Sub

    <Fact>
    Public Sub Padron_CuitDesconocidoEInvalido()
        Dim p As New Padron(Configuracion.Cargar())
        Assert.Equal("ARCA no tiene registrado el CUIT 20-12345678-6.", Assert.Throws(Of Exception)(Sub() p.Consultar(20123456786)).Message)
        Assert.Equal("El CUIT no es válido.", Assert.Throws(Of Exception)(Sub() p.Consultar(20123456785)).Message)
    End Sub

    ' ───────────────────────────── Asistente del certificado ─────────────────────────────

    <Fact>
    Public Sub Certificado_PedidoYCargaDelCrtDeArca()
        Dim carpeta = Path.Combine(_arca.Carpeta, BaseDatosTests.Unico())
        Dim pedido = GeneradorCertificado.GenerarPedido(ArcaFixture.CuitEmisor, "SERVICIOS DEL SUR S.A.", " pruebas ", carpeta)
        Assert.Equal(Path.Combine(carpeta, "pelbenia_30712345671_pruebas.csr"), pedido.RutaCsr)
        Assert.StartsWith("-----BEGIN RSA PRIVATE KEY-----", File.ReadAllText(pedido.RutaClave))
        Assert.True(GeneradorCertificado.HayPedidoPendiente)

        Dim cert = GeneradorCertificado.CargarCertificado(ArcaFixture.Firmar(pedido.RutaCsr))
        Assert.True(cert.HasPrivateKey)
        Assert.Contains("CUIT 30712345671", cert.Subject)
        Assert.False(GeneradorCertificado.HayPedidoPendiente)
        Dim cfg = Configuracion.Cargar()
        Assert.Equal(Path.Combine(GeneradorCertificado.CarpetaCertificados, "pelbenia_30712345671_" & cert.NotAfter.ToString("yyyyMMdd") & ".pfx"), cfg.CertificadoPath)
        Dim pfx As New Security.Cryptography.X509Certificates.X509Certificate2(cfg.CertificadoPath, cfg.CertificadoPassword)
        Assert.True(pfx.HasPrivateKey)
        Assert.Equal(cert.Thumbprint, pfx.Thumbprint)
        Assert.Equal(ArcaFixture.CuitEmisor, cfg.CuitEmisor)
    End Sub

    <Fact>
    Public Sub Certificado_DatosInvalidosArchivoQueNoEsCertificadoYCrtDeOtraClave()
        Dim carpeta = Path.Combine(_arca.Carpeta, BaseDatosTests.Unico())
        Dim pedir = Function(cuit As Long, empresa As String, aliasCert As String) Assert.Throws(Of Exception)(
            Sub() GeneradorCertificado.GenerarPedido(cuit, empresa, aliasCert, carpeta)).Message
        Assert.Equal("El CUIT no es válido.", pedir(30712345670, "SERVICIOS DEL SUR S.A.", "pruebas"))
        Assert.Equal("Ingresá la razón social.", pedir(ArcaFixture.CuitEmisor, " ", "pruebas"))
        Assert.StartsWith("El alias tiene que tener entre 3 y 30 letras o números", pedir(ArcaFixture.CuitEmisor, "SERVICIOS DEL SUR S.A.", "con espacio"))

        ' Un pedido nuevo (otra clave): ni un archivo cualquiera ni el .crt del pedido anterior sirven.
        Dim pedido = GeneradorCertificado.GenerarPedido(ArcaFixture.CuitEmisor, "SERVICIOS DEL SUR S.A.", "otraclave", carpeta)
        Dim certAntes = Configuracion.Cargar().CertificadoPath
        Assert.StartsWith("El archivo no es un certificado válido.",
                          Assert.Throws(Of Exception)(Function() GeneradorCertificado.CargarCertificado(pedido.RutaCsr)).Message)
        Assert.StartsWith("Este certificado no corresponde al pedido generado en PelbeNia.",
                          Assert.Throws(Of Exception)(Function() GeneradorCertificado.CargarCertificado(_arca.RutaCrt)).Message)
        Assert.True(GeneradorCertificado.HayPedidoPendiente)
        Assert.Equal(certAntes, Configuracion.Cargar().CertificadoPath)
    End Sub

    ' ───────────────────────────── Emisión (detrás del chequeo de licencia) ─────────────────────────────

    ''' <summary>
    ''' FacturacionService.FacturarCliente llega a ARCA por Autorizar (privado), que empieza con
    ''' Licencia.VerificarCupo; los pasos que siguen al chequeo se llaman acá en el mismo orden.
    ''' </summary>
    <Fact>
    Public Sub Emision_ArmaValidaNumeraInsertaAutorizaGuardaAvanzaBorraEventualesYHacePdf()
        Dim u = BaseDatosTests.Unico()
        Dim cli As New Cliente With {.RazonSocial = "Emisión " & u, .TipoDoc = 80, .NroDoc = BaseDatosTests.CuitNuevo(), .CondicionIva = 1, .Email = "e@ejemplo.com"}
        ClientesRepo.Guardar(cli)
        For Each it In {Concepto("Abono mensual", 1000), Concepto("Instalación", 500, mensual:=False)}
            it.ClienteId = cli.Id
            ItemsRepo.Guardar(it)
        Next
        Dim cfg = Configuracion.Cargar()
        Dim svc As New FacturacionService(cfg)
        Dim w As New Wsfe(cfg)

        cli = ClientesRepo.Obtener(cli.Id)
        Dim f = svc.ArmarFactura(cli, ItemsRepo.Listar(cli.Id), Date.Today)
        Assert.Equal("", svc.Validar(f))
        Assert.Equal({1D, 1815D}, {CDec(f.TipoCbte), f.Total})

        Dim ultimo = w.UltimoAutorizado(f.PtoVta, f.TipoCbte)
        f.Numero = ultimo + 1
        f.Estado = "Pendiente"
        FacturasRepo.Insertar(f)
        Assert.Equal("Pendiente", FacturasRepo.Obtener(f.Id).Estado)
        Dim resp = w.SolicitarCae(f)
        Assert.True(resp.Aprobado, resp.Mensaje)
        f.Mensaje = resp.Mensaje : f.Estado = "Aprobada" : f.Cae = resp.Cae : f.CaeVto = resp.CaeVto
        FacturasRepo.ActualizarResultado(f)
        Dim prox = Cliente.SiguientePeriodo(f.FchServDesde.Value, f.FchServHasta.Value, cli.Frecuencia)
        ClientesRepo.ActualizarProximoPeriodo(cli.Id, prox(0), prox(1))
        ItemsRepo.EliminarFacturados(f.Items.Where(Function(i) Not i.Mensual AndAlso i.ItemOrigenId.HasValue).Select(Function(i) i.ItemOrigenId.Value))
        f.RutaPdf = svc.GenerarPdf(f)
        FacturasRepo.ActualizarRutaPdf(f.Id, f.RutaPdf)

        Dim guardada = FacturasRepo.Obtener(f.Id)
        Assert.Equal({"Aprobada", resp.Cae, f.RutaPdf}, {guardada.Estado, guardada.Cae, guardada.RutaPdf})
        Assert.Equal(ultimo + 1, guardada.Numero)
        Assert.Equal(resp.CaeVto, guardada.CaeVto)
        Assert.Equal(ultimo + 1, w.UltimoAutorizado(f.PtoVta, f.TipoCbte))
        Dim mes As New Date(Date.Today.Year, Date.Today.Month, 1)
        cli = ClientesRepo.Obtener(cli.Id)
        Assert.Equal({mes.AddMonths(1), mes.AddMonths(2).AddDays(-1)}, {cli.ProximoDesde.Value, cli.ProximoHasta.Value})
        Assert.Equal({"Abono mensual"}, ItemsRepo.Listar(cli.Id).Select(Function(i) i.Descripcion).ToArray())
        Dim texto = ReglasTests.ExtraerTexto(f.RutaPdf)
        Assert.Contains(resp.Cae, texto)
        Assert.Contains("Emisión " & u, texto)
        Assert.Contains("1.815,00", texto)
    End Sub

    <Fact>
    Public Sub Emision_ValidarFrenaAntesDeArca()
        Dim svc As New FacturacionService(Configuracion.Cargar())
        Dim armar = Function(c As Cliente, items As ClienteItem()) svc.ArmarFactura(c, items.ToList(), Date.Today)
        Dim ri = Function(nro As Long) New Cliente With {.RazonSocial = "RI", .TipoDoc = 80, .NroDoc = nro, .CondicionIva = 1}
        Dim abono = Concepto("Abono", 100)

        Assert.Equal("El cliente no tiene conceptos para facturar.", svc.Validar(armar(ri(20234567897), New ClienteItem() {})))
        Assert.Equal("El total debe ser mayor a cero.", svc.Validar(armar(ri(20234567897), {Concepto("Nada", 0)})))
        Assert.Equal("Para Factura A el cliente debe tener CUIT.", svc.Validar(armar(New Cliente With {.TipoDoc = 96, .NroDoc = 12345678, .CondicionIva = 1}, {abono})))
        Assert.Equal("CUIT del cliente inválido.", svc.Validar(armar(ri(20234567890), {abono})))
        Assert.Equal("Falta el número de documento del cliente.", svc.Validar(armar(New Cliente With {.TipoDoc = 96, .NroDoc = 0, .CondicionIva = 5}, {abono})))
        Dim alReves = ri(20234567897)
        alReves.ProximoDesde = Date.Today : alReves.ProximoHasta = Date.Today.AddDays(-1)
        Assert.Equal("El período del cliente es inválido (hasta < desde).", svc.Validar(armar(alReves, {abono})))
    End Sub
End Class
