Imports System.Data.SqlClient

Public Class ClienteItem
    Public Property Id As Integer
    Public Property ClienteId As Integer
    Public Property Descripcion As String = ""
    Public Property Cantidad As Decimal = 1
    Public Property PrecioUnitario As Decimal
    Public Property AlicuotaIva As Decimal
    Public Property Mensual As Boolean = True

End Class

Public Module ItemsRepo
    Public Sub Guardar(i As ClienteItem)
        Dim p = Db.ConParametros(
            Db.P("@cli", SqlDbType.[Int], i.ClienteId),
            Db.P("@d", SqlDbType.NVarChar, i.Descripcion),
            Db.P("@c", SqlDbType.[Decimal], i.Cantidad),
            Db.P("@p", SqlDbType.[Decimal], i.PrecioUnitario),
            Db.P("@a", SqlDbType.[Decimal], i.AlicuotaIva),
            Db.P("@m", SqlDbType.Bit, i.Mensual))
        If i.Id = 0 Then
            ' Id 0 inserts, and the value returned is written back to i.Id so a later save
            ' updates.
            Dim identidad = Db.Ejecutar("INSERT INTO ClienteItems (ClienteId, Descripcion, Cantidad, PrecioUnitario, AlicuotaIva, Mensual) VALUES (@cli, @d, @c, @p, @a, @m)", p)
            i.Id = CInt(identidad)
        Else
            ' ClienteId is not updated, so an item stays with the client it was inserted for.
            Db.Ejecutar("UPDATE ClienteItems SET Descripcion=@d, Cantidad=@c, PrecioUnitario=@p, AlicuotaIva=@a, Mensual=@m WHERE Id=@id",
                p, Db.P("@id", SqlDbType.[Int], i.Id))
        End If
    End Sub

    Public Sub Eliminar(id As Integer)
        Db.Ejecutar("DELETE FROM ClienteItems WHERE Id=@id", Db.P("@id", SqlDbType.[Int], id))
    End Sub

End Module
