''' <summary>
''' Models billing data: ClienteItem is a client's charge line whose Subtotal is computed,
''' FacturaItem is an invoice line whose Subtotal is stored, and Factura is an invoice header with a
''' list of FacturaItem. Factura gets its totals from Items. Alicuotas groups item subtotals by VAT
''' rate and rounds the tax for each group, and CalcularTotales adds those up into Neto, Iva and
''' Total. Call CalcularTotales after Items change, or the stored totals will be stale. Read-only
''' helpers format the letter, the number and the period for display.
''' </summary>
Public Class ClienteItem
    Public Property Id As Integer
    Public Property ClienteId As Integer
    Public Property Descripcion As String = ""
    Public Property Cantidad As Decimal = 1
    Public Property PrecioUnitario As Decimal
    Public Property AlicuotaIva As Decimal = 21
    Public Property Mensual As Boolean = True
    Public Property Activo As Boolean = True
    Public Property Orden As Integer
    Public ReadOnly Property Subtotal As Decimal
        Get
            ' Rounds to 2 decimals with AwayFromZero, so a half always goes up in magnitude
            ' instead of to even; for example 3 × 10.335 = 31.005 becomes 31.01.
            Return Math.Round(Cantidad * PrecioUnitario, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property
End Class

Public Class FacturaItem
    Public Property Id As Integer
    Public Property FacturaId As Integer
    Public Property Descripcion As String = ""
    Public Property Cantidad As Decimal
    Public Property PrecioUnitario As Decimal
    Public Property AlicuotaIva As Decimal
    ''' <summary>
    ''' Stored, not derived from Cantidad and PrecioUnitario; Alicuotas and CalcularTotales sum it
    ''' as is, so it must be filled before totals are computed.
    ''' </summary>
    Public Property Subtotal As Decimal
    Public Property ItemOrigenId As Integer?
    Public Property Mensual As Boolean
End Class

Public Class AlicuotaTotal
    Public Property Alicuota As Decimal
    Public Property Base As Decimal
    Public Property Importe As Decimal
End Class

Public Class Factura
    Public Property Id As Integer
    Public Property ClienteId As Integer
    Public Property Periodo As String = ""
    Public Property Fecha As Date = Date.Today
    Public Property TipoCbte As Integer
    Public Property PtoVta As Integer
    Public Property Numero As Long
    Public Property DocTipo As Integer
    Public Property DocNro As Long
    Public Property CondicionIvaReceptor As Integer
    Public Property RazonSocial As String = ""
    Public Property Domicilio As String = ""
    Public Property Email As String = ""
    Public Property Concepto As Integer = 2
    Public Property FchServDesde As Date?
    Public Property FchServHasta As Date?
    Public Property FchVtoPago As Date?
    Public Property Neto As Decimal
    Public Property Iva As Decimal
    Public Property Total As Decimal
    Public Property Cae As String = ""
    Public Property CaeVto As Date?
    Public Property Estado As String = "Pendiente"
    Public Property Mensaje As String = ""
    Public Property RutaPdf As String = ""
    Public Property EmailEnviado As Date?
    Public Property WhatsappEnviado As Date?
    Public Property FacturaAsociadaId As Integer?   ' para Nota de Crédito
    Public Property Asociada As Factura    ' cargado al consultar una NC
    Public Property Observaciones As String = ""
    Public Property EmisorId As Integer
    Public Property FantasiaId As Integer
    Public Property CuitEmisor As Long
    Public ReadOnly Property EsNotaCredito As Boolean
        Get
            ' True only for the three credit note types; every other TipoCbte is false.
            Return TipoCbte = Cbte.CreditoA OrElse TipoCbte = Cbte.CreditoB OrElse TipoCbte = Cbte.CreditoC
        End Get
    End Property
    Public Property Items As New List(Of FacturaItem)

    Public ReadOnly Property Letra As String
        Get
            Return Catalogos.LetraDe(TipoCbte)
        End Get
    End Property

    Public ReadOnly Property NumeroFormateado As String
        Get
            ' Pads the point of sale to 5 digits and the number to 8, so PtoVta 3 and Numero 125
            ' give "00003-00000125"; longer values are not cut.
            Return PtoVta.ToString("00000") & "-" & Numero.ToString("00000000")
        End Get
    End Property

    Public ReadOnly Property PeriodoTexto As String
        Get
            ' A full service date range takes precedence over Periodo; if either date is missing,
            ' the code falls back to Periodo.
            If FchServDesde IsNot Nothing AndAlso FchServHasta IsNot Nothing Then
                Return FchServDesde.Value.ToString("dd/MM/yyyy") & " al " & FchServHasta.Value.ToString("dd/MM/yyyy")
            End If
            ' A 6-character Periodo is read as yyyyMM and shown as MM/yyyy; any other length,
            ' including empty, is returned unchanged.
            If Periodo IsNot Nothing AndAlso Periodo.Length = 6 Then _
                Return Periodo.Substring(4, 2) & "/" & Periodo.Substring(0, 4)
            Return Periodo
        End Get
    End Property

    ' Desglose por alícuota. El IVA se calcula POR ALÍCUOTA (no sobre el total de la
    ' factura): un mix 21%+10,5% cada alícuota redondea aparte. La suma del desglose
    ' SIEMPRE es igual al IVA mostrado, así el PDF nunca se contradice.
    Public Function Alicuotas() As List(Of AlicuotaTotal)
        Dim res As New List(Of AlicuotaTotal)
        ' Letter C gets an empty breakdown, so CalcularTotales leaves Iva at 0 and Total equal to
        ' Neto.
        If Me.Letra = "C" Then Return res
        ' Items sharing a rate form one group, and descending order lists 21 before 10.5.
        For Each g In Items.GroupBy(Function(i) i.AlicuotaIva).OrderByDescending(Function(x) x.Key)
            Dim b As Decimal = g.Sum(Function(i) i.Subtotal)
            ' For example, a base of 100.05 at 21% gives 21.0105, which is stored as 21.01.
            res.Add(New AlicuotaTotal With {
                .Alicuota = g.Key,
                .Base = b,
                .Importe = Math.Round(b * g.Key / 100D, 2, MidpointRounding.AwayFromZero)})
        Next
        Return res
    End Function

    ' Refresca Neto/Iva/Total a partir de los items.
    Public Sub CalcularTotales()
        Neto = Items.Sum(Function(i) i.Subtotal)
        ' Sums the amounts already rounded per rate instead of applying a rate to Neto, so Iva
        ' always equals the sum of the breakdown.
        Iva = Alicuotas().Sum(Function(a) a.Importe)
        Total = Neto + Iva
    End Sub
End Class
