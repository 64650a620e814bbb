''' <summary>
''' Result of a CAE request: approval flag, code, expiry and message.
''' </summary>
Public Class RespuestaCae
    Public Property Aprobado As Boolean
    Public Property Cae As String = ""
    Public Property CaeVto As Date?
    Public Property Mensaje As String = ""
End Class
