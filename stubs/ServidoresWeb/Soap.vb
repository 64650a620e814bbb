' Stand-in de desarrollo: lectura y armado de sobres SOAP 1.1 para los servicios de ARCA que reemplaza en esta máquina.
Imports System.Globalization
Imports System.Xml.Linq

Public Module Soap

    Public ReadOnly NsSobre As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    ''' <summary>Primer elemento dentro de soap:Body (la operación pedida), o Nothing si el sobre no se lee.</summary>
    Public Function Operacion(cuerpo As String) As XElement
        Try
            Dim b = XDocument.Parse(cuerpo).Root.Element(NsSobre + "Body")
            Return If(b Is Nothing, Nothing, b.Elements.FirstOrDefault)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Texto del primer descendiente con ese nombre local, sin importar el prefijo; "" si falta.</summary>
    Public Function Texto(x As XElement, nombre As String) As String
        If x Is Nothing Then Return ""
        Dim e = x.Descendants.FirstOrDefault(Function(d) d.Name.LocalName = nombre)
        Return If(e Is Nothing, "", e.Value.Trim)
    End Function

    Public Function Elementos(x As XElement, nombre As String) As IEnumerable(Of XElement)
        If x Is Nothing Then Return Enumerable.Empty(Of XElement)
        Return x.Descendants.Where(Function(d) d.Name.LocalName = nombre)
    End Function

    Public Function Numero(x As XElement, nombre As String) As Long
        Dim t = Texto(x, nombre)
        Dim n As Long
        If t = "" Then Return 0
        If Not Long.TryParse(t, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, n) Then _
            Throw New FormatException("There is an error in XML document: '" & t & "' no es un valor de " & nombre)
        Return n
    End Function

    Public Function Importe(x As XElement, nombre As String) As Decimal
        Dim t = Texto(x, nombre)
        Dim d As Decimal
        If t = "" Then Return 0
        If Not Decimal.TryParse(t, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then _
            Throw New FormatException("There is an error in XML document: '" & t & "' no es un importe de " & nombre)
        Return d
    End Function

    ''' <summary>Fecha yyyyMMdd; Nothing si falta o no tiene ese formato.</summary>
    Public Function Fecha(t As String) As Date?
        Dim f As Date
        If Date.TryParseExact(t, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then Return f
        Return Nothing
    End Function

    Public Function Sobre(contenido As XElement, Optional estado As Integer = 200) As Respuesta
        Dim doc As New XElement(NsSobre + "Envelope",
            New XAttribute(XNamespace.Xmlns + "soap", NsSobre.NamespaceName),
            New XElement(NsSobre + "Body", contenido))
        Return New Respuesta(estado, "text/xml; charset=utf-8",
            "<?xml version=""1.0"" encoding=""utf-8""?>" & doc.ToString(SaveOptions.DisableFormatting))
    End Function

    ''' <summary>SOAP fault (HTTP 500) con el código y el texto como los redacta el servicio.</summary>
    Public Function Falla(codigo As String, mensaje As String, Optional nsCodigo As String = Nothing) As Respuesta
        Dim fc As New XElement("faultcode", codigo)
        If nsCodigo IsNot Nothing Then fc.Add(New XAttribute(XNamespace.Xmlns + codigo.Split(":"c)(0), nsCodigo))
        Return Sobre(New XElement(NsSobre + "Fault", fc, New XElement("faultstring", mensaje)), 500)
    End Function

End Module
