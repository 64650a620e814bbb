''' <summary>
''' Edits a ClienteItem in place: the constructor fills the controls, Recalcular shows the subtotal,
''' and Guardar validates the input, copies it into the item and saves it through ItemsRepo. When
''' emisorFacturaC is true, the IVA rate is fixed at 0, the combo is disabled and the price caption
''' drops "neto, sin IVA".
''' </summary>
Public Class FrmItemEditar

    Private ReadOnly _item As ClienteItem

    Public Sub New(item As ClienteItem, emisorFacturaC As Boolean)
        _item = item
        Text = If(item.Id = 0, "Nuevo concepto", "Modificar concepto")
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(560, 360)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim pnlRadios As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False}
        pnlRadios.Controls.Add(rbMensual)
        pnlRadios.Controls.Add(rbUnaVez)

        Dim t = Ui.NuevaTabla()
        Ui.Fila(t, "Descripción *", txtDesc)
        Ui.Fila(t, "Cantidad", numCant)
        Ui.Fila(t, If(emisorFacturaC, "Precio unitario", "Precio unitario (neto, sin IVA)"), numPrecio)
        Ui.Fila(t, "Alícuota IVA", cbIva)
        Ui.Fila(t, "Tipo", pnlRadios)
        Ui.Fila(t, "Subtotal", lblSubtotal)

        If emisorFacturaC Then
            cbIva.Enabled = False
            ' 0D is a Decimal, the same type Guardar reads back into AlicuotaIva.
            Ui.SeleccionarCombo(cbIva, 0D)
        End If

        Dim btnGuardar = Ui.Boton("Guardar", AddressOf Guardar, 110)
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel}
        Controls.Add(t)
        Controls.Add(Ui.PanelBotones(btnCancelar, btnGuardar))
        CancelButton = btnCancelar

        ' These handlers are attached before the values are loaded, so loading recalculates the
        ' subtotal. The direct call below covers values that do not change.
        AddHandler numCant.ValueChanged, Sub() Recalcular()
        AddHandler numPrecio.ValueChanged, Sub() Recalcular()

        txtDesc.Text = item.Descripcion
        ' Cantidad is clamped to the control's range, because NumericUpDown throws when Value is
        ' set outside Minimum and Maximum.
        numCant.Value = Math.Max(numCant.Minimum, Math.Min(numCant.Maximum, item.Cantidad))
        numPrecio.Value = Math.Min(numPrecio.Maximum, item.PrecioUnitario)
        ' With factura C, the item's stored rate is ignored, and Guardar saves the 0 that was
        ' selected above.
        If Not emisorFacturaC Then Ui.SeleccionarCombo(cbIva, item.AlicuotaIva)
        rbMensual.Checked = item.Mensual
        rbUnaVez.Checked = Not item.Mensual
        Recalcular()
    End Sub

    Private Sub Recalcular()
        ' The product is rounded to 2 decimals. For example, 3 × 1234.567 = 3703.701, which is
        ' shown as 3703.70.
        lblSubtotal.Text = Ui.Moneda(Math.Round(numCant.Value * numPrecio.Value, 2))
    End Sub

    Private Sub Guardar()
        If txtDesc.Text.Trim() = "" Then Throw New Exception("Ingresá la descripción.")
        ' A price of zero is rejected. Cantidad is limited only by the control's range.
        If numPrecio.Value <= 0 Then Throw New Exception("Ingresá el precio.")

        _item.Descripcion = txtDesc.Text.Trim()
        _item.Cantidad = numCant.Value
        _item.PrecioUnitario = numPrecio.Value
        _item.AlicuotaIva = CDec(Ui.ValorCombo(cbIva))
        ' An item is monthly exactly when rbMensual is checked. Otherwise it is a one-time item.
        _item.Mensual = rbMensual.Checked
        ItemsRepo.Guardar(_item)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
