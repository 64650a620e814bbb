Imports System.Data.SqlClient

Public Class Cliente
    Public Property Id As Integer
    Public Property EmisorId As Integer
    Public Property FantasiaId As Integer
    Public Property RazonSocial As String = ""
    Public Property TipoDoc As Integer = 99
    Public Property NroDoc As Long
    Public Property CondicionIva As Integer
    Public Property Domicilio As String = ""
    Public Property Localidad As String = ""
    Public Property Email As String = ""
    Public Property Whatsapp As String = ""
    Public Property Observaciones As String = ""
    Public Property Frecuencia As Integer = 1
    Public Property ProximoDesde As Date?
    Public Property ProximoHasta As Date?
    Public Property Activo As Boolean = True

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

End Class

Public Module ClientesRepo
    Public Sub Guardar(c As Cliente)
        Dim pDesde = Db.P("@desde", SqlDbType.Date)
        pDesde.Value = If(c.ProximoDesde.HasValue, CObj(c.ProximoDesde.Value), DBNull.Value)
        Dim pHasta = Db.P("@hasta", SqlDbType.Date)
        pHasta.Value = If(c.ProximoHasta.HasValue, CObj(c.ProximoHasta.Value), DBNull.Value)
        Dim pFant = Db.P("@fant", SqlDbType.[Int])
        ' A FantasiaId of 0 means none and is stored as NULL, not 0.
        pFant.Value = If(c.FantasiaId = 0, CObj(DBNull.Value), c.FantasiaId)

        Dim p = Db.ConParametros(
            Db.P("@emisor", SqlDbType.[Int], c.EmisorId),
            pFant,
            Db.P("@razon", SqlDbType.NVarChar, c.RazonSocial),
            Db.P("@td", SqlDbType.[Int], c.TipoDoc),
            Db.P("@nd", SqlDbType.BigInt, c.NroDoc),
            Db.P("@civa", SqlDbType.[Int], c.CondicionIva),
            Db.P("@dom", SqlDbType.NVarChar, c.Domicilio),
            Db.P("@loc", SqlDbType.NVarChar, c.Localidad),
            Db.P("@email", SqlDbType.NVarChar, c.Email),
            Db.P("@wa", SqlDbType.NVarChar, c.Whatsapp),
            Db.P("@obs", SqlDbType.NVarChar, c.Observaciones),
            Db.P("@frec", SqlDbType.[Int], c.Frecuencia),
            pDesde,
            pHasta,
            Db.P("@act", SqlDbType.Bit, c.Activo))

        If c.Id = 0 Then
            ' Id 0 means not yet stored. The value from Ejecutar is written back to c.Id, so
            ' saving the same object again updates instead of inserting twice.
            Dim identidad = Db.Ejecutar("INSERT INTO Clientes (EmisorId, FantasiaId, RazonSocial, TipoDoc, NroDoc, CondicionIva, Domicilio, Localidad, Email, Whatsapp, Observaciones, Frecuencia, ProximoDesde, ProximoHasta, Activo) VALUES (@emisor, @fant, @razon, @td, @nd, @civa, @dom, @loc, @email, @wa, @obs, @frec, @desde, @hasta, @act)", p)
            c.Id = CInt(identidad)
        Else
            ' @id is added apart from p because the insert has no use for it. This rewrites every
            ' column, EmisorId included.
            Db.Ejecutar("UPDATE Clientes SET EmisorId=@emisor, FantasiaId=@fant, RazonSocial=@razon, TipoDoc=@td, NroDoc=@nd, CondicionIva=@civa, Domicilio=@dom, Localidad=@loc, Email=@email, Whatsapp=@wa, Observaciones=@obs, Frecuencia=@frec, ProximoDesde=@desde, ProximoHasta=@hasta, Activo=@act WHERE Id=@id",
                p, Db.P("@id", SqlDbType.[Int], c.Id))
        End If
    End Sub

    Public Sub Eliminar(id As Integer)
        Db.Ejecutar("DELETE FROM Clientes WHERE Id=@id", Db.P("@id", SqlDbType.[Int], id))
    End Sub

End Module
