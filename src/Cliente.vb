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

    ''' <summary>Siguiente período a facturar, avanzando la frecuencia desde (desde, hasta).</summary>
    Public Shared Function SiguientePeriodo(desde As Date, hasta As Date, meses As Integer) As Date()
        ' Frequencies below 1 count as one month, so a zero or negative Frecuencia still moves the
        ' period forward.
        Dim n As Integer = If(meses < 1, 1, meses)
        'Se avanza manteniendo el largo del período: desde +meses, hasta +meses.
        'Si "hasta" es el último día de su mes, el nuevo "hasta" también se lleva al último día
        'del mes, para no arrastrar la derivación de meses cortos.
        Dim diasMes As Integer = DateTime.DaysInMonth(hasta.Year, hasta.Month)
        ' desde is never snapped; AddMonths only clamps it, so a desde on the 31st with n = 1 can
        ' land on the 30th.
        Dim nuevoDesde As Date = desde.AddMonths(n)
        Dim nuevoHasta As Date = hasta.AddMonths(n)
        ' Snap to the month's end only when the old hasta was its month's last day. Example: a
        ' hasta on the 30th of a 30-day month with n = 1 lands on the 30th of a 31-day month and
        ' becomes the 31st. Without this, a period ending on a short month's last day would keep
        ' the earlier day from then on.
        If hasta.Day = diasMes Then nuevoHasta = New Date(nuevoHasta.Year, nuevoHasta.Month, DateTime.DaysInMonth(nuevoHasta.Year, nuevoHasta.Month))
        Return New Date() {nuevoDesde, nuevoHasta}
    End Function

    Public ReadOnly Property DomicilioCompleto As String
        Get
            ' A blank locality omits the separator, leaving just the address.
            If String.IsNullOrWhiteSpace(Localidad) Then Return Domicilio
            Return Domicilio & " - " & Localidad
        End Get
    End Property
End Class
