' Manages each customer's billing items in ClienteItems. An item is either monthly (Mensual = 1),
' which stays from invoice to invoice, or one-off, which applies only to the next invoice. Both
' listings put monthly items first, then sort by Orden and Id. After invoicing, EliminarFacturados
' deletes the one-off items that were billed, and AumentarPrecios raises monthly prices across the
' board.
Imports System.Data.SqlClient

Public Module ItemsRepo

    Public Function ListarTabla(clienteId As Integer) As DataTable
        ' Subtotal uses the same two-decimal rounding as the Próxima factura total in
        ' ClientesRepo, so each row adds up to that figure.
        Return Db.Consultar(
            "SELECT Id,
        Descripcion AS [Descripción],
        Cantidad,
        PrecioUnitario AS [Precio unit.],
        AlicuotaIva AS [IVA %],
        CAST(ROUND(Cantidad * PrecioUnitario, 2) AS DECIMAL(18,2)) AS Subtotal,
        CASE Mensual WHEN 1 THEN 'Mensual (fijo)' ELSE 'Solo próxima factura' END AS Tipo
   FROM ClienteItems
  WHERE ClienteId = @c AND Activo = 1
  ORDER BY Mensual DESC, Orden, Id",
            Db.P("@c", clienteId))
    End Function

    ''' <summary>
    ''' Cantidad, PrecioUnitario and AlicuotaIva are read as Decimal so that amounts avoid
    ''' floating-point drift.
    ''' </summary>
    Private Function Mapear(r As DataRow) As ClienteItem
        Return New ClienteItem With {
            .Id = CInt(r("Id")),
            .ClienteId = CInt(r("ClienteId")),
            .Descripcion = Db.Texto(r("Descripcion")),
            .Cantidad = CDec(r("Cantidad")),
            .PrecioUnitario = CDec(r("PrecioUnitario")),
            .AlicuotaIva = CDec(r("AlicuotaIva")),
            .Mensual = CBool(r("Mensual")),
            .Activo = CBool(r("Activo")),
            .Orden = CInt(r("Orden"))}
    End Function

    Public Function Listar(clienteId As Integer) As List(Of ClienteItem)
        Return (From r As DataRow In Db.Consultar(
            "SELECT * FROM ClienteItems WHERE ClienteId = @c AND Activo = 1 ORDER BY Mensual DESC, Orden, Id",
            Db.P("@c", clienteId)).Rows Select Mapear(r)).ToList()
    End Function

    ''' <summary>
    ''' Does not filter by Activo, unlike Listar.
    ''' </summary>
    Public Function Obtener(id As Integer) As ClienteItem
        Dim dt = Db.Consultar("SELECT * FROM ClienteItems WHERE Id = @id", Db.P("@id", id))
        If dt.Rows.Count = 0 Then Return Nothing
        Return Mapear(dt.Rows(0))
    End Function

    ''' <summary>
    ''' The insert leaves Orden and Activo to the table. The update never changes ClienteId, so an
    ''' item cannot move to another customer. Descripcion must not be null because it is trimmed.
    ''' </summary>
    Public Sub Guardar(i As ClienteItem)
        Dim ps = {Db.P("@Id", i.Id), Db.P("@ClienteId", i.ClienteId), Db.P("@Descripcion", i.Descripcion.Trim()),
            Db.P("@Cantidad", i.Cantidad), Db.P("@PrecioUnitario", i.PrecioUnitario),
            Db.P("@AlicuotaIva", i.AlicuotaIva), Db.P("@Mensual", i.Mensual)}
        If i.Id = 0 Then
            i.Id = CInt(Db.Escalar(
                "INSERT INTO ClienteItems (ClienteId, Descripcion, Cantidad, PrecioUnitario, AlicuotaIva, Mensual)
 OUTPUT INSERTED.Id VALUES (@ClienteId, @Descripcion, @Cantidad, @PrecioUnitario, @AlicuotaIva, @Mensual)", ps))
        Else
            Db.Ejecutar(
                "UPDATE ClienteItems SET Descripcion=@Descripcion, Cantidad=@Cantidad, PrecioUnitario=@PrecioUnitario,
        AlicuotaIva=@AlicuotaIva, Mensual=@Mensual WHERE Id=@Id", ps)
        End If
    End Sub

    Public Sub Eliminar(id As Integer)
        Db.Ejecutar("DELETE FROM ClienteItems WHERE Id = @id", Db.P("@id", id))
    End Sub

    ''' <summary>Tras facturar: borra físicamente los conceptos 'solo próxima factura' ya facturados;
    '''   los mensuales (fijos) quedan.</summary>
    Public Sub EliminarFacturados(ids As IEnumerable(Of Integer))
        ' The sequence is materialized once. An empty list returns early because "IN ()" is not
        ' valid SQL.
        Dim lista = ids.ToList()
        If lista.Count = 0 Then Return
        ' The Integer ids are joined as text, so {5, 9} becomes "IN (5,9)". Because of Mensual =
        ' 0, any monthly ids in the list are left untouched.
        Db.Ejecutar("DELETE FROM ClienteItems WHERE Mensual = 0 AND Id IN (" &
                    String.Join(",", lista) & ")")
    End Sub

    ''' <summary>Aumenta el precio de los conceptos MENSUALES (fijos) en un porcentaje.</summary>
    Public Function AumentarPrecios(porcentaje As Decimal, Optional clienteId As Integer = 0) As Integer
        ' A clienteId of 0 applies the raise to every customer. The result is rounded to two
        ' decimals: 10 on 150.00 gives 165.00, and 7.5 on 99.99 gives 107.49. A negative
        ' percentage lowers prices.
        Return Db.Ejecutar(
            "UPDATE ClienteItems SET PrecioUnitario = ROUND(PrecioUnitario * (1 + @p / 100.0), 2)
  WHERE Activo = 1 AND Mensual = 1 AND (@c = 0 OR ClienteId = @c)",
            Db.P("@p", porcentaje), Db.P("@c", clienteId))
    End Function

End Module
