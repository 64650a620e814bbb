' Reads and writes customer rows through the Db helper with parameterized SQL. ListarTabla builds
' a display grid with computed labels and totals, while Obtener and ListarConItems turn rows into
' Cliente objects through Mapear. Guardar inserts or updates depending on whether Id is zero. The
' Activo flag separates a soft removal (Baja) from a physical one (Eliminar); the listings show
' only active customers, but Obtener returns any.
Imports System.Data.SqlClient

Public Module ClientesRepo

    Public Function ListarTabla(buscar As String) As DataTable
        ' A null search becomes an empty string and is trimmed. An empty search matches every
        ' active customer; otherwise it matches a substring of the name or of the document number
        ' read as text. Document codes 80, 86 and 96 get a prefix, and any other code gets 'S/I '.
        ' Frequency 5, which has no name, shows as '5 meses'. Próxima factura adds up the active
        ' items, each rounded to two decimals: 3 × 1.333 gives 4.00, and no items gives 0. Se
        ' factura como uses the fantasy name first, then the issuer name, then an empty string.
        Return Db.Consultar(
            "SELECT c.Id,
        c.RazonSocial AS [Razón social],
        CASE c.TipoDoc WHEN 80 THEN 'CUIT ' WHEN 86 THEN 'CUIL ' WHEN 96 THEN 'DNI ' ELSE 'S/I ' END
            + CAST(c.NroDoc AS VARCHAR(20)) AS Documento,
        ci.Descripcion AS [Condición IVA],
        CASE c.Frecuencia WHEN 1 THEN 'Mensual' WHEN 2 THEN 'Bimestral' WHEN 3 THEN 'Trimestral'
                          WHEN 4 THEN 'Cuatrimestral' WHEN 6 THEN 'Semestral' WHEN 12 THEN 'Anual'
                          ELSE CAST(c.Frecuencia AS VARCHAR(5)) + ' meses' END AS Frecuencia,
        CASE WHEN c.ProximoDesde IS NULL THEN '(mes calendario)'
             ELSE CONVERT(VARCHAR(10), c.ProximoDesde, 103) + ' al ' + CONVERT(VARCHAR(10), c.ProximoHasta, 103)
        END AS [Próximo período],
        c.Email,
        (SELECT COUNT(*) FROM ClienteItems i WHERE i.ClienteId = c.Id AND i.Activo = 1) AS Conceptos,
        (SELECT ISNULL(SUM(ROUND(i.Cantidad * i.PrecioUnitario, 2)), 0)
           FROM ClienteItems i WHERE i.ClienteId = c.Id AND i.Activo = 1) AS [Próxima factura],
        ISNULL(nf.Nombre, ISNULL(e.RazonSocial, '')) AS [Se factura como]
   FROM Clientes c
   JOIN CondicionesIva ci ON ci.Id = c.CondicionIva
   LEFT JOIN Emisores e ON e.Id = c.EmisorId
   LEFT JOIN NombresFantasia nf ON nf.Id = c.FantasiaId
  WHERE c.Activo = 1
    AND (@b = '' OR c.RazonSocial LIKE '%' + @b + '%' OR CAST(c.NroDoc AS VARCHAR(20)) LIKE '%' + @b + '%')
  ORDER BY c.RazonSocial",
            Db.P("@b", If(buscar, "").Trim()))
    End Function

    ''' <summary>
    ''' Expects the full Clientes row. Whatsapp is read only when the column exists and is empty
    ''' otherwise. Id, TipoDoc, NroDoc, CondicionIva, Frecuencia and Activo are cast directly, so a
    ''' null in any of them makes the conversion fail.
    ''' </summary>
    Private Function Mapear(r As DataRow) As Cliente
        Return New Cliente With {
            .Id = CInt(r("Id")),
            .RazonSocial = Db.Texto(r("RazonSocial")),
            .TipoDoc = CInt(r("TipoDoc")),
            .NroDoc = CLng(r("NroDoc")),
            .CondicionIva = CInt(r("CondicionIva")),
            .Domicilio = Db.Texto(r("Domicilio")),
            .Localidad = Db.Texto(r("Localidad")),
            .Email = Db.Texto(r("Email")),
            .Whatsapp = If(r.Table.Columns.Contains("Whatsapp"), Db.Texto(r("Whatsapp")), ""),
            .Observaciones = Db.Texto(r("Observaciones")),
            .Frecuencia = CInt(r("Frecuencia")),
            .ProximoDesde = Db.FechaN(r("ProximoDesde")),
            .ProximoHasta = Db.FechaN(r("ProximoHasta")),
            .EmisorId = Db.Entero(r, "EmisorId"),
            .FantasiaId = Db.Entero(r, "FantasiaId"),
            .Activo = CBool(r("Activo"))}
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches; inactive customers are returned as well.
    ''' </summary>
    Public Function Obtener(id As Integer) As Cliente
        Dim dt = Db.Consultar("SELECT * FROM Clientes WHERE Id = @id", Db.P("@id", id))
        If dt.Rows.Count = 0 Then Return Nothing
        Return Mapear(dt.Rows(0))
    End Function

    ''' <summary>Clientes que tienen al menos un concepto activo.</summary>
    Public Function ListarConItems() As List(Of Cliente)
        ' A customer whose items are all inactive is left out, the same rule that makes
        ' ListarTabla show Conceptos = 0.
        Return (From r As DataRow In Db.Consultar(
            "SELECT c.* FROM Clientes c
  WHERE c.Activo = 1 AND EXISTS (SELECT 1 FROM ClienteItems i WHERE i.ClienteId = c.Id AND i.Activo = 1)
  ORDER BY c.RazonSocial").Rows
                Select Mapear(r)).ToList()
    End Function

    Public Function Guardar(c As Cliente) As Integer
        ' One parameter array serves both statements, so the INSERT simply ignores @Id.
        ' RazonSocial must not be null because it is trimmed, while a null Whatsapp becomes empty.
        ' An EmisorId or FantasiaId of zero or less is stored as NULL, which the LEFT JOINs in
        ' ListarTabla tolerate.
        Dim ps = {Db.P("@Id", c.Id), Db.P("@RazonSocial", c.RazonSocial.Trim()), Db.P("@TipoDoc", c.TipoDoc),
            Db.P("@NroDoc", c.NroDoc), Db.P("@CondicionIva", c.CondicionIva), Db.P("@Domicilio", c.Domicilio),
            Db.P("@Localidad", c.Localidad), Db.P("@Email", c.Email), Db.P("@Observaciones", c.Observaciones),
            Db.P("@Whatsapp", If(c.Whatsapp, "").Trim()),
            Db.P("@Frecuencia", c.Frecuencia),
            Db.P("@ProxDesde", c.ProximoDesde), Db.P("@ProxHasta", c.ProximoHasta),
            Db.P("@Emisor", If(c.EmisorId > 0, CObj(c.EmisorId), DBNull.Value)),
            Db.P("@Fantasia", If(c.FantasiaId > 0, CObj(c.FantasiaId), DBNull.Value))}
        ' Id 0 marks a new customer. The generated Id comes back through OUTPUT INSERTED.Id and is
        ' written into the object, so later saves update that row instead of inserting it again.
        If c.Id = 0 Then
            c.Id = CInt(Db.Escalar(
                "INSERT INTO Clientes (RazonSocial, TipoDoc, NroDoc, CondicionIva, Domicilio, Localidad, Email, Observaciones,
                       Frecuencia, ProximoDesde, ProximoHasta, EmisorId, FantasiaId, Whatsapp)
 OUTPUT INSERTED.Id
 VALUES (@RazonSocial, @TipoDoc, @NroDoc, @CondicionIva, @Domicilio, @Localidad, @Email, @Observaciones,
         @Frecuencia, @ProxDesde, @ProxHasta, @Emisor, @Fantasia, @Whatsapp)", ps))
        Else
            ' Activo is not written here, so saving never reactivates or deactivates a customer.
            Db.Ejecutar(
                "UPDATE Clientes SET RazonSocial=@RazonSocial, TipoDoc=@TipoDoc, NroDoc=@NroDoc, CondicionIva=@CondicionIva,
        Domicilio=@Domicilio, Localidad=@Localidad, Email=@Email, Observaciones=@Observaciones,
        Frecuencia=@Frecuencia, ProximoDesde=@ProxDesde, ProximoHasta=@ProxHasta,
        EmisorId=@Emisor, FantasiaId=@Fantasia, Whatsapp=@Whatsapp
  WHERE Id=@Id", ps)
        End If
        Return c.Id
    End Function

    ''' <summary>
    ''' Only the date part is stored; for example, 15/03 at 14:30 is saved as 15/03 at midnight.
    ''' </summary>
    Public Sub ActualizarProximoPeriodo(id As Integer, desde As Date, hasta As Date)
        Db.Ejecutar("UPDATE Clientes SET ProximoDesde = @d, ProximoHasta = @h WHERE Id = @id",
                    Db.P("@d", desde.Date), Db.P("@h", hasta.Date), Db.P("@id", id))
    End Sub

    ''' <summary>
    ''' Soft removal: the row remains for Obtener but disappears from ListarTabla and
    ''' ListarConItems.
    ''' </summary>
    Public Sub Baja(id As Integer)
        Db.Ejecutar("UPDATE Clientes SET Activo = 0 WHERE Id = @id", Db.P("@id", id))
    End Sub

    ''' <summary>
    ''' Physical deletion of the customer row.
    ''' </summary>
    Public Sub Eliminar(id As Integer)
        Db.Ejecutar("DELETE FROM Clientes WHERE Id = @id", Db.P("@id", id))
    End Sub

End Module
