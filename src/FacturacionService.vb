Imports System.IO

''' <summary>
''' Outcome of one invoicing or credit-note attempt. Estado is one of "Error", "Omitida", "Aprobada"
''' or "Rechazada"; Cae stays empty unless approved.
''' </summary>
Public Class ResultadoFactura
    Public Property ClienteId As Integer
    Public Property Cliente As String = ""
    Public Property FacturaId As Integer
    Public Property Comprobante As String = ""
    Public Property Total As Decimal
    Public Property Cae As String = ""
    Public Property Estado As String = ""
    Public Property Mensaje As String = ""
End Class

''' <summary>
''' Builds, validates, authorizes and prints invoices and credit notes, with one configuration and
''' ARCA client per emitter/fantasy pair.
''' </summary>
Public Class FacturacionService

    Private ReadOnly _cfg As Configuracion
    Private ReadOnly _contextos As New Dictionary(Of String, Tuple(Of Configuracion, Wsfe))

    Public Sub New(cfg As Configuracion)
        _cfg = cfg
    End Sub

    ' Config + cliente ARCA del emisor/fantasía indicado, cacheados por par.
    ' Con 0/0 devuelve el contexto por defecto (el del form pre-cargado).
    Private Function Contexto(emisorId As Integer, fantasiaId As Integer) As Tuple(Of Configuracion, Wsfe)
        ' The separator keeps pairs such as 1|23 and 12|3 apart. Entries are never evicted, so
        ' configuration changes are seen only by a new service instance.
        Dim key = emisorId & "|" & fantasiaId
        Dim info As Tuple(Of Configuracion, Wsfe) = Nothing
        If Not _contextos.TryGetValue(key, info) Then
            Dim cfg As Configuracion
            If emisorId = 0 AndAlso fantasiaId = 0 Then
                cfg = _cfg
            Else
                cfg = Configuracion.ParaEmisor(emisorId, fantasiaId)
            End If
            info = Tuple.Create(cfg, New Wsfe(cfg))
            _contextos(key) = info
        End If
        Return info
    End Function

    Private Function CfgDe(f As Factura) As Configuracion
        Return Contexto(f.EmisorId, f.FantasiaId).Item1
    End Function

    ' Arma la factura (no la persiste). Punto único de cálculo.
    Public Function ArmarFactura(c As Cliente, items As List(Of ClienteItem), fecha As Date) As Factura
        ' Point of sale and CUIT come from the client's emitter context, not from the constructor
        ' configuration.
        Dim cfgE = Contexto(c.EmisorId, c.FantasiaId).Item1
        Dim per = c.PeriodoAFacturar(fecha)
        Dim f As New Factura With {
            .ClienteId = c.Id,
            .Fecha = fecha.Date,
            .Periodo = per(0).ToString("yyyyMM"),
            .TipoCbte = Catalogos.TipoFactura(cfgE.CondicionIvaEmisor, c.CondicionIva),
            .PtoVta = cfgE.PuntoVenta,
            .EmisorId = c.EmisorId,
            .FantasiaId = c.FantasiaId,
            .CuitEmisor = cfgE.CuitEmisor,
            .DocTipo = c.TipoDoc,
            .DocNro = If(c.TipoDoc = 99, 0L, c.NroDoc),
            .CondicionIvaReceptor = c.CondicionIva,
            .RazonSocial = c.RazonSocial,
            .Domicilio = c.DomicilioCompleto,
            .Email = c.Email,
            .Concepto = _cfg.Concepto,
            .FchServDesde = per(0),
            .FchServHasta = per(1),
            .FchVtoPago = fecha.Date.AddDays(_cfg.DiasVtoPago)
        }
        ' Consumidor final: DocTipo=99 pide DocNro=0 aunque el CUIT del cliente esté cargado.
        For Each it In items
            f.Items.Add(New FacturaItem With {
                .Descripcion = it.Descripcion,
                .Cantidad = it.Cantidad,
                .PrecioUnitario = it.PrecioUnitario,
                .AlicuotaIva = If(f.Letra = "C", 0D, it.AlicuotaIva),
                .Subtotal = it.Subtotal,
                .ItemOrigenId = it.Id,
                .Mensual = it.Mensual
            })
        Next
        ' Runs after every item is added; Validar and the result rely on Total.
        f.CalcularTotales()
        Return f
    End Function

    ' Validaciones previas a pedir CAE. A mano esto pegaba en ARCA con
    ' errores crípticos; acá se frenan antes, con el motivo claro.
    Public Function Validar(f As Factura) As String
        ' Returns the first failing reason in this order, or "" when the invoice can be sent.
        If f.Items.Count = 0 Then Return "El cliente no tiene conceptos para facturar."
        If f.Total <= 0 Then Return "El total debe ser mayor a cero."
        If f.Letra = "A" AndAlso f.DocTipo <> 80 Then Return "Para Factura A el cliente debe tener CUIT."
        If f.DocTipo = 80 AndAlso Not Catalogos.CuitValido(f.DocNro) Then Return "CUIT del cliente inválido."
        If f.DocTipo <> 99 AndAlso f.DocNro = 0 Then Return "Falta el número de documento del cliente."
        If f.FchServHasta.Value < f.FchServDesde.Value Then Return "El período del cliente es inválido (hasta < desde)."
        Return ""
    End Function

    ' Factura a un cliente: arma, valida, pide CAE y genera el PDF.
    Public Function FacturarCliente(clienteId As Integer, fecha As Date) As ResultadoFactura
        Dim cli = ClientesRepo.Obtener(clienteId)
        ' "?" names the client in the result when the id does not exist.
        Dim r As New ResultadoFactura With {.ClienteId = clienteId, .Cliente = If(cli Is Nothing, "?", cli.RazonSocial)}
        If cli Is Nothing Then
            r.Estado = "Error" : r.Mensaje = "Cliente inexistente" : Return r
        End If

        Dim items = ItemsRepo.Listar(clienteId)
        Dim f = ArmarFactura(cli, items, fecha)
        r.Total = f.Total

        Dim motivo = Validar(f)
        If motivo <> "" Then
            r.Estado = "Omitida" : r.Mensaje = motivo : Return r
        End If

        ' On error or rejection the period is not advanced, items are kept and no PDF is made, so
        ' the next run tries this client again.
        If Not Autorizar(f, r) Then Return r

        ' Aprobada: el período avanza para que la próxima corrida no lo repita.
        Dim prox = Cliente.SiguientePeriodo(f.FchServDesde.Value, f.FchServHasta.Value, cli.Frecuencia)
        ClientesRepo.ActualizarProximoPeriodo(cli.Id, prox(0), prox(1))
        ' Un ítem planificado queda consumido al facturarse: se borra para que
        ' la próxima corrida no lo vuelva a cobrar. Los eventuales sí persisten.
        ItemsRepo.EliminarFacturados(f.Items.Where(Function(i) Not i.Mensual AndAlso i.ItemOrigenId.HasValue).
                                     Select(Function(i) i.ItemOrigenId.Value))

        ' A PDF failure does not undo the approval; it only adds to the message.
        GenerarPdfSeguro(f, r)
        Return r
    End Function

    ' Nota de crédito parcial sobre una factura aprobada.
    Public Function EmitirNotaCredito(facturaId As Integer, items As List(Of FacturaItem),
                                      fecha As Date, observaciones As String) As ResultadoFactura
        Dim orig = FacturasRepo.Obtener(facturaId)
        If orig Is Nothing Then Throw New Exception("Factura inexistente.")
        If orig.Estado <> "Aprobada" Then Throw New Exception("Solo se pueden acreditar facturas aprobadas.")
        If orig.EsNotaCredito Then Throw New Exception("No se puede hacer una nota de crédito de otra nota de crédito.")
        ' Only the date part is compared, so a same-day note passes.
        If fecha.Date < orig.Fecha.Date Then
            Throw New Exception("La fecha de la nota de crédito no puede ser anterior a la de la factura.")
        End If

        ' La NC reemite el mismo tipo de comprobante (A/B/C) que la original,
        ' con el punto de venta del emisor en la fantasía vigente.
        Dim f As New Factura With {
            .ClienteId = orig.ClienteId,
            .Fecha = fecha.Date,
            .Periodo = orig.Periodo,
            .TipoCbte = Catalogos.TipoNotaCredito(orig.TipoCbte),
            .PtoVta = Contexto(orig.EmisorId, orig.FantasiaId).Item1.PuntoVenta,
            .EmisorId = orig.EmisorId,
            .FantasiaId = orig.FantasiaId,
            .CuitEmisor = Contexto(orig.EmisorId, orig.FantasiaId).Item1.CuitEmisor,
            .DocTipo = orig.DocTipo,
            .DocNro = orig.DocNro,
            .CondicionIvaReceptor = orig.CondicionIvaReceptor,
            .RazonSocial = orig.RazonSocial,
            .Domicilio = orig.Domicilio,
            .Email = orig.Email,
            .Concepto = orig.Concepto,
            .FchServDesde = orig.FchServDesde,
            .FchServHasta = orig.FchServHasta,
            .FacturaAsociadaId = orig.Id,
            .Asociada = orig,
            .Observaciones = If(observaciones, "").Trim()
        }
        ' Mail vigente del cliente si lo conocemos.
        Dim cli = ClientesRepo.Obtener(orig.ClienteId)
        ' An empty current email keeps the one copied from the original invoice.
        If cli IsNot Nothing AndAlso cli.Email <> "" Then f.Email = cli.Email

        For Each it In items
            f.Items.Add(New FacturaItem With {
                .Descripcion = it.Descripcion,
                .Cantidad = it.Cantidad,
                .PrecioUnitario = it.PrecioUnitario,
                .AlicuotaIva = If(f.Letra = "C", 0D, it.AlicuotaIva),
                .Subtotal = Math.Round(it.Cantidad * it.PrecioUnitario, 2, MidpointRounding.AwayFromZero),
                .Mensual = False
            })
        Next
        f.CalcularTotales()

        ' Also rejects an empty item list, whose total would be zero.
        If f.Items.Count = 0 OrElse f.Total <= 0 Then
            Throw New Exception("La nota de crédito debe tener importe mayor a cero.")
        End If

        ' No se puede acreditar más que lo que queda de la factura sin
        ' acreditar: las notas de crédito previas (salvo las rechazadas por
        ' ARCA) descuentan saldo. Margen de menos de un centavo por redondeos.
        Dim saldo = orig.Total - FacturasRepo.TotalAcreditado(orig.Id)
        ' With saldo 1000.00, a note of 1000.009 passes and one of 1000.01 is rejected.
        If f.Total > saldo + 0.009D Then
            Throw New Exception("El importe de la nota de crédito (" & Ui.Moneda(f.Total) &
                                ") supera el saldo sin acreditar de la factura (" & Ui.Moneda(saldo) & ").")
        End If

        Dim r As New ResultadoFactura With {.ClienteId = orig.ClienteId, .Cliente = orig.RazonSocial,
                                            .Total = f.Total}
        ' A PDF is generated only for an approved note.
        If Autorizar(f, r) Then GenerarPdfSeguro(f, r)
        Return r
    End Function

    ' Licencia -> número -> CAE; ante caída de red del response, reconsulta
    ' a ARCA antes de rendirse. Persiste el resultado. True si aprobada.
    Private Function Autorizar(f As Factura, res As ResultadoFactura) As Boolean
        Dim ctx = Contexto(f.EmisorId, f.FantasiaId)
        Dim servicio = ctx.Item2
        ' Cupo del plan validado antes de consumir numeración.
        Licencia.VerificarCupo(ctx.Item1)
        ' The number comes from ARCA's last authorized voucher for this point of sale and type,
        ' not from the local database.
        f.Numero = servicio.UltimoAutorizado(f.PtoVta, f.TipoCbte) + 1L
        res.Comprobante = Catalogos.NombreComprobante(f.TipoCbte) & " " & f.NumeroFormateado
        f.Estado = "Pendiente"
        ' Saved as Pendiente before the request so an Id exists and a failed call still leaves a
        ' record.
        FacturasRepo.Insertar(f)
        res.FacturaId = f.Id

        Dim respuesta As RespuestaCae = Nothing
        Try
            respuesta = servicio.SolicitarCae(f)
        Catch ex As Exception
            Try
                ' The request may have reached ARCA even though the response was lost. Only an
                ' approved voucher under this same number is taken as the answer.
                Dim existente = servicio.ConsultarComprobante(f.PtoVta, f.TipoCbte, f.Numero)
                If existente IsNot Nothing AndAlso existente.Aprobado Then respuesta = existente
            Catch
            End Try
            ' A failed follow-up query is ignored, so the error reported is the one from the
            ' original request.
            If respuesta Is Nothing Then
                f.Estado = "Error" : f.Mensaje = ex.Message
                FacturasRepo.ActualizarResultado(f)
                res.Estado = f.Estado : res.Mensaje = f.Mensaje
                Return False
            End If
        End Try

        f.Mensaje = respuesta.Mensaje
        If respuesta.Aprobado Then
            f.Estado = "Aprobada" : f.Cae = respuesta.Cae : f.CaeVto = respuesta.CaeVto
            ' Recién ahora la emisión cuenta para la licencia.
            Licencia.RegistrarEmision()
        Else
            f.Estado = "Rechazada"
        End If
        FacturasRepo.ActualizarResultado(f)
        res.Estado = f.Estado : res.Cae = f.Cae : res.Mensaje = f.Mensaje
        Return respuesta.Aprobado
    End Function

    ' El comprobante ya está en la base aunque el PDF falle.
    Private Sub GenerarPdfSeguro(f As Factura, res As ResultadoFactura)
        Try
            f.RutaPdf = GenerarPdf(f)
            FacturasRepo.ActualizarRutaPdf(f.Id, f.RutaPdf)
        Catch ex As Exception
            ' Trim drops the separator when Mensaje was empty: " / PDF: x" becomes "PDF: x".
            res.Mensaje = (res.Mensaje & " / PDF: " & ex.Message).Trim(" "c, "/"c)
        End Try
    End Sub

    Public Function RutaPdfSugerida(f As Factura) As String
        Dim nom As String = $"{Catalogos.NombreComprobante(f.TipoCbte).Replace(" ", "_")}_{f.NumeroFormateado}_{f.RazonSocial}.pdf"
        ' A business name such as "A/B" becomes "A_B" in the file name.
        For Each inv In Path.GetInvalidFileNameChars()
            nom = nom.Replace(inv, "_"c)
        Next
        ' Carpeta por emisor (si hay más de uno activo), después año/mes.
        Dim raiz = _cfg.CarpetaPdf
        ' Whether the CUIT subfolder is used depends on how many emitters are active now. Stored
        ' RutaPdf values keep pointing at the older files.
        If EmisoresRepo.CantidadActivos() > 1 AndAlso f.CuitEmisor > 0 Then
            raiz = Path.Combine(raiz, f.CuitEmisor.ToString())
        End If
        ' Layout is root\yyyy\MM\name, using the voucher date.
        Return Path.Combine(raiz, f.Fecha.ToString("yyyy"), f.Fecha.ToString("MM"), nom)
    End Function

    Public Function GenerarPdf(f As Factura) As String
        Dim ruta = RutaPdfSugerida(f)
        PdfFactura.Generar(f, CfgDe(f), ruta)
        Return ruta
    End Function

    ' Devuelve el PDF del comprobante, regenerándolo si se borró el archivo.
    Public Function ObtenerPdf(facturaId As Integer) As String
        Dim f = FacturasRepo.Obtener(facturaId)
        If f Is Nothing Then Throw New Exception("Factura inexistente.")
        If f.Estado <> "Aprobada" Then Throw New Exception("El comprobante no está aprobado (" & f.Estado & ").")
        ' Regenerates only when the stored path is empty or the file is gone, and saves the new
        ' path.
        If String.IsNullOrEmpty(f.RutaPdf) OrElse Not File.Exists(f.RutaPdf) Then
            f.RutaPdf = GenerarPdf(f)
            FacturasRepo.ActualizarRutaPdf(f.Id, f.RutaPdf)
        End If
        Return f.RutaPdf
    End Function

End Class
