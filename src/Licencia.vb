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
