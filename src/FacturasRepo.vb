' Stores and reads invoices, credit notes and debit notes in the Facturas table, with their detail
' lines in FacturaDetalle, all through the Db helper. Insertar writes a header and its items in
' one transaction and sets the new Id on the passed object. Later updates stamp the authorization
' result, the PDF path and the mail or WhatsApp send times on that row. Obtener rebuilds a Factura
' with its items and its linked invoice. ListarTabla feeds a grid. YaFacturado and TotalAcreditado
' count only rows in state 'Aprobada', treating types 1, 6 and 11 as invoices and 3, 8 and 13 as
' credit notes.
Option Strict On

Imports System.Data.SqlClient

Public Module FacturasRepo

    ''' <summary> Inserta la factura + sus ítems en una transacción. Devuelve el Id. </summary>
    Public Function Insertar(f As Factura) As Integer
        ' BeginTransaction needs an open connection, so NuevaConexion must return one that is
        ' already open.
        Using cn = Db.NuevaConexion()
            Using tx = cn.BeginTransaction()
                Try
                    ' OUTPUT INSERTED.Id returns the new row's identity as a one-row result, which
                    ' ExecuteScalar reads. The command carries tx because SqlClient rejects
                    ' commands without it while a transaction is pending on the connection.
                    Using cmd = New SqlCommand("INSERT INTO Facturas (ClienteId, Periodo, Fecha, TipoCbte, PtoVta, Numero, DocTipo, DocNro, CondicionIvaReceptor,
                       RazonSocial, Domicilio, Email, Concepto, FchServDesde, FchServHasta, FchVtoPago,
                       Neto, Iva, Total, Estado, Mensaje, FacturaAsociadaId, Observaciones, EmisorId, FantasiaId, CuitEmisor)
 OUTPUT INSERTED.Id
 VALUES (@ClienteId, @Periodo, @Fecha, @TipoCbte, @PtoVta, @Numero, @DocTipo, @DocNro, @CondIva,
         @RazonSocial, @Domicilio, @Email, @Concepto, @Desde, @Hasta, @VtoPago,
         @Neto, @Iva, @Total, @Estado, @Mensaje, @Asoc, @Obs, @Emisor, @Fantasia, @CuitEm)", cn, tx)
                        ' EmisorId, FantasiaId and CuitEmisor are stored as NULL when zero or
                        ' negative, so an unset value of 0 never reaches those columns.
                        cmd.Parameters.AddRange({Db.P("@ClienteId", f.ClienteId), Db.P("@Periodo", f.Periodo),
                            Db.P("@Fecha", f.Fecha), Db.P("@TipoCbte", f.TipoCbte), Db.P("@PtoVta", f.PtoVta),
                            Db.P("@Numero", f.Numero), Db.P("@DocTipo", f.DocTipo), Db.P("@DocNro", f.DocNro),
                            Db.P("@CondIva", f.CondicionIvaReceptor), Db.P("@RazonSocial", f.RazonSocial),
                            Db.P("@Domicilio", f.Domicilio), Db.P("@Email", f.Email), Db.P("@Concepto", f.Concepto),
                            Db.P("@Desde", f.FchServDesde), Db.P("@Hasta", f.FchServHasta), Db.P("@VtoPago", f.FchVtoPago),
                            Db.P("@Neto", f.Neto), Db.P("@Iva", f.Iva), Db.P("@Total", f.Total),
                            Db.P("@Estado", f.Estado), Db.P("@Mensaje", f.Mensaje), Db.P("@Asoc", f.FacturaAsociadaId),
                            Db.P("@Obs", f.Observaciones),
                            Db.P("@Emisor", If(f.EmisorId > 0, CType(f.EmisorId, Object), DBNull.Value)),
                            Db.P("@Fantasia", If(f.FantasiaId > 0, CType(f.FantasiaId, Object), DBNull.Value)),
                            Db.P("@CuitEm", If(f.CuitEmisor > 0, CType(f.CuitEmisor, Object), DBNull.Value))})
                        ' f.Id is set before the item loop so each detail row can reference it. If
                        ' a later insert fails, the rollback discards the row but f.Id keeps the
                        ' discarded value.
                        f.Id = CInt(cmd.ExecuteScalar())
                    End Using
                    ' An empty Items collection commits the header alone.
                    For Each it In f.Items
                        Using cmd = New SqlCommand("INSERT INTO FacturaDetalle (FacturaId, Descripcion, Cantidad, PrecioUnitario, AlicuotaIva, Subtotal, ItemOrigenId, Mensual)
 VALUES (@F, @D, @C, @P, @A, @S, @O, @M)", cn, tx)
                            cmd.Parameters.AddRange({Db.P("@F", f.Id), Db.P("@D", it.Descripcion),
                                Db.P("@C", it.Cantidad), Db.P("@P", it.PrecioUnitario), Db.P("@A", it.AlicuotaIva),
                                Db.P("@S", it.Subtotal), Db.P("@O", it.ItemOrigenId), Db.P("@M", it.Mensual)})
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    tx.Commit()
                Catch
                    ' An error in the header or in any item undoes every insert. The bare Throw
                    ' then rethrows the original exception, with its stack trace, to the caller.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        Return f.Id
    End Function

    Public Sub ActualizarResultado(f As Factura)
        ' Overwrites only the authorization fields and RutaPdf of row f.Id and leaves the other
        ' columns unchanged. If no row has that Id, the update changes nothing.
        Db.Ejecutar("UPDATE Facturas SET Numero=@Numero, CAE=@Cae, CAEVto=@CaeVto, Estado=@Estado, Mensaje=@Mensaje, RutaPdf=@Ruta
  WHERE Id=@Id", {Db.P("@Id", f.Id), Db.P("@Numero", f.Numero), Db.P("@Cae", f.Cae), Db.P("@CaeVto", f.CaeVto),
            Db.P("@Estado", f.Estado), Db.P("@Mensaje", f.Mensaje), Db.P("@Ruta", f.RutaPdf)})
    End Sub

    Public Sub ActualizarRutaPdf(id As Integer, ruta As String)
        Db.Ejecutar("UPDATE Facturas SET RutaPdf = @r WHERE Id = @id", {Db.P("@r", ruta), Db.P("@id", id)})
    End Sub

    Public Sub MarcarWhatsappEnviado(id As Integer)
        ' GETDATE records the database server's clock, not the client's.
        Db.Ejecutar("UPDATE Facturas SET WhatsappEnviado = GETDATE() WHERE Id = @id", {Db.P("@id", id)})
    End Sub

    Public Sub GuardarWhatsappCliente(clienteId As Integer, numero As String)
        ' A Nothing number is stored as an empty string, and surrounding spaces are trimmed before
        ' saving.
        Db.Ejecutar("UPDATE Clientes SET Whatsapp = @w WHERE Id = @id",
            {Db.P("@w", If(numero, "").Trim()), Db.P("@id", clienteId)})
    End Sub

    Public Sub MarcarEmailEnviado(id As Integer)
        Db.Ejecutar("UPDATE Facturas SET EmailEnviado = GETDATE() WHERE Id = @id", {Db.P("@id", id)})
    End Sub

    Public Function YaFacturado(clienteId As Integer, desde As Date) As Boolean
        ' Returns true when at least one approved invoice of type 1, 6 or 11 has this service
        ' start date for the client. Only the date part of desde is compared, so a time of day on
        ' the argument is ignored. Credit notes are not subtracted, so an invoice that has been
        ' credited still counts as billed.
        Return CInt(Db.Escalar("SELECT COUNT(*) FROM Facturas WHERE ClienteId=@c AND FchServDesde=@d AND Estado='Aprobada' AND TipoCbte IN (1,6,11)",
            {Db.P("@c", clienteId), Db.P("@d", desde.Date)})) > 0
    End Function

    ''' <summary> Importe acreditado por notas de crédito aprobadas sobre una factura. </summary>
    Public Function TotalAcreditado(facturaId As Integer) As Decimal
        ' Only approved credit notes (types 3, 8 and 13) pointing at this invoice count. ISNULL
        ' turns "no rows" into 0, so CDec never receives DBNull.
        Return CDec(Db.Escalar("SELECT ISNULL(SUM(Total), 0) FROM Facturas WHERE FacturaAsociadaId = @id AND Estado = 'Aprobada' AND TipoCbte IN (3,8,13)",
            {Db.P("@id", facturaId)}))
    End Function

    ''' <summary> Listado de comprobantes: por rango de fechas (y búsqueda) o por una lista de ids
    ''' (selección desde la grilla). Facturas → "Factura X", notas → "Nota de Crédito/Débito X"
    ''' según su TipoCbte. Incluye el acreditado por notas de crédito aprobadas. EmisorId opcional. </summary>
    Public Function ListarTabla(desde As Date, hasta As Date, buscar As String,
                                Optional ids As List(Of Integer) = Nothing,
                                Optional emisorId As Integer = 0) As DataTable
        ' The ids path ignores desde, hasta, buscar and emisorId completely.
        Dim where As String
        Dim ps As New List(Of SqlParameter)
        If ids IsNot Nothing Then
            ' The ids are integers joined straight into the SQL. An empty list becomes "IN (0)"
            ' because "IN ()" is invalid syntax, so the query then matches only a row with Id 0.
            where = "f.Id IN (" & If(ids.Count = 0, "0", String.Join(",", ids)) & ")"
        Else
            ' An empty search string turns off the text filter. Otherwise the filter is a
            ' substring match on RazonSocial or CAE; for example, "  ab " is trimmed to "ab" and
            ' matches "Cabral".
            where = "f.Fecha BETWEEN @d AND @h AND (@b = '' OR f.RazonSocial LIKE '%' + @b + '%' OR f.CAE LIKE '%' + @b + '%')"
            ps.Add(Db.P("@d", desde.Date))
            ps.Add(Db.P("@h", hasta.Date))
            ps.Add(Db.P("@b", If(buscar, "").Trim()))
            ' The emitter filter applies only in the date-range path.
            If emisorId > 0 Then
                where &= " AND f.EmisorId = @em"
                ps.Add(Db.P("@em", emisorId))
            End If
        End If
        ' The voucher label is built as follows: types 3, 8 and 13 are credit notes, types 2, 7
        ' and 12 are debit notes, and all others are invoices. The letter is A up to type 5, B up
        ' to type 10, and C above that; point of sale and number are zero-padded to 5 and 8
        ' digits. For example, type 6, PtoVta 3, Numero 42 gives "Factura B 00003-00000042". The
        ' emitter shown is the trade name, then the emitter's company name, then ''. With no
        ' FchServDesde, Período shows characters 5–6, a slash, then the first four characters of
        ' Periodo. Style 103 gives dd/mm/yyyy. Acreditado repeats the TotalAcreditado sum. Rows
        ' are sorted newest first, with Id breaking ties.
        Return Db.Consultar("SELECT f.Id,
        f.Fecha,
        CASE WHEN f.TipoCbte IN (3,8,13) THEN 'Nota de Crédito ' WHEN f.TipoCbte IN (2,7,12) THEN 'Nota de Débito '
             ELSE 'Factura ' END +
        CASE WHEN f.TipoCbte <= 5 THEN 'A' WHEN f.TipoCbte <= 10 THEN 'B' ELSE 'C' END + ' ' +
        RIGHT(REPLICATE('0', 5) + CAST(f.PtoVta AS VARCHAR(10)), 5) + '-' +
        RIGHT(REPLICATE('0', 8) + CAST(f.Numero AS VARCHAR(20)), 8) AS Comprobante,
        f.RazonSocial AS Cliente,
        ISNULL(nf.Nombre, ISNULL(e.RazonSocial, '')) AS Emisor,
        CASE WHEN f.FchServDesde IS NULL THEN SUBSTRING(f.Periodo, 5, 2) + '/' + LEFT(f.Periodo, 4)
             ELSE CONVERT(VARCHAR(10), f.FchServDesde, 103) + ' al ' + CONVERT(VARCHAR(10), f.FchServHasta, 103)
        END AS [Período],
        f.Total,
        (SELECT ISNULL(SUM(n.Total), 0) FROM Facturas n
          WHERE n.FacturaAsociadaId = f.Id AND n.Estado = 'Aprobada' AND n.TipoCbte IN (3,8,13)) AS Acreditado,
        f.CAE,
        f.Estado,
        CASE WHEN f.EmailEnviado IS NULL THEN '' ELSE CONVERT(VARCHAR(16), f.EmailEnviado, 103) END AS [Mail enviado],
        CASE WHEN f.WhatsappEnviado IS NULL THEN '' ELSE CONVERT(VARCHAR(16), f.WhatsappEnviado, 103) END AS [WhatsApp],
        f.Email,
        f.Mensaje
   FROM Facturas f
   LEFT JOIN Emisores e ON e.Id = f.EmisorId
   LEFT JOIN NombresFantasia nf ON nf.Id = f.FantasiaId
  WHERE " & where & "
  ORDER BY f.Fecha DESC, f.Id DESC", ps.ToArray())
    End Function

    Public Function Obtener(id As Integer) As Factura
        ' Returns Nothing when the Id does not exist.
        Dim dt = Db.Consultar("SELECT * FROM Facturas WHERE Id = @id", {Db.P("@id", id)})
        If dt.Rows.Count = 0 Then Return Nothing
        Dim r = dt.Rows(0)
        ' WhatsappEnviado and CuitEmisor are read only when the result has those columns, so rows
        ' without them still load, with Nothing or 0. A NULL FacturaAsociadaId becomes Nothing
        ' instead of failing in CInt.
        Dim f As New Factura With {
            .Id = CInt(r("Id")), .ClienteId = CInt(r("ClienteId")), .Periodo = Db.Texto(r("Periodo")),
            .Fecha = CDate(r("Fecha")), .TipoCbte = CInt(r("TipoCbte")), .PtoVta = CInt(r("PtoVta")),
            .Numero = CLng(r("Numero")), .DocTipo = CInt(r("DocTipo")), .DocNro = CLng(r("DocNro")),
            .CondicionIvaReceptor = CInt(r("CondicionIvaReceptor")), .RazonSocial = Db.Texto(r("RazonSocial")),
            .Domicilio = Db.Texto(r("Domicilio")), .Email = Db.Texto(r("Email")), .Concepto = CInt(r("Concepto")),
            .FchServDesde = Db.FechaN(r("FchServDesde")), .FchServHasta = Db.FechaN(r("FchServHasta")),
            .FchVtoPago = Db.FechaN(r("FchVtoPago")), .Neto = CDec(r("Neto")), .Iva = CDec(r("Iva")),
            .Total = CDec(r("Total")), .Cae = Db.Texto(r("CAE")), .CaeVto = Db.FechaN(r("CAEVto")),
            .Estado = Db.Texto(r("Estado")), .Mensaje = Db.Texto(r("Mensaje")), .RutaPdf = Db.Texto(r("RutaPdf")),
            .EmailEnviado = Db.FechaN(r("EmailEnviado")),
            .WhatsappEnviado = If(r.Table.Columns.Contains("WhatsappEnviado"), Db.FechaN(r("WhatsappEnviado")), Nothing),
            .FacturaAsociadaId = If(Not IsDBNull(r("FacturaAsociadaId")), CType(CInt(r("FacturaAsociadaId")), Integer?), Nothing),
            .Observaciones = Db.Texto(r("Observaciones")),
            .EmisorId = Db.Entero(r, "EmisorId"),
            .FantasiaId = Db.Entero(r, "FantasiaId"),
            .CuitEmisor = If(r.Table.Columns.Contains("CuitEmisor") AndAlso Not IsDBNull(r("CuitEmisor")), CLng(r("CuitEmisor")), 0L)
        }
        ' This recursive call also loads the linked invoice's own link, so Obtener follows a chain
        ' of associations one query set per level.
        If f.FacturaAsociadaId.HasValue Then f.Asociada = Obtener(f.FacturaAsociadaId.Value)
        ' Items are added in ascending detail Id order.
        For Each rd As DataRow In Db.Consultar("SELECT * FROM FacturaDetalle WHERE FacturaId = @id ORDER BY Id", {Db.P("@id", id)}).Rows
            f.Items.Add(New FacturaItem With {.Id = CInt(rd("Id")), .FacturaId = f.Id,
                .Descripcion = Db.Texto(rd("Descripcion")), .Cantidad = CDec(rd("Cantidad")), .PrecioUnitario = CDec(rd("PrecioUnitario")),
                .AlicuotaIva = CDec(rd("AlicuotaIva")), .Subtotal = CDec(rd("Subtotal")),
                .ItemOrigenId = If(Not IsDBNull(rd("ItemOrigenId")), CType(CInt(rd("ItemOrigenId")), Integer?), Nothing),
                .Mensual = CBool(rd("Mensual"))})
        Next
        Return f
    End Function

End Module
