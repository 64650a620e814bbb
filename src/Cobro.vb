''' <summary>
''' Un pago recibido contra una factura. Una factura puede tener varios
''' cobros parciales.
''' </summary>
Public Class Cobro
    Public Property Id As Integer
    Public Property FacturaId As Integer
    ''' <summary>
    ''' A new payment defaults to today's date.
    ''' </summary>
    Public Property Fecha As Date = Date.Today
    Public Property Importe As Decimal
    Public Property FormaPago As String = "TRANSFERENCIA"
    ''' <summary>
    ''' CuentaId, Cuotas and ReciboEnviado are nullable, so Nothing stays distinct from 0 or a date.
    ''' </summary>
    Public Property CuentaId As Integer?
    Public Property CuentaNombre As String = ""
    Public Property NumeroOperacion As String = ""
    Public Property Banco As String = ""
    Public Property Cuotas As Integer?
    Public Property Observaciones As String = ""
    Public Property ReciboNumero As Integer
    Public Property ReciboEnviado As Date?
    Public Property Anulado As Boolean
End Class
