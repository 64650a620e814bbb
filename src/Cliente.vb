''' <summary>
''' Receptor de facturas y pauta de periodo para cuotas periódicas.
''' </summary>
Public Class Cliente
    Public Property Id As Integer
    Public Property RazonSocial As String = ""
    Public Property TipoDoc As Integer = 80
    Public Property NroDoc As Long
    Public Property CondicionIva As Integer = 5
    Public Property Domicilio As String = ""
    Public Property Localidad As String = ""
    Public Property Email As String = ""
    Public Property Whatsapp As String = ""
    Public Property Observaciones As String = ""
    Public Property Activo As Boolean = True
    Public Property Frecuencia As Integer = 1   ' cada cuántos meses se factura
    Public Property ProximoDesde As Date?       ' inicio del próximo periodo a facturar
    Public Property ProximoHasta As Date?       ' fin del próximo periodo a facturar
    Public Property EmisorId As Integer         ' razón social (emisor) habitual; 0 = sin definir
    Public Property FantasiaId As Integer       ' marca / fantasía habitual; 0 = sin definir

    ''' <summary>
    ''' Periodo a facturar: el cargado en la pauta, o por defecto desde el primer
    ''' día del mes de la fecha de la factura, abarcando los meses de la frecuencia.
    ''' </summary>
    Public Function PeriodoAFacturar(fechaFactura As Date) As Date()
        ' A frequency of zero or less is treated as one month.
        Dim meses As Integer = Math.Max(1, Frecuencia)
        If ProximoDesde.HasValue Then
            ' With only a start date, the end is the same day N months later, not the day before
            ' as in the default branch.
            Dim h As Date = If(ProximoHasta.HasValue, ProximoHasta.Value, ProximoDesde.Value.AddMonths(meses))
            Return New Date() {ProximoDesde.Value.Date, h.Date}
        End If
        Dim primerDia As New Date(fechaFactura.Year, fechaFactura.Month, 1)
        ' Covers whole months; with frequency 3 it spans from the 1st of the invoice month to the
        ' last day of the second month after it.
        Return New Date() {primerDia, primerDia.AddMonths(meses).AddDays(-1)}
    End Function

    ''' <summary>Periodo siguiente, avanzando la misma cantidad de meses de frecuencia.</summary>
    Public Shared Function SiguientePeriodo(desde As Date, hasta As Date, meses As Integer) As Date()
        meses = Math.Max(1, meses)
        Return New Date() {SumarMeses(desde, meses), SumarMeses(hasta, meses)}
    End Function

    Private Shared Function SumarMeses(d As Date, meses As Integer) As Date
        ' AddMonths clamps the day, so month-end anchors are restored by hand: the 28th of a
        ' 28-day month plus one month gives the 31st of a 31-day month, not the 28th.
        Dim esFinDeMes As Boolean = d.Day = Date.DaysInMonth(d.Year, d.Month)
        Dim r As Date = d.AddMonths(meses)
        If esFinDeMes Then r = New Date(r.Year, r.Month, Date.DaysInMonth(r.Year, r.Month))
        Return r
    End Function

    Public ReadOnly Property DomicilioCompleto As String
        Get
            ' A blank locality omits the separator, leaving just the address.
            If String.IsNullOrWhiteSpace(Localidad) Then Return Domicilio
            Return Domicilio & " - " & Localidad
        End Get
    End Property
End Class
