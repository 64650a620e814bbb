' Tracks collections against approved invoices, where an invoice's balance is its total minus
' approved credit notes linked to it minus its non-voided payments. That balance is built from
' shared SQL fragments that assume the outer table alias f, and is spliced into the single-invoice
' balance, the receivables list and the pending totals. Registering a payment first reads the
' balance to reject overpayment, then inserts the row with the next receipt number. Voiding only
' flags a payment, so it drops out of every balance computed afterwards. The remaining methods
' manage the accounts where money is received.
Imports System.Data.SqlClient

Public Module CobrosRepo

    ''' <summary>
    ''' Aggregate of open receivables; both amounts and counts cover only invoices whose balance
    ''' exceeds 0.009, and the overdue figures are the subset whose due date is before today.
    ''' </summary>
    Public Class Totales
        Public Pendiente As Decimal
        Public Vencido As Decimal
        Public CantPendientes As Integer
        Public CantVencidas As Integer
    End Class

    ''' <summary>
    ''' Sums the non-voided payments of the invoice aliased f, yielding 0 instead of NULL when there
    ''' are none, so the subtraction in the balance never turns NULL.
    ''' </summary>
    Private Const SqlCobrado As String = "(SELECT ISNULL(SUM(c.Importe), 0) FROM Cobros c WHERE c.FacturaId = f.Id AND c.Anulado = 0)"

    ''' <summary>
    ''' Approved credit notes linked through FacturaAsociadaId lower the balance just like payments do.
    ''' This also relies on alias f.
    ''' </summary>
    Private Const SqlAcreditado As String = "(SELECT ISNULL(SUM(n.Total), 0) FROM Facturas n WHERE n.FacturaAsociadaId = f.Id AND n.Estado = 'Aprobada' AND n.TipoCbte IN (3,8,13))"

    ''' <summary>
    ''' Builds the display label, e.g. TipoCbte 1, PtoVta 3, Numero 125 gives "Factura A
    ''' 00003-00000125", and TipoCbte 7 gives "Nota de Débito B ..."; types up to 5 are A, up to 10
    ''' are B, the rest C.
    ''' </summary>
    Private Const SqlComprobante As String =
        "CASE WHEN f.TipoCbte IN (2,7,12) THEN 'Nota de Débito ' ELSE 'Factura ' END +
         CASE WHEN f.TipoCbte <= 5 THEN 'A' WHEN f.TipoCbte <= 10 THEN 'B' ELSE 'C' END + ' ' +
         RIGHT(REPLICATE('0', 5) + CAST(f.PtoVta AS VARCHAR(10)), 5) + '-' +
         RIGHT(REPLICATE('0', 8) + CAST(f.Numero AS VARCHAR(20)), 8)"

    Public Function FormasPago() As List(Of Opcion)
        Return New List(Of Opcion) From {
            New Opcion("TRANSFERENCIA", "Transferencia"),
            New Opcion("EFECTIVO", "Efectivo"),
            New Opcion("DEPOSITO", "Depósito bancario"),
            New Opcion("DEBITO", "Tarjeta de débito"),
            New Opcion("CREDITO", "Tarjeta de crédito"),
            New Opcion("MERCADOPAGO", "Mercado Pago / billetera virtual"),
            New Opcion("CHEQUE", "Cheque / e-cheq"),
            New Opcion("OTRO", "Otro")}
    End Function

    ''' <summary>
    ''' Unknown codes come back unchanged, so stored values outside the list still display
    ''' something.
    ''' </summary>
    Public Function NombreForma(ByVal codigo As String) As String
        Dim op = FormasPago().FirstOrDefault(Function(x) CStr(x.Valor) = codigo)
        Return If(op IsNot Nothing, op.Texto, codigo)
    End Function

    ''' <summary>
    ''' Example: Total 1000, one approved credit note of 200 and payments of 300 give 500.
    ''' </summary>
    Public Function Saldo(ByVal facturaId As Integer) As Decimal
        Return CDec(Db.Escalar("SELECT f.Total - " & SqlAcreditado & " - " & SqlCobrado &
                  " FROM Facturas f WHERE f.Id = @id", Db.P("@id", facturaId)))
    End Function

    '███  Cuentas por cobrar  ███
    Public Function ListarFacturas(ByVal estado As String, ByVal buscar As String,
                                   ByVal desde As Date, ByVal hasta As Date) As DataTable
        ' The 0.009 tolerance treats sub-cent residues as paid; any other estado leaves the filter
        ' empty and lists every approved invoice in the date range.
        Dim filtroEstado As String = ""
        Select Case estado
            Case "PENDIENTE" : filtroEstado = " AND x.Saldo > 0.009"
            Case "VENCIDA" : filtroEstado = " AND x.Saldo > 0.009 AND x.Vencimiento < CAST(GETDATE() AS DATE)"
            Case "COBRADA" : filtroEstado = " AND x.Saldo <= 0.009"
        End Select
        ' The derived table computes each invoice's figures once so the outer filter and CASE can
        ' use Saldo by name; credit notes themselves (3,8,13) are excluded, and a missing payment
        ' due date falls back to the invoice date. The Estado CASE checks in order, so an overdue
        ' invoice with any payment shows 'Pago parcial', not 'Vencida'. The search matches a name
        ' substring or the exact number, and an empty search disables it.
        Return Db.Consultar(
            "SELECT x.Id, x.Fecha, x.Vencimiento, x.Comprobante, x.Cliente, x.Total,
        x.Acreditado AS [Notas de crédito], x.Cobrado, x.Saldo,
        CASE WHEN x.Saldo <= 0.009 THEN 'Cobrada'
             WHEN x.Cobrado > 0 THEN 'Pago parcial'
             WHEN x.Vencimiento < CAST(GETDATE() AS DATE) THEN 'Vencida'
             ELSE 'A cobrar' END AS Estado,
        CASE WHEN x.Saldo > 0.009 AND x.Vencimiento < CAST(GETDATE() AS DATE)
             THEN DATEDIFF(DAY, x.Vencimiento, GETDATE()) ELSE NULL END AS [Días vencida],
        x.UltimoCobro AS [Último cobro],
        x.Emisor,
        x.Email
   FROM (SELECT f.Id, f.Fecha, ISNULL(f.FchVtoPago, f.Fecha) AS Vencimiento,
                " & SqlComprobante & " AS Comprobante,
                f.RazonSocial AS Cliente, f.Total, f.Email,
                " & SqlAcreditado & " AS Acreditado,
                " & SqlCobrado & " AS Cobrado,
                f.Total - " & SqlAcreditado & " - " & SqlCobrado & " AS Saldo,
                (SELECT MAX(c.Fecha) FROM Cobros c WHERE c.FacturaId = f.Id AND c.Anulado = 0) AS UltimoCobro,
                ISNULL(nf.Nombre, ISNULL(e.RazonSocial, '')) AS Emisor
           FROM Facturas f
           LEFT JOIN Emisores e ON e.Id = f.EmisorId
           LEFT JOIN NombresFantasia nf ON nf.Id = f.FantasiaId
          WHERE f.Estado = 'Aprobada' AND f.TipoCbte NOT IN (3,8,13)
            AND f.Fecha BETWEEN @d AND @h
            AND (@b = '' OR f.RazonSocial LIKE '%' + @b + '%'
                 OR CAST(f.Numero AS VARCHAR(20)) = @b)) x
  WHERE 1 = 1" & filtroEstado & "
  ORDER BY " & If(estado = "COBRADA", "x.UltimoCobro DESC, x.Fecha DESC", "x.Vencimiento, x.Fecha"),
            Db.P("@d", desde.Date), Db.P("@h", hasta.Date), Db.P("@b", If(buscar, "").Trim()))
    End Function

    Public Function TotalesPendientes() As Totales
        ' Unlike the list, no date range applies here. With no qualifying rows COUNT returns 0 but
        ' a plain SUM returns NULL, which is why CantVenc is checked for DBNull while the other
        ' sums are wrapped in ISNULL.
        Dim r = Db.Consultar(
            "SELECT ISNULL(SUM(x.Saldo), 0) AS Pendiente,
        ISNULL(SUM(CASE WHEN x.Vencimiento < CAST(GETDATE() AS DATE) THEN x.Saldo ELSE 0 END), 0) AS Vencido,
        COUNT(*) AS Cant,
        SUM(CASE WHEN x.Vencimiento < CAST(GETDATE() AS DATE) THEN 1 ELSE 0 END) AS CantVenc
   FROM (SELECT ISNULL(f.FchVtoPago, f.Fecha) AS Vencimiento,
                f.Total - " & SqlAcreditado & " - " & SqlCobrado & " AS Saldo
           FROM Facturas f
          WHERE f.Estado = 'Aprobada' AND f.TipoCbte NOT IN (3,8,13)) x
  WHERE x.Saldo > 0.009").Rows(0)
        Return New Totales With {
            .Pendiente = CDec(r("Pendiente")), .Vencido = CDec(r("Vencido")),
            .CantPendientes = CInt(r("Cant")),
            .CantVencidas = If(IsDBNull(r("CantVenc")), 0, CInt(r("CantVenc")))}
    End Function

    '███  Cobros  ███
    Public Function Registrar(ByVal c As Cobro) As Integer
        ' The 0.009D tolerance mirrors the SQL threshold: with a balance of 500, 500.005 is
        ' accepted but 500.01 is rejected.
        If c.Importe <= 0 Then Throw New Exception("El importe tiene que ser mayor a cero.")
        Dim saldoActual = Saldo(c.FacturaId)
        If c.Importe > saldoActual + 0.009D Then _
            Throw New Exception("El importe (" & Ui.Moneda(c.Importe) & ") es mayor que el saldo de la factura (" & Ui.Moneda(saldoActual) & ").")
        ' The receipt number is the maximum over all rows, voided ones included, plus one,
        ' starting at 1; UPDLOCK and HOLDLOCK keep concurrent inserts from reading the same
        ' maximum. The new Id comes back through OUTPUT, and empty nullable fields are sent as
        ' DBNull.
        Return CInt(Db.Escalar(
            "INSERT INTO Cobros (FacturaId, Fecha, Importe, FormaPago, CuentaId, NumeroOperacion, Banco, Cuotas, Observaciones, ReciboNumero)
 OUTPUT INSERTED.Id
 SELECT @f, @fe, @i, @fp, @cu, @no, @ba, @cq, @ob, ISNULL(MAX(ReciboNumero), 0) + 1 FROM Cobros WITH (UPDLOCK, HOLDLOCK)",
            Db.P("@f", c.FacturaId), Db.P("@fe", c.Fecha.Date), Db.P("@i", c.Importe), Db.P("@fp", c.FormaPago),
            Db.P("@cu", If(c.CuentaId.HasValue, CObj(c.CuentaId.Value), DBNull.Value)),
            Db.P("@no", c.NumeroOperacion), Db.P("@ba", c.Banco),
            Db.P("@cq", If(c.Cuotas.HasValue, CObj(c.Cuotas.Value), DBNull.Value)), Db.P("@ob", c.Observaciones)))
    End Function

    ''' <summary>
    ''' Throws when the Id does not exist; nullable text columns become empty strings and nullable
    ''' numbers or dates become Nothing.
    ''' </summary>
    Public Function Obtener(ByVal id As Integer) As Cobro
        Dim dt = Db.Consultar("SELECT c.*, cu.Nombre AS CuentaNombre FROM Cobros c LEFT JOIN CuentasCobro cu ON cu.Id = c.CuentaId WHERE c.Id = @id",
                              Db.P("@id", id))
        If dt.Rows.Count = 0 Then Throw New Exception("No se encontró el cobro.")
        Dim r = dt.Rows(0)
        Dim c As New Cobro With {
            .Id = CInt(r("Id")),
            .FacturaId = CInt(r("FacturaId")),
            .Fecha = CDate(r("Fecha")),
            .Importe = CDec(r("Importe")),
            .FormaPago = CStr(r("FormaPago"))}
        ' Casting Nothing to Integer? keeps the If typed as nullable; otherwise VB would infer
        ' Integer and store 0 instead of no value.
        c.CuentaId = If(IsDBNull(r("CuentaId")), CType(Nothing, Integer?), CType(CInt(r("CuentaId")), Integer?))
        c.CuentaNombre = If(IsDBNull(r("CuentaNombre")), "", CStr(r("CuentaNombre")))
        c.NumeroOperacion = If(IsDBNull(r("NumeroOperacion")), "", CStr(r("NumeroOperacion")))
        c.Banco = If(IsDBNull(r("Banco")), "", CStr(r("Banco")))
        c.Cuotas = If(IsDBNull(r("Cuotas")), CType(Nothing, Integer?), CType(CInt(r("Cuotas")), Integer?))
        c.Observaciones = If(IsDBNull(r("Observaciones")), "", CStr(r("Observaciones")))
        c.ReciboNumero = CInt(r("ReciboNumero"))
        c.ReciboEnviado = If(IsDBNull(r("ReciboEnviado")), CType(Nothing, Date?), CType(CDate(r("ReciboEnviado")), Date?))
        c.Anulado = CBool(r("Anulado"))
        Return c
    End Function

    ''' <summary>
    ''' Voided payments are included and marked 'ANULADO'; style 103 formats the send date as
    ''' dd/mm/yyyy. Codes without a matching WHEN show as 'Otro'.
    ''' </summary>
    Public Function ListarDeFactura(ByVal facturaId As Integer) As DataTable
        Return Db.Consultar(
            "SELECT c.Id, c.ReciboNumero AS Recibo, c.Fecha, c.Importe,
        CASE c.FormaPago WHEN 'TRANSFERENCIA' THEN 'Transferencia' WHEN 'EFECTIVO' THEN 'Efectivo'
             WHEN 'DEPOSITO' THEN 'Depósito' WHEN 'DEBITO' THEN 'Tarjeta de débito' WHEN 'CREDITO' THEN 'Tarjeta de crédito'
             WHEN 'MERCADOPAGO' THEN 'Mercado Pago' WHEN 'CHEQUE' THEN 'Cheque' ELSE 'Otro' END AS [Forma de pago],
        ISNULL(cu.Nombre, '') AS Cuenta, ISNULL(c.NumeroOperacion, '') AS [Nº operación],
        CASE WHEN c.Anulado = 1 THEN 'ANULADO' WHEN c.ReciboEnviado IS NULL THEN '' ELSE CONVERT(VARCHAR(10), c.ReciboEnviado, 103) END AS [Confirmación enviada]
   FROM Cobros c LEFT JOIN CuentasCobro cu ON cu.Id = c.CuentaId
  WHERE c.FacturaId = @f
  ORDER BY c.Fecha, c.Id",
            Db.P("@f", facturaId))
    End Function

    ''' <summary>
    ''' The row stays, so its receipt number remains used, but every balance query filters Anulado =
    ''' 0 and the invoice's balance rises by that amount.
    ''' </summary>
    Public Sub Anular(ByVal id As Integer)
        Db.Ejecutar("UPDATE Cobros SET Anulado = 1 WHERE Id = @id", Db.P("@id", id))
    End Sub

    ''' <summary>
    ''' Uses the database server's clock, not the client's.
    ''' </summary>
    Public Sub MarcarReciboEnviado(ByVal id As Integer)
        Db.Ejecutar("UPDATE Cobros SET ReciboEnviado = GETDATE() WHERE Id = @id", Db.P("@id", id))
    End Sub

    '███  Cuentas donde se cobra  ███
    Public Function Cuentas(Optional ByVal soloActivas As Boolean = True) As DataTable
        ' Results are sorted by name; pass False to include inactive accounts as well.
        Return Db.Consultar("SELECT Id, Nombre, ISNULL(Detalle, '') AS Detalle, Activa FROM CuentasCobro" &
                            If(soloActivas, " WHERE Activa = 1", "") & " ORDER BY Nombre")
    End Function

    ''' <summary>
    ''' The entry with value 0 is always first, followed by the active accounts in name order.
    ''' </summary>
    Public Function OpcionesCuentas() As List(Of Opcion)
        Dim lista As New List(Of Opcion) From {New Opcion(0, "(sin especificar)")}
        For Each r As DataRow In Cuentas(True).Rows
            lista.Add(New Opcion(CInt(r("Id")), CStr(r("Nombre"))))
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Id 0 means a new account, any other Id updates that row; the name is trimmed and a Nothing
    ''' detail is stored as an empty string.
    ''' </summary>
    Public Sub GuardarCuenta(ByVal id As Integer, ByVal nombre As String, ByVal detalle As String, ByVal activa As Boolean)
        If String.IsNullOrWhiteSpace(nombre) Then Throw New Exception("Ingresá el nombre de la cuenta (por ejemplo: Banco Galicia - CC).")
        If id = 0 Then
            Db.Ejecutar("INSERT INTO CuentasCobro (Nombre, Detalle, Activa) VALUES (@n, @d, @a)",
                Db.P("@n", nombre.Trim()), Db.P("@d", If(detalle, "").Trim()), Db.P("@a", activa))
        Else
            Db.Ejecutar("UPDATE CuentasCobro SET Nombre = @n, Detalle = @d, Activa = @a WHERE Id = @id",
                Db.P("@n", nombre.Trim()), Db.P("@d", If(detalle, "").Trim()), Db.P("@a", activa), Db.P("@id", id))
        End If
    End Sub

End Module
