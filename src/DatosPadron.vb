''' <summary>Datos de un contribuyente obtenidos del padrón de ARCA.</summary>
Public Class DatosPadron
    Public Property Cuit As Long
    Public Property RazonSocial As String = ""
    Public Property Domicilio As String = ""
    Public Property Localidad As String = ""
    ''' <summary>
    ''' A new instance starts as Consumidor Final (code 5) until another condition is assigned.
    ''' </summary>
    Public Property CondicionIva As Integer = 5   ' 5 = Consumidor Final
    Public Property EstadoClave As String = ""
    Public Property Avisos As String = ""
End Class
