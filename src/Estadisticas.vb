' Aggregates approved invoices for the statistics screen: monthly and yearly totals, a period
' summary, top clients, an unsent count, a detailed listing and VAT per rate. Every query starts
' from the same conditions: Estado = 'Aprobada', then the optional issuer clause from FiltroSql,
' then a date condition. Most sums multiply by Signo so that types 3, 8 and 13 subtract.
' FiltroEmisor is shared module state, so setting it changes every later call until it is reset.
' Listado instead returns stored amounts unsigned and leaves the sign to FilaListado.Factor.
Imports System.Data.SqlClient

''' <summary>Cálculos para la solapa de estadísticas. Todos los importes
''' toman sólo las facturas aprobadas, netos de las notas de crédito.</summary>
Public Module Estadisticas

    ''' <summary>Factor de cada comprobante: las notas de crédito restan.</summary>
    Public Const Signo As String = "(CASE WHEN f.TipoCbte IN (3,8,13) THEN -1 ELSE 1 END)"

    ''' <summary>En una instalación multiempresa permite acotar todas las
    ''' estadísticas a un emisor; 0 significa todas juntas.</summary>
    Public Property FiltroEmisor As Integer

    ''' <summary>
    ''' Builds the clause that is appended right after the Estado condition in each query. Zero or a
    ''' negative value gives an empty string, so no issuer restriction applies; FiltroEmisor = 4
    ''' gives " AND f.EmisorId = 4".
    ''' </summary>
    Private Function FiltroSql() As String
        If FiltroEmisor <= 0 Then Return ""
        Return " AND f.EmisorId = " & FiltroEmisor.ToString
    End Function

    ''' <summary>
    ''' Compares against the Cbte constants, whereas the SQL in this module lists 3, 8 and 13
    ''' literally, so a change to credit-note types must touch both.
    ''' </summary>
    Public Function EsNotaCredito(tipoCbte As Integer) As Boolean
        Return tipoCbte = Cbte.CreditoA OrElse tipoCbte = Cbte.CreditoB OrElse tipoCbte = Cbte.CreditoC
    End Function

    ''' <summary>Totales por mes, en índice 0..11, de un año dado.</summary>
    Public Function PorMes(anio As Integer) As Decimal()
        ' Every month starts at zero, so months with no approved invoices come back as 0 rather
        ' than missing.
        Dim meses(11) As Decimal
        Dim dt = Db.Consultar("SELECT MONTH(f.Fecha) AS Mes, SUM(" & Signo & " * f.Total) AS Total
   FROM Facturas f
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND YEAR(f.Fecha) = @a
  GROUP BY MONTH(f.Fecha)", Db.P("@a", anio))
        For Each r As DataRow In dt.Rows
            ' MONTH returns 1 to 12 and is shifted down by one for the index, so March (3) lands
            ' in meses(2).
            meses(CInt(r("Mes")) - 1) = CDec(r("Total"))
        Next
        Return meses
    End Function

    ''' <summary>Totales por año, desde "hasta" para atrás, cantidad años.</summary>
    Public Function PorAnio(hasta As Integer, Optional cantidad As Integer = 6) As SortedDictionary(Of Integer, Decimal)
        ' Every year of the window is pre-seeded with zero so that years without sales still
        ' appear; with cantidad = 6 the keys run from hasta - 5 to hasta.
        Dim anios As New SortedDictionary(Of Integer, Decimal)
        ' When cantidad is zero or less, the loop does not run and @d ends up above @h, so BETWEEN
        ' matches nothing and an empty dictionary is returned.
        For y = hasta - cantidad + 1 To hasta
            anios(y) = 0D
        Next
        Dim dt = Db.Consultar("SELECT YEAR(f.Fecha) AS Anio, SUM(" & Signo & " * f.Total) AS Total
   FROM Facturas f
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND YEAR(f.Fecha) BETWEEN @d AND @h
  GROUP BY YEAR(f.Fecha)", Db.P("@d", hasta - cantidad + 1), Db.P("@h", hasta))
        For Each r As DataRow In dt.Rows
            ' Query rows overwrite the zero placeholders, and SortedDictionary keeps the years in
            ' ascending order.
            anios(CInt(r("Anio"))) = CDec(r("Total"))
        Next
        Return anios
    End Function

    ''' <summary>
    ''' Total is net of credit notes; TotalNotasCredito is the unsigned sum of the credit notes
    ''' alone. For example, invoices of 100 and 100 plus a credit note of 30 give Total 170,
    ''' Facturas 2, NotasCredito 1 and TotalNotasCredito 30.
    ''' </summary>
    Public Class Resumen
        Public Total As Decimal
        Public Facturas As Integer
        Public NotasCredito As Integer
        Public TotalNotasCredito As Decimal
        Public Clientes As Integer
    End Class

    ''' <summary>Resumen del período dentro del rango (inclusive).</summary>
    Public Function ResumenEntre(desde As Date, hasta As Date) As Resumen
        ' With no matching rows, SUM yields NULL. ISNULL covers both amounts, the two counts are
        ' checked with IsDBNull below, and COUNT DISTINCT already gives 0. Both dates are
        ' truncated to midnight before binding.
        Dim r = Db.Consultar("SELECT ISNULL(SUM(" & Signo & " * f.Total), 0) AS Total,
        SUM(CASE WHEN f.TipoCbte IN (3,8,13) THEN 0 ELSE 1 END) AS Facturas,
        SUM(CASE WHEN f.TipoCbte IN (3,8,13) THEN 1 ELSE 0 END) AS NotasCredito,
        ISNULL(SUM(CASE WHEN f.TipoCbte IN (3,8,13) THEN f.Total ELSE 0 END), 0) AS TotalNC,
        COUNT(DISTINCT f.ClienteId) AS Clientes
   FROM Facturas f
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND f.Fecha BETWEEN @d AND @h",
            Db.P("@d", desde.Date), Db.P("@h", hasta.Date)).Rows(0)
        Return New Resumen With {
            .Total = CDec(r("Total")),
            .Facturas = If(IsDBNull(r("Facturas")), 0, CInt(r("Facturas"))),
            .NotasCredito = If(IsDBNull(r("NotasCredito")), 0, CInt(r("NotasCredito"))),
            .TotalNotasCredito = CDec(r("TotalNC")),
            .Clientes = CInt(r("Clientes"))}
    End Function

    ''' <summary>Los clientes que más facturaron en el rango.</summary>
    Public Function TopClientes(desde As Date, hasta As Date, Optional cantidad As Integer = 8) As DataTable
        ' Groups by client id but shows MAX(RazonSocial), so a client stored under several names
        ' appears under the alphabetically last one. Comprobantes counts only non-credit
        ' documents, while the ordering uses the net total, highest first, cut at cantidad rows.
        Return Db.Consultar("SELECT TOP (@n) MAX(f.RazonSocial) AS Cliente,
        SUM(CASE WHEN f.TipoCbte IN (3,8,13) THEN 0 ELSE 1 END) AS Comprobantes,
        SUM(" & Signo & " * f.Total) AS Total
   FROM Facturas f
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND f.Fecha BETWEEN @d AND @h
  GROUP BY f.ClienteId
  ORDER BY SUM(" & Signo & " * f.Total) DESC",
                Db.P("@n", cantidad), Db.P("@d", desde.Date), Db.P("@h", hasta.Date))
    End Function

    ''' <summary>Cuántas facturas aprobadas del rango quedan sin enviar
    ''' por correo.</summary>
    Public Function SinEnviar(desde As Date, hasta As Date) As Integer
        ' A NULL EmailEnviado counts as not sent; there is no type filter, so credit notes are
        ' counted too.
        Return CInt(Db.Escalar("SELECT COUNT(*) FROM Facturas f
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND f.EmailEnviado IS NULL AND f.Fecha BETWEEN @d AND @h",
            Db.P("@d", desde.Date), Db.P("@h", hasta.Date)))
    End Function

    ''' <summary>Fila del listado que se exporta a Excel o imprime.</summary>
    Public Class FilaListado
        ''' <summary>
        ''' The fields map one to one onto the columns selected in Listado, except CondicionIva,
        ''' which is filled from CondicionIvaReceptor.
        ''' </summary>
        Public Fecha As Date
        Public TipoCbte As Integer
        Public PtoVta As Integer
        Public Numero As Long
        Public RazonSocial As String
        Public DocTipo As Integer
        Public DocNro As Long
        Public CondicionIva As Integer
        Public Neto As Decimal
        Public Iva As Decimal
        Public Total As Decimal
        Public Cae As String
        Public EmisorId As Integer
        Public CuitEmisor As Long
        Public Emisor As String = ""

        Public ReadOnly Property Comprobante As String
            Get
                Return Catalogos.NombreComprobante(TipoCbte)
            End Get
        End Property
        Public ReadOnly Property NumeroTexto As String
            Get
                ' Pads the point of sale to five digits and the number to eight, so PtoVta 3 with
                ' Numero 125 gives "00003-00000125".
                Return PtoVta.ToString("00000") & "-" & Numero.ToString("00000000")
            End Get
        End Property
        Public ReadOnly Property Documento As String
            Get
                ' Types 80 and 86 go through the CUIT formatter; any other type shows the plain
                ' number, or "-" when it is zero.
                If DocTipo = 80 OrElse DocTipo = 86 Then Return Catalogos.FormatearCuit(DocNro)
                If DocNro = 0 Then Return "-"
                Return DocNro.ToString
            End Get
        End Property
        Public ReadOnly Property Factor As Integer
            Get
                ' Multiply Neto, Iva or Total by this factor to obtain signed amounts, because
                ' Listado returns them as stored.
                Return If(EsNotaCredito(TipoCbte), -1, 1)
            End Get
        End Property
    End Class

    ''' <summary>Todos los comprobantes aprobados del rango, con o sin las
    ''' notas de crédito. Los importes vienen tal como están guardados;
    ''' Factor indica el signo de cada fila.</summary>
    Public Function Listado(desde As Date, hasta As Date, incluirNc As Boolean) As List(Of FilaListado)
        ' The LEFT JOIN keeps invoices without a matching issuer. Those rows get Emisor "" and a
        ' CUIT taken from f.CuitEmisor, or 0 if that is also NULL; ordering by e.RazonSocial
        ' groups the rows per issuer.
        Dim dt = Db.Consultar("SELECT f.Fecha, f.TipoCbte, f.PtoVta, f.Numero, f.RazonSocial, f.DocTipo, f.DocNro, f.CondicionIvaReceptor,
        f.Neto, f.Iva, f.Total, f.CAE, ISNULL(f.EmisorId, 0) AS EmisorId, ISNULL(e.Cuit, ISNULL(f.CuitEmisor, 0)) AS CuitEmisor,
        ISNULL(e.RazonSocial, '') AS Emisor
   FROM Facturas f
   LEFT JOIN Emisores e ON e.Id = f.EmisorId
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND f.Fecha BETWEEN @d AND @h" &
            If(incluirNc, "", " AND f.TipoCbte NOT IN (3,8,13)") & "
  ORDER BY e.RazonSocial, f.Fecha, f.TipoCbte, f.PtoVta, f.Numero",
            Db.P("@d", desde.Date), Db.P("@h", hasta.Date))
        Dim filas = New List(Of FilaListado)
        For Each r As DataRow In dt.Rows
            filas.Add(New FilaListado With {
                .Fecha = CDate(r("Fecha")), .TipoCbte = CInt(r("TipoCbte")),
                .PtoVta = CInt(r("PtoVta")), .Numero = CLng(r("Numero")),
                .RazonSocial = CStr(r("RazonSocial")), .DocTipo = CInt(r("DocTipo")),
                .DocNro = CLng(r("DocNro")), .CondicionIva = CInt(r("CondicionIvaReceptor")),
                .Neto = CDec(r("Neto")), .Iva = CDec(r("Iva")), .Total = CDec(r("Total")),
                .Cae = If(IsDBNull(r("CAE")), "", CStr(r("CAE"))), .EmisorId = CInt(r("EmisorId")),
                .CuitEmisor = CLng(r("CuitEmisor")), .Emisor = CStr(r("Emisor"))})
        Next
        Return filas
    End Function

    ''' <summary>Neto e IVA por alícuota, netos de notas de crédito, para
    ''' el detalle impositivo del rango; 11, 12 y 13 no llevan IVA.</summary>
    Public Function IvaPorAlicuota(desde As Date, hasta As Date, incluirNc As Boolean) As SortedDictionary(Of Decimal, Decimal())
        ' Works from the detail lines rather than invoice totals. IVA is recomputed per line as
        ' Subtotal × rate / 100, rounded to two decimals, then signed and summed: a line of 100 at
        ' 21 adds 21.00, and a credit-note line of 50 at 21 subtracts 10.50.
        Dim dt = Db.Consultar("SELECT d.AlicuotaIva, SUM((CASE WHEN f.TipoCbte IN (3,8,13) THEN -1 ELSE 1 END) * d.Subtotal) AS Neto,
        SUM((CASE WHEN f.TipoCbte IN (3,8,13) THEN -1 ELSE 1 END) * ROUND(d.Subtotal * d.AlicuotaIva / 100, 2)) AS Iva
   FROM FacturaDetalle d JOIN Facturas f ON f.Id = d.FacturaId
  WHERE f.Estado = 'Aprobada'" & FiltroSql() & " AND f.TipoCbte NOT IN (11,12,13) AND f.Fecha BETWEEN @d AND @h" &
            If(incluirNc, "", " AND f.TipoCbte NOT IN (3,8,13)") & "
  GROUP BY d.AlicuotaIva ORDER BY d.AlicuotaIva",
            Db.P("@d", desde.Date), Db.P("@h", hasta.Date))
        Dim porAlicuota As New SortedDictionary(Of Decimal, Decimal())
        For Each r As DataRow In dt.Rows
            ' Keyed by rate; element 0 holds the net amount and element 1 the VAT.
            porAlicuota(CDec(r("AlicuotaIva"))) = New Decimal() {CDec(r("Neto")), CDec(r("Iva"))}
        Next
        Return porAlicuota
    End Function

End Module
