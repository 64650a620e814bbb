' Stand-in de desarrollo: padrón de ARCA (ws_sr_constancia_inscripcion, getPersona_v2) en esta máquina; responde desde Padron.xml.
Imports System.IO
Imports System.Xml.Linq

Public Module Padron

    Private ReadOnly NsA5 As XNamespace = "http://a5.soap.ws.server.puc.sr/"

    Public Function Atender(cuerpo As String) As Respuesta
        Dim op = Soap.Operacion(cuerpo)
        If op Is Nothing OrElse op.Name.LocalName <> "getPersona_v2" Then Return Soap.Falla("soap:Client", "Operación desconocida")
        Dim motivo = Wsaa.ValidarToken(Soap.Texto(op, "token"), Soap.Texto(op, "sign"), "ws_sr_constancia_inscripcion")
        If motivo <> "" Then Return Soap.Falla("soap:Server", motivo)
        Dim representada As Long
        If Not Long.TryParse(Soap.Texto(op, "cuitRepresentada"), representada) OrElse Not Wsfe.CuitValido(representada) Then _
            Return Soap.Falla("soap:Server", "La CUIT representada no es valida")

        Dim id = Soap.Texto(op, "idPersona")
        Dim datos = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "Padron.xml"))
        Dim p = datos.Root.Elements("persona").FirstOrDefault(Function(x) CStr(x.Attribute("idPersona")) = id)
        If p Is Nothing Then Return Soap.Falla("soap:Server", "No existe persona con ese Id")

        Dim a = Function(n As String) CStr(p.Attribute(n))
        Dim generales As New XElement("datosGenerales")
        If a("razonSocial") IsNot Nothing Then
            generales.Add(New XElement("razonSocial", a("razonSocial")))
        Else
            generales.Add(New XElement("apellido", a("apellido")), New XElement("nombre", a("nombre")))
        End If
        ' esSucesion, mesCierre and tipoClave are fixed values in this stub, while ARCA's
        ' getPersona_v2 reports them for each person.
        generales.Add(New XElement("domicilioFiscal",
                New XElement("codPostal", a("codPostal")), New XElement("descripcionProvincia", a("descripcionProvincia")),
                New XElement("direccion", a("direccion")), New XElement("idProvincia", a("idProvincia")),
                If(a("localidad") = "", Nothing, New XElement("localidad", a("localidad"))),
                New XElement("tipoDomicilio", "FISCAL")),
            New XElement("esSucesion", "NO"), New XElement("estadoClave", a("estadoClave")),
            New XElement("idPersona", id), New XElement("mesCierre", "12"),
            New XElement("tipoClave", "CUIT"), New XElement("tipoPersona", a("tipoPersona")))

        Dim persona As New XElement("personaReturn", generales)
        For Each m In p.Elements("monotributo")
            persona.Add(New XElement("datosMonotributo",
                New XElement("categoriaMonotributo",
                    New XElement("descripcionCategoria", CStr(m.Attribute("descripcionCategoria"))),
                    New XElement("idCategoria", CStr(m.Attribute("idCategoria"))),
                    New XElement("idImpuesto", CStr(m.Attribute("idImpuesto"))),
                    New XElement("periodo", CStr(m.Attribute("periodo")))),
                Impuesto(m)))
        Next
        If p.Elements("impuesto").Any Then persona.Add(New XElement("datosRegimenGeneral", p.Elements("impuesto").Select(Function(i) Impuesto(i))))
        persona.Add(New XElement("metadata", New XElement("fechaHora", DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffzzz")),
                                 New XElement("servidor", "localhost")))
        Return Soap.Sobre(New XElement(NsA5 + "getPersona_v2Response", New XAttribute(XNamespace.Xmlns + "ns2", NsA5.NamespaceName), persona))
    End Function

    Private Function Impuesto(i As XElement) As XElement
        Return New XElement("impuesto",
            New XElement("descripcionImpuesto", CStr(i.Attribute("descripcionImpuesto"))),
            New XElement("idImpuesto", CStr(i.Attribute("idImpuesto"))),
            New XElement("periodo", CStr(i.Attribute("periodo"))))
    End Function

End Module
