' Stand-in de desarrollo: WSFEv1 de ARCA en esta máquina (FEDummy, FECompUltimoAutorizado, FECAESolicitar, FECompConsultar); guarda lo autorizado en autorizados.xml.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Module Wsfe

    Private ReadOnly NS As XNamespace = "http://ar.gov.afip.dif.FEV1/"
    Private Const Archivo = "autorizados.xml"
    ''' <summary>Tipos de comprobante que atiende (facturas, notas de débito y de crédito A, B y C).</summary>
    Private ReadOnly Tipos As Integer() = {1, 2, 3, 6, 7, 8, 11, 12, 13}
    ''' <summary>Alícuotas de FEParamGetTiposIva: Id → porcentaje.</summary>
    Private ReadOnly Tasas As New Dictionary(Of Integer, Decimal) From {{3, 0D}, {4, 10.5D}, {5, 21D}, {6, 27D}, {8, 5D}, {9, 2.5D}}
    Private ReadOnly CondicionesIva As Integer() = {1, 4, 5, 6, 7, 8, 9, 10, 13, 15, 16}
    Private ReadOnly CondicionesClaseA As Integer() = {1, 6, 13, 16}

    Public Function Atender(cuerpo As String) As Respuesta
        Dim op = Soap.Operacion(cuerpo)
        If op Is Nothing Then Return Soap.Falla("soap:Client", "Server was unable to read request. ---> There is an error in XML document (1, 1).")
        Select Case op.Name.LocalName
            Case "FEDummy"
                Return Resultado("FEDummy", New XElement(NS + "AppServer", "OK"), New XElement(NS + "DbServer", "OK"), New XElement(NS + "AuthServer", "OK"))
            Case "FECompUltimoAutorizado" : Return UltimoAutorizado(op)
            Case "FECAESolicitar" : Return Solicitar(op)
            Case "FECompConsultar" : Return Consultar(op)
        End Select
        ' Only FEDummy, FECompUltimoAutorizado, FECAESolicitar and FECompConsultar are answered.
        ' The public WSFEv1 also serves the FEParamGet methods, FECompTotXRequest and other
        ' operations, which get this SOAP fault in this stub.
        Return Soap.Falla("soap:Client", "Server did not recognize the value of HTTP Header SOAPAction: " & NS.NamespaceName & op.Name.LocalName & ".")
    End Function

    Private Function Resultado(metodo As String, ParamArray contenido() As Object) As Respuesta
        Return Soap.Sobre(New XElement(NS + (metodo & "Response"), New XElement(NS + (metodo & "Result"), contenido)))
    End Function

    Private Function Errores(lista As IEnumerable(Of (Code As Integer, Msg As String))) As XElement
        Return New XElement(NS + "Errors", lista.Select(Function(e) New XElement(NS + "Err", New XElement(NS + "Code", e.Code), New XElement(NS + "Msg", e.Msg))))
    End Function

    Private Function UnError(codigo As Integer, mensaje As String) As XElement
        Return Errores({(codigo, mensaje)})
    End Function

    ''' <summary>El Auth tiene que traer un token vivo de este WSAA para wsfe y un CUIT válido. Nothing si está bien.</summary>
    Private Function ValidarAuth(op As XElement, ByRef cuit As Long) As XElement
        Dim auth = Soap.Elementos(op, "Auth").FirstOrDefault
        If auth Is Nothing Then Return UnError(600, "ValidacionDeToken: No se informó el objeto Auth")
        Dim motivo = Wsaa.ValidarToken(Soap.Texto(auth, "Token"), Soap.Texto(auth, "Sign"), "wsfe")
        If motivo <> "" Then Return UnError(600, "ValidacionDeToken: " & motivo)
        ' Only the CUIT's check digit is tested here. Unlike the public service, the CUIT is not
        ' compared with the cuit attribute carried in the token's login, so any well-formed CUIT
        ' passes with any live wsfe token.
        If Not Long.TryParse(Soap.Texto(auth, "Cuit"), cuit) OrElse Not CuitValido(cuit) Then _
            Return UnError(601, "CUIT representada no incluida en Token")
        Return Nothing
    End Function

    ''' <summary>Controles de cabecera (punto de venta y tipo) comunes a los métodos.</summary>
    Private Function ErroresCabecera(ptoVta As Long, tipo As Long) As List(Of (Code As Integer, Msg As String))
        Dim l As New List(Of (Code As Integer, Msg As String))
        If ptoVta < 1 OrElse ptoVta > 99998 Then l.Add((10004, "Campo <PtoVta> debe estar comprendido entre 1 y 99998."))
        ' Only the nine A, B and C invoice and note types pass in this stub. The public service
        ' also authorizes other types listed by FEParamGetTiposCbte, and those get 10007 here.
        If Not Tipos.Contains(CInt(Math.Min(tipo, Integer.MaxValue))) Then _
            l.Add((10007, "Campo CbteTipo invalido. Consultar método FEParamGetTiposCbte."))
        Return l
    End Function

    Private Function Comprobantes(doc As XDocument, cuit As Long, ptoVta As Long, tipo As Long) As IEnumerable(Of XElement)
        Return doc.Root.Elements("cbte").Where(Function(c) CLng(c.Attribute("cuit")) = cuit AndAlso
            CLng(c.Attribute("ptoVta")) = ptoVta AndAlso CLng(c.Attribute("tipo")) = tipo)
    End Function

    Private Function Ultimo(doc As XDocument, cuit As Long, ptoVta As Long, tipo As Long) As XElement
        Return Comprobantes(doc, cuit, ptoVta, tipo).OrderByDescending(Function(c) CLng(c.Attribute("nro"))).FirstOrDefault
    End Function

    Private Function UltimoAutorizado(op As XElement) As Respuesta
        Dim cuit As Long
        Dim pv = Soap.Numero(op, "PtoVta"), tipo = Soap.Numero(op, "CbteTipo")
        Dim errs = ValidarAuth(op, cuit)
        If errs Is Nothing Then
            Dim cab = ErroresCabecera(pv, tipo)
            If cab.Count > 0 Then errs = Errores(cab)
        End If
        Dim ult = If(errs Is Nothing, Ultimo(CargarXml(Archivo, "autorizados"), cuit, pv, tipo), Nothing)
        Return Resultado("FECompUltimoAutorizado", New XElement(NS + "PtoVta", pv), New XElement(NS + "CbteTipo", tipo),
                         New XElement(NS + "CbteNro", If(ult Is Nothing, 0L, CLng(ult.Attribute("nro")))), errs)
    End Function

    Private Function Solicitar(op As XElement) As Respuesta
        Dim cuit As Long
        Dim errs = ValidarAuth(op, cuit)
        If errs IsNot Nothing Then Return Resultado("FECAESolicitar", errs)

        Dim cab = Soap.Elementos(op, "FeCabReq").FirstOrDefault
        Dim dets = Soap.Elementos(op, "FECAEDetRequest").ToList
        Dim cantReg = Soap.Numero(cab, "CantReg"), pv = Soap.Numero(cab, "PtoVta"), tipo = Soap.Numero(cab, "CbteTipo")
        Dim errCab As New List(Of (Code As Integer, Msg As String))
        If cantReg < 1 OrElse cantReg > 9998 Then
            errCab.Add((10001, "Cantidad de registros de detalle del comprobante o lote de comprobantes de ingreso <CantReg> debe estar comprendido entre 1 y 9998."))
        ElseIf dets.Count <> cantReg Then
            errCab.Add((10002, "La cantidad de registros del detalle del comprobante o lote de comprobantes de ingreso debe ser igual a lo informado en cabecera del comprobante o lote de comprobantes de ingreso <CantReg>"))
        ElseIf dets.Count > 1 Then
            ' Any request with more than one detail is refused with 10003, even when CantReg
            ' matches. The public service accepts several details per request, up to the count
            ' FECompTotXRequest returns.
            errCab.Add((10003, "La cantidad de registros en detalle debe ser menor igual al valor permitido. Consulte método FECompTotXRequest para obtener cantidad máxima de registros por cada requerimiento."))
        End If
        errCab.AddRange(ErroresCabecera(pv, tipo))
        Dim fchProceso = Date.Now.ToString("yyyyMMddHHmmss")
        Dim cabResp = Function(res As String) New XElement(NS + "FeCabResp",
            New XElement(NS + "Cuit", cuit), New XElement(NS + "PtoVta", pv), New XElement(NS + "CbteTipo", tipo),
            New XElement(NS + "FchProceso", fchProceso), New XElement(NS + "CantReg", cantReg),
            New XElement(NS + "Resultado", res), New XElement(NS + "Reproceso", "N"))
        If errCab.Count > 0 Then Return Resultado("FECAESolicitar", cabResp("R"), Errores(errCab))

        Dim det = dets(0)
        Dim doc = CargarXml(Archivo, "autorizados")
        Dim rechazos As New List(Of (Code As Integer, Msg As String))
        Dim avisos As New List(Of (Code As Integer, Msg As String))
        Controlar(det, cuit, pv, CInt(tipo), doc, rechazos, avisos)

        Dim cae = "", vto = ""
        If rechazos.Count = 0 Then
            Do
                ' The CAE is 14 random digits starting with 7, checked for uniqueness only against
                ' autorizados.xml. ARCA does not issue it, so it cannot be verified against ARCA's
                ' records.
                cae = "7" & String.Concat(Enumerable.Range(0, 13).Select(Function(i) RandomNumberGenerator.GetInt32(10).ToString()))
            Loop While doc.Root.Elements("cbte").Any(Function(c) CStr(c.Attribute("cae")) = cae)
            Dim fch = If(Soap.Fecha(Soap.Texto(det, "CbteFch")), Date.Today)
            vto = fch.AddDays(10).ToString("yyyyMMdd")
            doc.Root.Add(New XElement("cbte", New XAttribute("cuit", cuit), New XAttribute("ptoVta", pv), New XAttribute("tipo", tipo),
                New XAttribute("nro", Soap.Numero(det, "CbteDesde")), New XAttribute("cae", cae), New XAttribute("caeVto", vto),
                New XAttribute("fchProceso", fchProceso), SinNs(det)))
            GuardarXml(doc, Archivo)
        End If
        Dim obs = rechazos.Concat(avisos).ToList
        Dim detResp As New XElement(NS + "FECAEDetResponse",
            New XElement(NS + "Concepto", Soap.Texto(det, "Concepto")), New XElement(NS + "DocTipo", Soap.Texto(det, "DocTipo")),
            New XElement(NS + "DocNro", Soap.Texto(det, "DocNro")), New XElement(NS + "CbteDesde", Soap.Texto(det, "CbteDesde")),
            New XElement(NS + "CbteHasta", Soap.Texto(det, "CbteHasta")), New XElement(NS + "CbteFch", Soap.Texto(det, "CbteFch")),
            New XElement(NS + "Resultado", If(rechazos.Count = 0, "A", "R")),
            If(obs.Count = 0, Nothing, New XElement(NS + "Observaciones", obs.Select(Function(o) New XElement(NS + "Obs",
                New XElement(NS + "Code", o.Code), New XElement(NS + "Msg", o.Msg))))),
            New XElement(NS + "CAE", cae), New XElement(NS + "CAEFchVto", vto))
        Return Resultado("FECAESolicitar", cabResp(If(rechazos.Count = 0, "A", "R")), New XElement(NS + "FeDetResp", detResp))
    End Function

    ''' <summary>
    ''' Los controles de ARCA (manual WSFEv1) sobre los campos del detalle. Los excluyentes van a
    ''' rechazos (Resultado R); los no excluyentes, a avisos (observaciones con Resultado A).
    ''' </summary>
    Private Sub Controlar(det As XElement, cuit As Long, pv As Long, tipo As Integer, doc As XDocument,
                          rechazos As List(Of (Code As Integer, Msg As String)), avisos As List(Of (Code As Integer, Msg As String)))
        Dim Rechazar = Sub(c As Integer, m As String) rechazos.Add((c, m))
        Dim letra = If(tipo <= 3, "A", If(tipo <= 8, "B", "C"))
        Dim esNota = {2, 3, 7, 8, 12, 13}.Contains(tipo)
        Dim concepto = Soap.Numero(det, "Concepto")
        Dim docTipo = Soap.Numero(det, "DocTipo"), docNro = Soap.Numero(det, "DocNro")
        Dim desde = Soap.Numero(det, "CbteDesde"), hasta = Soap.Numero(det, "CbteHasta")
        Dim textoFch = Soap.Texto(det, "CbteFch")
        Dim fch As Date? = If(textoFch = "", Date.Today, Soap.Fecha(textoFch))
        Dim total = Soap.Importe(det, "ImpTotal"), totConc = Soap.Importe(det, "ImpTotConc"), neto = Soap.Importe(det, "ImpNeto")
        Dim opEx = Soap.Importe(det, "ImpOpEx"), trib = Soap.Importe(det, "ImpTrib"), iva = Soap.Importe(det, "ImpIVA")

        ' Número y fecha
        If desde < 1 OrElse desde > 99999999 Then Rechazar(10008, "Campo <CbteDesde> se encuentre entre 1 y 99999999.")
        If hasta <> desde Then Rechazar(10012, "Para comprobantes clase ""A"", ""C"", ""A con leyenda operación sujeta a retención"", ""49"" – Bienes Usados y comprobantes MiPyMEs (FCE) el campo CbteDesde debe ser igual al campo CbteHasta")
        Dim ult = Ultimo(doc, cuit, pv, tipo)
        Dim ultNro = If(ult Is Nothing, 0L, CLng(ult.Attribute("nro")))
        Dim ultFch = If(ult Is Nothing, Nothing, Soap.Fecha(Soap.Texto(ult, "CbteFch")))
        Dim margen = If(concepto = 1, 5, 10)
        If desde <> ultNro + 1 OrElse fch Is Nothing OrElse fch.Value < Date.Today.AddDays(-margen) OrElse
           fch.Value > Date.Today.AddDays(margen) OrElse (ultFch.HasValue AndAlso fch.Value < ultFch.Value) Then
            Rechazar(10016, "El numero o fecha del comprobante no se corresponde con el proximo a autorizar. Consultar metodo FECompUltimoAutorizado.")
        End If
        If concepto < 1 OrElse concepto > 3 Then Rechazar(10030, "El campo <Concepto> es obligatorio y debe corresponder con algún valor devuelto por el método FEParamGetTiposConcepto 1 Productos 2 Servicios 3 Productos y Servicios")

        ' Documento del receptor
        If letra = "A" AndAlso docTipo <> 80 Then Rechazar(10013, "Para comprobantes clase ""A"" y ""A con leyenda operación sujeta a retención"" el campo DocTipo tenga valor 80 (CUIT)")
        Select Case docTipo
            Case 80, 86, 87
                ' Only the check digit is tested in this stub. The public service also requires
                ' the number to appear in ARCA's padrón, so a well-formed but unregistered CUIT is
                ' accepted here.
                If Not CuitValido(docNro) Then Rechazar(10015, "El campo DocNro es invalido. Si DocTipo es 80, 86 u 87, el número consignado debe encontrarse en los padrones de ARCA.")
            Case 99
                If docNro <> 0 Then Rechazar(10015, "Si el campo DocTipo es igual a 99, el campo DocNro deberá ser cero (0).")
            Case 89, 90, 91, 94, 96
                If docNro <= 0 Then Rechazar(10015, "Si el campo DocTipo es distinto de 80, 86 u 87, deberá informarse el campo DocNro.")
            Case Else
                Rechazar(10015, "El campo DocTipo debe ser uno de los valores devueltos por el método FEParamGetTiposDoc.")
        End Select
        If docTipo <> 99 AndAlso docNro = cuit Then Rechazar(10069, "El N° de documento del receptor del comprobante no puede ser igual al del emisor.")

        ' Fechas de servicio (Concepto 2 y 3); las notas de crédito y débito no llevan vencimiento de pago.
        Dim fsd = Soap.Fecha(Soap.Texto(det, "FchServDesde")), fsh = Soap.Fecha(Soap.Texto(det, "FchServHasta"))
        Dim fvp = Soap.Fecha(Soap.Texto(det, "FchVtoPago"))
        If concepto = 2 OrElse concepto = 3 Then
            If fsd Is Nothing OrElse fsh Is Nothing OrElse (fvp Is Nothing AndAlso Not esNota) Then
                Rechazar(10049, "Los campos <FchServDesde>, <FchServHasta>, <FchVtoPago>, es obligatorio cuando el campo <Concepto> es igual a 2 o 3. Si se informa deberá tener el siguiente formato yyyymmdd.")
            ElseIf fsd.Value > fsh.Value Then
                Rechazar(10032, "El campo ""fecha desde del servicio a facturar"" <FchServDesde> no puede ser posterior al campo ""fecha hasta del servicio a facturar"" <FchServHasta>.")
            End If
            If fvp.HasValue AndAlso fch.HasValue AndAlso fvp.Value < fch.Value Then
                Rechazar(10036, "El campo ""fecha de vencimiento para el pago"" <FchVtoPago> no puede ser anterior a la fecha del comprobante.")
            End If
        End If

        ' Moneda
        If Soap.Texto(det, "MonId") <> "PES" Then
            ' Any currency other than PES is rejected with 10037 in this stub. The public service
            ' also accepts the foreign currencies listed by FEParamGetTiposMonedas, each with its
            ' exchange rate.
            Rechazar(10037, "El campo <MonId> es obligatorio y debe corresponder a algún valor devuelto por el método FEParamGetTiposMonedas")
        ElseIf Soap.Importe(det, "MonCotiz") <> 1D Then
            Rechazar(10039, "El campo <MonCotiz> es obligatorio , e igual a 1 cuando se trate de <MonId>=PES")
        End If

        ' Importes
        If totConc < 0 OrElse (letra = "C" AndAlso totConc <> 0) Then Rechazar(10043, "El campo ""Importe neto no gravado"" <ImpTotConc>. No puede ser menor a cero (0). Para comprobantes tipo C debe ser igual a cero (0).")
        If opEx < 0 OrElse (letra = "C" AndAlso opEx <> 0) Then Rechazar(10044, "El campo ""importe exento"" <ImpOpEx>. No puede ser menor a cero (0). Para comprobantes tipo C debe ser igual a cero (0).")
        If neto < 0 Then Rechazar(10045, "El campo ""Importe neto gravado"" <ImpNeto>. No puede ser menor a cero (0).")
        If trib < 0 Then Rechazar(10046, "El campo ""Importe de tributos"" <ImpTrib>. No puede ser menor a cero (0).")
        If iva < 0 OrElse (letra = "C" AndAlso iva <> 0) Then Rechazar(10047, "El campo ""Importe de IVA"" <ImpIVA>. No puede ser menor a cero (0). Para comprobantes tipo C debe ser igual a cero (0).")
        If total < 0 Then Rechazar(10065, "El campo ""Importe Total"" <ImpTotal>. No puede ser menor a cero (0).")
        Dim suma = If(letra = "C", neto + trib, totConc + neto + opEx + trib + iva)
        If Math.Abs(total - suma) > 0.01D Then
            Rechazar(10048, "El campo ""Importe Total"" <ImpTotal>, debe ser igual a la suma de ImpTotConc + ImpNeto + ImpOpEx + ImpTrib + ImpIVA Para comprobantes tipo C, el campo ""Importe Total"" <ImpTotal>, debe ser igual a la suma de ImpNeto + ImpTrib.")
        End If
        If (trib > 0) <> Soap.Elementos(det, "Tributo").Any Then
            Rechazar(10024, "Si ImpTrib es mayor a 0 el objeto <Tributos> y <Tributo> son obligatorios. Si impTrib es igual a cero el objeto <Tributos> y <Tributo> no deben enviarse.")
        End If

        ' IVA
        Dim alic = Soap.Elementos(det, "AlicIva").ToList
        If letra = "C" Then
            If Soap.Elementos(det, "Iva").Any Then Rechazar(10071, "Si el tipo de comprobante es C, el array de IVA no debe informarse.")
        Else
            If neto > 0 AndAlso alic.Count = 0 Then
                Rechazar(10070, "Si el importe neto es mayor a cero, es obligatorio informar el array de iva.")
            ElseIf iva > 0 AndAlso alic.Count = 0 Then
                Rechazar(10018, "Si <ImpIVA> es mayor a 0 el objeto <IVA> y <AlicIva> son obligatorios.")
            End If
            Dim ids = alic.Select(Function(a) CInt(Soap.Numero(a, "Id"))).ToList
            If ids.Any(Function(i) Not Tasas.ContainsKey(i)) Then Rechazar(10019, "El campo Id en AlicIVA es obligatorio informarlo. Siempre que se informe Id, debe ser un valor devuelto por el método FEParamGetTiposIva.")
            If ids.Distinct.Count <> ids.Count Then Rechazar(10022, "El campo Id en AlicIVA no debe repetirse. Deberá totalizarse por alícuota.")
            If Not esNota AndAlso alic.Any(Function(a) Soap.Importe(a, "BaseImp") <= 0) Then Rechazar(10020, "El campo BaseImp en AlicIVA es obligatorio y debe ser mayor a 0 cero.")
            If alic.Any(Function(a) Soap.Importe(a, "Importe") < 0) Then Rechazar(10021, "El campo Importe en AlicIVA es obligatorio, mayor o igual 0 cero.")
            Dim margenIva = 0.01D * Math.Max(1, alic.Count)
            If alic.Count > 0 AndAlso Math.Abs(alic.Sum(Function(a) Soap.Importe(a, "Importe")) - iva) > margenIva Then
                Rechazar(10023, "La suma de los campos <importe> en <IVA> debe ser igual al valor ingresado en ImpIVA.")
            End If
            If Not esNota Then
                If alic.Count > 0 AndAlso Math.Abs(alic.Sum(Function(a) Soap.Importe(a, "BaseImp")) - neto) > margenIva Then
                    Rechazar(10061, "La suma de los campos <BaseImp> en <AlicIva> debe ser igual al valor ingresado en ImpNeto.")
                End If
                If alic.Any(Function(a) Tasas.ContainsKey(CInt(Soap.Numero(a, "Id"))) AndAlso
                    Math.Abs(Math.Round(Soap.Importe(a, "BaseImp") * Tasas(CInt(Soap.Numero(a, "Id"))) / 100D, 2) - Soap.Importe(a, "Importe")) > 0.01D) Then
                    Rechazar(10051, "Los importes informados en AlicIVA se deben corresponder según el tipo de iva seleccionado.")
                End If
            End If
        End If

        ' Condición frente al IVA del receptor (RG 5616)
        Dim textoCond = Soap.Texto(det, "CondicionIVAReceptorId")
        Dim cond As Integer
        If textoCond = "" Then
            Rechazar(10246, "Campo Condición Frente al IVA del receptor es obligatorio conforme a lo reglamentado por la Resolución General N° 5616. Para mas información consular método FEParamGetCondicionIvaReceptor.")
        ElseIf Not Integer.TryParse(textoCond, cond) OrElse Not CondicionesIva.Contains(cond) Then
            Rechazar(10242, "El campo de identificación de la Condición de IVA del receptor no es un valor permitido. Para mayor detalle consular el método FEParamGetCondicionIvaReceptor.")
        ElseIf (letra = "A" AndAlso Not CondicionesClaseA.Contains(cond)) OrElse (letra = "B" AndAlso CondicionesClaseA.Contains(cond)) Then
            Rechazar(10243, "El campo de identificación de Condición de IVA del receptor no es valido para la clase de comprobante informado. Para mas detalle consultar el Método: FEParamGetCondicionIvaReceptor")
        End If

        ' Comprobantes asociados (notas de crédito y débito)
        Dim asociados = Soap.Elementos(det, "CbteAsoc").ToList
        Dim permitidos As Integer()
        Select Case tipo
            Case 2, 3 : permitidos = {1, 2, 3, 4, 5, 34, 39, 60, 63, 88, 991}
            Case 7, 8 : permitidos = {6, 7, 8, 9, 10, 35, 40, 61, 64, 88, 991}
            Case 12, 13 : permitidos = {11, 12, 13, 15}
            Case 1, 6 : permitidos = {88, 991}
            Case Else : permitidos = {}
        End Select
        If esNota AndAlso asociados.Count = 0 Then
            Rechazar(10197, "Si el comprobante es Debito o Credito, se deberá informar de forma obligatoria los campos Fecha Comprobantes Asociados Desde/Hasta, o al menos un comprobante asociado.")
        End If
        For Each a In asociados
            Dim tipoA = CInt(Soap.Numero(a, "Tipo")), pvA = Soap.Numero(a, "PtoVta"), nroA = Soap.Numero(a, "Nro")
            Dim cuitA = Soap.Texto(a, "Cuit"), fchA = Soap.Texto(a, "CbteFch")
            If Not permitidos.Contains(tipoA) Then
                Rechazar(10040, "De enviarse el tag <CbtesAsoc>, entonces el campo ""código de tipo de comprobante"" <CbteTipo> a autorizar tiene que ser 01, 02, 03, 06, 07, 08, 12, 13 ... Para 02 y 03 pueden asociarse los tipos de comprobante 01, 02, 03, 04, 05, 34, 39, 60, 63, 88 y 991 Para 07 y 08 pueden asociarse 06, 07, 08, 09, 10, 35, 40, 61, 64, 88 y 991 Para 12 o 13 pueden asociarse 11, 12, 13 y 15.")
            End If
            If pvA <= 0 OrElse pvA >= 99999 Then Rechazar(10058, "De enviarse el tag CbteAsoc debe enviarse PtoVta > a 0 y < a 99999")
            If nroA <= 0 OrElse nroA >= 99999999 Then Rechazar(10059, "De enviarse el tag CbteAsoc debe enviarse Nro > a 0 y < a 99999999")
            If cuitA <> "" AndAlso Not Regex.IsMatch(cuitA, "^\d{11}$") Then Rechazar(10151, "Si informa Cuit en comprobantes asociados, no informar en blanco, el mismo debe ser un valor de 11 caracteres numéricos.")
            If fchA <> "" AndAlso Soap.Fecha(fchA) Is Nothing Then Rechazar(10213, "Si se informan deben tener el siguiente formato yyyymmdd.")
            ' Que exista autorizado es un control no excluyente en ARCA (observación 10041).
            Dim cuitOrigen = If(Regex.IsMatch(cuitA, "^\d{11}$"), Long.Parse(cuitA), cuit)
            ' Associated receipts are looked up only in this stub's autorizados.xml. A receipt
            ' authorized by the real ARCA raises observation 10041 here unless a local record has
            ' the same CUIT, point of sale, type and number.
            Dim original = Comprobantes(doc, cuitOrigen, pvA, tipoA).FirstOrDefault(Function(c) CLng(c.Attribute("nro")) = nroA)
            If original Is Nothing Then
                avisos.Add((10041, "Si el punto de venta del comprobante asociado (campo <PtoVta> de <CbtesAsoc>) es electrónico, el número de comprobante debe obrar en las bases del organismo para el punto de venta y tipo de comprobante informado."))
            ElseIf {3, 8, 13}.Contains(tipo) AndAlso total > Soap.Importe(original, "ImpTotal") + 0.01D Then
                avisos.Add((10237, "El importe de la nota de crédito supera el monto del comprobante asociado que estás ajustando. Verificá los montos ingresados y de tratarse de un error, tenés que efectuar el ajuste o anulación de la operación según corresponda."))
            End If
        Next
    End Sub

    Private Function Consultar(op As XElement) As Respuesta
        Dim cuit As Long
        Dim errs = ValidarAuth(op, cuit)
        If errs IsNot Nothing Then Return Resultado("FECompConsultar", errs)
        Dim pv = Soap.Numero(op, "PtoVta"), tipo = Soap.Numero(op, "CbteTipo"), nro = Soap.Numero(op, "CbteNro")
        Dim cab = ErroresCabecera(pv, tipo)
        If cab.Count > 0 Then Return Resultado("FECompConsultar", Errores(cab))
        Dim c = Comprobantes(CargarXml(Archivo, "autorizados"), cuit, pv, tipo).FirstOrDefault(Function(x) CLng(x.Attribute("nro")) = nro)
        If c Is Nothing Then Return Resultado("FECompConsultar", UnError(602, "Sin Resultados: - en FECompConsultar"))
        Return Resultado("FECompConsultar", New XElement(NS + "ResultGet",
            c.Element("FECAEDetRequest").Elements.Select(Function(e) ConNs(e)),
            New XElement(NS + "Resultado", "A"), New XElement(NS + "CodAutorizacion", CStr(c.Attribute("cae"))),
            New XElement(NS + "EmisionTipo", "CAE"), New XElement(NS + "FchVto", CStr(c.Attribute("caeVto"))),
            New XElement(NS + "FchProceso", CStr(c.Attribute("fchProceso"))),
            New XElement(NS + "PtoVta", pv), New XElement(NS + "CbteTipo", tipo)))
    End Function

    Private Function SinNs(e As XElement) As XElement
        Return New XElement(e.Name.LocalName, If(e.HasElements, e.Elements.Select(Function(h) SinNs(h)), CObj(e.Value)))
    End Function

    Private Function ConNs(e As XElement) As XElement
        Return New XElement(NS + e.Name.LocalName, If(e.HasElements, e.Elements.Select(Function(h) ConNs(h)), CObj(e.Value)))
    End Function

    ''' <summary>Dígito verificador de CUIT/CUIL (el mismo cálculo que Catalogos.CuitValido del programa).</summary>
    Public Function CuitValido(cuit As Long) As Boolean
        Dim d = cuit.ToString(CultureInfo.InvariantCulture)
        If d.Length <> 11 Then Return False
        Dim pesos = {5, 4, 3, 2, 7, 6, 5, 4, 3, 2}
        Dim suma = 0
        For i = 0 To 9
            suma += (AscW(d(i)) - 48) * pesos(i)
        Next
        Dim v = 11 - suma Mod 11
        If v = 11 Then v = 0
        If v = 10 Then v = 9
        Return v = AscW(d(10)) - 48
    End Function

End Module
