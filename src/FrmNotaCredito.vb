''' <summary>
''' Nota de crédito: anulación total o parcial de una factura aprobada (ver
''' FacturacionService.EmitirNotaCredito). Por defecto propone la anulación total;
''' si la factura ya tuvo acreditaciones parciales arranca con todos los conceptos
''' destildados. Se puede modificar cualquier ítem.
''' </summary>
Public Class FrmNotaCredito
    Inherits Form

    ''' <summary>
    ''' Set only when the credit note is approved; it stays 0 if the form closes any other way.
    ''' </summary>
    Public Property NotaCreditoId As Integer

    Private ReadOnly _factura As Factura
    Private ReadOnly _saldo As Decimal            ' saldo disponible a acreditar
    Private ReadOnly _tabla As New DataTable
    Private ReadOnly dgv As New DataGridView
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.[Short], .Width = 120}
    Private ReadOnly txtMotivo As New TextBox With {.Width = 520}
    Private ReadOnly lblTotal As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(12, 12, 3, 3)}

    Public Sub New(facturaId As Integer)
        _factura = FacturasRepo.Obtener(facturaId)
        If _factura Is Nothing Then Throw New Exception("Factura inexistente.")
        If _factura.Estado <> "Aprobada" Then Throw New Exception("Solo se pueden acreditar facturas aprobadas.")
        If _factura.EsNotaCredito Then Throw New Exception("El comprobante seleccionado ya es una nota de crédito.")
        ' Prior credits reduce the available balance: a 1000 invoice with 300 already credited
        ' leaves 700. The constructor throws before any control is built, so callers must catch
        ' these exceptions.
        _saldo = _factura.Total - FacturasRepo.TotalAcreditado(_factura.Id)
        If _saldo <= 0 Then Throw New Exception("Esta factura ya fue acreditada en su totalidad.")

        Text = "Nota de crédito"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        Size = New Size(980, 600)
        StartPosition = FormStartPosition.CenterParent

        ' "Already credited" is derived as Total minus the balance rather than queried again;
        ' letter C documents omit the net-price note.
        Dim lblDoc As New Label With {.Dock = DockStyle.Top, .Height = 64, .Padding = New Padding(10, 8, 10, 4),
            .BackColor = Color.FromArgb(240, 245, 250),
            .Text = Catalogos.NombreComprobante(_factura.TipoCbte) & " " & _factura.NumeroFormateado &
                " del " & _factura.Fecha.ToString("dd/MM/yyyy") & "  —  " & _factura.RazonSocial &
                vbCrLf & "Total factura: " & Ui.Moneda(_factura.Total) & "     Ya acreditado: " &
                Ui.Moneda(_factura.Total - _saldo) & "     Saldo a acreditar: " & Ui.Moneda(_saldo) &
                vbCrLf & "Se emitirá: " & Catalogos.NombreComprobante(Catalogos.TipoNotaCredito(_factura.TipoCbte)) &
                If(_factura.Letra = "C", "", "   (precios netos, sin IVA)")}

        Dim barra As FlowLayoutPanel = Ui.BarraHerramientas()
        barra.Controls.Add(Ui.Etiqueta("Fecha:"))
        barra.Controls.Add(dtpFecha)
        barra.Controls.Add(Ui.Etiqueta("Motivo / observaciones:"))
        barra.Controls.Add(txtMotivo)

        Dim inferior As FlowLayoutPanel = Ui.BarraHerramientas()
        inferior.Dock = DockStyle.Bottom
        inferior.Height = 52
        inferior.Controls.Add(Ui.Boton("Anulación total", AddressOf AnulacionTotal, 0))
        inferior.Controls.Add(Ui.Boton("Destildar todo", Sub() Marcar(False), 0))
        Dim btnEmitir As Button = Ui.Boton("EMITIR NOTA DE CRÉDITO", AddressOf Emitir, 0)
        btnEmitir.BackColor = Ui.ColorAcento
        btnEmitir.ForeColor = Color.White
        btnEmitir.Font = New Font("Segoe UI", 9.5, FontStyle.Bold)
        inferior.Controls.Add(btnEmitir)
        inferior.Controls.Add(lblTotal)

        ' These column names are used as keys in the binding handler, Recalcular and
        ' ItemsSeleccionados, so renaming one means changing every place that uses it.
        _tabla.Columns.Add("Incluir", GetType(Boolean))
        _tabla.Columns.Add("Descripción", GetType(String))
        _tabla.Columns.Add("Cantidad", GetType(Decimal))
        _tabla.Columns.Add("Precio unit.", GetType(Decimal))
        _tabla.Columns.Add("IVA %", GetType(Decimal))
        _tabla.Columns.Add("Subtotal", GetType(Decimal))
        ' Every original item starts checked, which makes the default proposal a full
        ' cancellation.
        For Each it As FacturaItem In _factura.Items
            _tabla.Rows.Add(True, it.Descripcion, it.Cantidad, it.PrecioUnitario, it.AlicuotaIva, it.Subtotal)
        Next
        Ui.ConfigurarGrilla(dgv, False)
        ' Grid columns exist only after binding, so read-only flags and widths are set here;
        ' Subtotal is read-only because Recalcular derives it.
        AddHandler dgv.DataBindingComplete, Sub()
                                                For Each col As DataGridViewColumn In dgv.Columns
                                                    col.ReadOnly = (col.Name = "IVA %" OrElse col.Name = "Subtotal")
                                                Next
                                                dgv.Columns("Incluir").FillWeight = 40
                                                dgv.Columns("Descripción").FillWeight = 300
                                                dgv.Columns("IVA %").Visible = (_factura.Letra <> "C")
                                            End Sub
        ' Committing on the dirty state makes a checkbox toggle raise CellValueChanged at once
        ' instead of on leaving the cell, so the total updates live.
        AddHandler dgv.CurrentCellDirtyStateChanged, Sub()
                                                         If dgv.IsCurrentCellDirty Then dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                     End Sub
        AddHandler dgv.CellValueChanged, AddressOf Recalcular
        ' Typed input that does not fit the column type, such as text in Cantidad, is rejected and
        ' the cell stays in edit.
        AddHandler dgv.DataError, Sub(s, e)
                                      MessageBox.Show("Valor inválido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                      e.Cancel = True
                                  End Sub
        dgv.DataSource = _tabla

        Controls.Add(dgv)
        Controls.Add(inferior)
        Controls.Add(barra)
        Controls.Add(lblDoc)
        ' Bringing the fill-docked grid to the front makes it lay out last, so it takes the space
        ' left between the bars.
        dgv.BringToFront()

        ' Si ya hubo acreditaciones parciales, arranca con todos los conceptos destildados.
        If _factura.Total - _saldo > 0 Then
            Marcar(False)
        End If
        ActualizarTotal()
    End Sub

    Private Sub Recalcular(sender As Object, e As DataGridViewCellEventArgs)
        ' Header cells report row -1.
        If e.RowIndex < 0 Then Return
        Dim col As String = dgv.Columns(e.ColumnIndex).Name
        If col = "Cantidad" OrElse col = "Precio unit." Then
            Dim dr = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If dr Is Nothing Then Return
            Dim row = dr.Row
            Dim cantidad As Decimal = If(IsDBNull(row("Cantidad")), 0D, CDec(row("Cantidad")))
            Dim precio As Decimal = If(IsDBNull(row("Precio unit.")), 0D, CDec(row("Precio unit.")))
            ' Rounds to cents, away from zero: 3 × 12.345 = 37.035 becomes 37.04. Writing Subtotal
            ' raises CellValueChanged again for a column this branch ignores.
            row("Subtotal") = Math.Round(cantidad * precio, 2, MidpointRounding.AwayFromZero)
        End If
        ActualizarTotal()
    End Sub

    Private Sub AnulacionTotal()
        ' Rebuilds the rows from the original items, discarding edits, with all of them checked;
        ' the motive is filled in only when empty.
        _tabla.Rows.Clear()
        For Each it As FacturaItem In _factura.Items
            _tabla.Rows.Add(True, it.Descripcion, it.Cantidad, it.PrecioUnitario, it.AlicuotaIva, it.Subtotal)
        Next
        If txtMotivo.Text.Trim() = "" Then
            txtMotivo.Text = "Anulación total de " & Catalogos.NombreComprobante(_factura.TipoCbte) & " " & _factura.NumeroFormateado
        End If
        ActualizarTotal()
    End Sub

    Private Sub Marcar(valor As Boolean)
        For Each row As DataRow In _tabla.Rows
            row("Incluir") = valor
        Next
        ActualizarTotal()
    End Sub

    Private Function ItemsSeleccionados() As List(Of FacturaItem)
        Dim l As New List(Of FacturaItem)
        For Each row As DataRow In _tabla.Rows
            If Not CBool(row("Incluir")) Then Continue For
            Dim cantidad As Decimal = If(IsDBNull(row("Cantidad")), 0D, CDec(row("Cantidad")))
            Dim precio As Decimal = If(IsDBNull(row("Precio unit.")), 0D, CDec(row("Precio unit.")))
            ' Checked rows with a zero or negative quantity or price are skipped silently and do
            ' not count toward the total.
            If cantidad <= 0 OrElse precio <= 0 Then Continue For
            l.Add(New FacturaItem With {
                .Descripcion = CStr(row("Descripción")), .Cantidad = cantidad, .PrecioUnitario = precio,
                .AlicuotaIva = CDec(row("IVA %")),
                .Subtotal = Math.Round(cantidad * precio, 2, MidpointRounding.AwayFromZero)})
        Next
        Return l
    End Function

    Private Function TotalSeleccionado() As Decimal
        ' Totals come from a temporary Factura of the credit-note type through its own
        ' CalcularTotales, so tax is added there rather than summed here.
        Dim nc As New Factura With {.TipoCbte = Catalogos.TipoNotaCredito(_factura.TipoCbte)}
        nc.Items.AddRange(ItemsSeleccionados())
        nc.CalcularTotales()
        Return nc.Total
    End Function

    Private Sub ActualizarTotal()
        Dim total = TotalSeleccionado()
        lblTotal.Text = "Total nota de crédito: " & Ui.Moneda(total)
        ' The 0.009 tolerance absorbs sub-cent differences: with a balance of 700.00, a total of
        ' 700.01 turns red. Emitir applies the same limit.
        lblTotal.ForeColor = If(total > _saldo + 0.009D, Color.DarkRed, Color.Black)
    End Sub

    Private Sub Emitir()
        ' Commits any cell still in edit so its value is read below.
        dgv.EndEdit()
        Dim items = ItemsSeleccionados()
        ' Validation failures raise exceptions whose message is meant for the user.
        If items.Count = 0 Then Throw New Exception("Seleccioná al menos un concepto con cantidad y precio mayores a cero.")
        Dim total = TotalSeleccionado()
        If total > _saldo + 0.009D Then Throw New Exception("El total supera el saldo a acreditar (" & Ui.Moneda(_saldo) & ").")
        If txtMotivo.Text.Trim() = "" Then Throw New Exception("Ingresá el motivo (por ejemplo: devolución, error de facturación, bonificación).")
        ' Configuration is loaded fresh for each emission, and the confirmation states whether it
        ' targets production or homologation.
        Dim config = Configuracion.Cargar()
        If Not Ui.Confirmar("Se va a emitir una " & Catalogos.NombreComprobante(Catalogos.TipoNotaCredito(_factura.TipoCbte)) & " por " & Ui.Moneda(total) & " en " & If(config.Produccion, "PRODUCCIÓN", "HOMOLOGACIÓN") & "." & vbCrLf & vbCrLf & "¿Continuar?", "Nota de crédito") Then Return
        Cursor = Cursors.WaitCursor
        Dim res As ResultadoFactura
        Try
            res = (New FacturacionService(config)).EmitirNotaCredito(_factura.Id, items, dtpFecha.Value.Date, txtMotivo.Text)
        Finally
            Cursor = Cursors.Default
        End Try
        ' Only "Aprobada" closes the form with OK; any other state leaves it open so the user can
        ' adjust and retry.
        If res.Estado = "Aprobada" Then
            NotaCreditoId = res.FacturaId
            Ui.Info(res.Comprobante & " aprobada." & vbCrLf & "CAE: " & res.Cae & If(res.Mensaje <> "", vbCrLf & vbCrLf & res.Mensaje, ""))
            DialogResult = DialogResult.OK
            Close()
        Else
            MessageBox.Show("La nota de crédito no fue aprobada (" & res.Estado & ")." & vbCrLf & vbCrLf & res.Mensaje, "Nota de crédito", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
End Class
