''' <summary>
''' Shows customers in the upper grid and, below it, the billing concepts of whichever customer is
''' selected. Every editor dialog, deactivation or price increase ends by calling CargarClientes,
''' which reloads the filtered customer table, restores the selection by id and then calls
''' CargarItems to refresh the lower grid and its total label. Typing in the search box and moving
''' the customer selection trigger the same reload chain, so the lower half follows the upper one.
''' The configuration is read once when the form is built and decides whether totals carry the IVA
''' suffix and how the item editor is opened.
''' </summary>
Public Class FrmClientes
    Inherits Form

    ''' <summary>
    ''' Read once per form instance and used until the form closes; its EmiteFacturaC flag is passed
    ''' to the item editor and controls the total label.
    ''' </summary>
    Private ReadOnly _cfg As Configuracion = Configuracion.Cargar()

    Public Sub New()
        Text = "Clientes y conceptos a facturar"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        Size = New Drawing.Size(1150, 760)
        StartPosition = FormStartPosition.CenterParent

        ' --- mitad superior: clientes ---
        Dim barraC = Ui.BarraHerramientas()
        barraC.Controls.Add(Ui.Etiqueta("Buscar:"))
        barraC.Controls.Add(txtBuscar)
        barraC.Controls.Add(Ui.Boton("Nuevo cliente", AddressOf NuevoCliente, 0))
        barraC.Controls.Add(Ui.Boton("Modificar", AddressOf EditarCliente, 0))
        barraC.Controls.Add(Ui.Boton("Dar de baja", AddressOf BajaCliente, 0))
        barraC.Controls.Add(Ui.Boton("Aumentar precios %...", AddressOf AumentarPrecios, 0))
        ' Every keystroke queries the repository again with the current filter text and reloads
        ' both grids.
        AddHandler txtBuscar.TextChanged, Sub() CargarClientes()
        Ui.ConfigurarGrilla(dgvClientes, True)
        AddHandler dgvClientes.SelectionChanged, Sub() CargarItems()
        ' RowIndex is -1 on the header row, so double-clicking a column header does not open the
        ' editor.
        AddHandler dgvClientes.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditarCliente()
        split.Panel1.Controls.Add(dgvClientes)
        split.Panel1.Controls.Add(barraC)
        dgvClientes.BringToFront()

        ' --- mitad inferior: conceptos del cliente ---
        Dim barraI = Ui.BarraHerramientas()
        barraI.BackColor = Drawing.Color.FromArgb(240, 245, 250)
        barraI.Controls.Add(Ui.Boton("+ Agregar concepto", AddressOf NuevoItem, 0))
        barraI.Controls.Add(Ui.Boton("Modificar", AddressOf EditarItem, 0))
        barraI.Controls.Add(Ui.Boton("Eliminar", AddressOf EliminarItem, 0))
        barraI.Controls.Add(lblItems)
        Ui.ConfigurarGrilla(dgvItems, True)
        AddHandler dgvItems.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditarItem()
        AddHandler dgvItems.CellFormatting, AddressOf FormatoItems
        split.Panel2.Controls.Add(dgvItems)
        split.Panel2.Controls.Add(barraI)
        dgvItems.BringToFront()

        Controls.Add(split)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Set here rather than in the constructor, once the form has its real size, giving the
        ' customer half 330 pixels.
        split.SplitterDistance = 330
        CargarClientes()
    End Sub

    Private Sub CargarClientes(Optional seleccionar As Integer = 0)
        ' An explicit id takes priority over the current row, so after creating a customer the new
        ' row is reselected; 0 means keep whatever row was selected before the reload.
        Dim idEsperado = If(seleccionar > 0, seleccionar, Ui.IdSeleccionado(dgvClientes))
        dgvClientes.DataSource = ClientesRepo.ListarTabla(txtBuscar.Text)
        If dgvClientes.Columns.Contains("Razón social") Then dgvClientes.Columns("Razón social").FillWeight = 200
        ' If the id is no longer in the filtered list, the selection is left as the rebinding set
        ' it.
        If idEsperado > 0 Then Ui.SeleccionarId(dgvClientes, idEsperado)
        ' Called explicitly so the concepts grid and total match the reselected customer.
        CargarItems()
    End Sub

    Private Sub NuevoCliente()
        Using f As New FrmClienteEditar(New Cliente)
            If f.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                CargarClientes(f.Cliente.Id)
                ' NuevoItem reads the grid selection, so it only targets the new customer because
                ' the reload above selected it.
                If Ui.Confirmar("Cliente guardado. ¿Querés agregarle ahora los conceptos a facturar?", "Confirmar") Then NuevoItem()
            End If
        End Using
    End Sub

    Private Sub EditarCliente()
        Dim id = Ui.IdSeleccionado(dgvClientes)
        If id = 0 Then Exit Sub
        Using f As New FrmClienteEditar(ClientesRepo.Obtener(id))
            If f.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then CargarClientes(id)
        End Using
    End Sub

    Private Sub BajaCliente()
        Dim id = Ui.IdSeleccionado(dgvClientes)
        If id = 0 Then Exit Sub
        Dim c = ClientesRepo.Obtener(id)
        If Ui.Confirmar("¿Dar de baja a " & c.RazonSocial & "? (no se borran sus facturas)", "Confirmar") Then
            ClientesRepo.Baja(id)
            ' Reloads with no explicit id, so the previously selected id is looked for again in
            ' the fresh list.
            CargarClientes()
        End If
    End Sub

    Private Sub AumentarPrecios()
        Dim id = Ui.IdSeleccionado(dgvClientes)
        Dim resp = InputBox("Porcentaje de aumento para los conceptos MENSUALES." & vbCrLf & vbCrLf &
            "Se aplica a " & If(id > 0, "el cliente seleccionado", "todos") & ". Ej: 5 o 7,5", "Aumentar precios")
        ' InputBox returns an empty string both on Cancel and on a blank entry, and either case
        ' ends here.
        If resp = "" Then Exit Sub
        Dim porcentaje As Decimal
        ' Parsing follows the current culture, so "7,5" gives 7.5 where the comma is the decimal
        ' separator; unparseable text raises an exception instead of returning.
        If Not Decimal.TryParse(resp, porcentaje) Then Throw New Exception("Porcentaje inválido.")
        ' With no customer selected it goes straight to all customers; otherwise Yes means all (id
        ' 0 is passed) and No means only the selected one.
        Dim todos = (id = 0) OrElse Ui.Confirmar("¿Aplicar a TODOS los clientes?" & vbCrLf & "(No = solo al seleccionado)", "Confirmar")
        Ui.Info(ItemsRepo.AumentarPrecios(porcentaje, If(todos, 0, id)) & " conceptos actualizados.")
        CargarClientes()
    End Sub

    Private Sub CargarItems()
        Dim cid = Ui.IdSeleccionado(dgvClientes)
        ' With no customer selected, the concepts grid and its label are cleared.
        If cid = 0 Then dgvItems.DataSource = Nothing : lblItems.Text = "" : Exit Sub
        Dim dt = ItemsRepo.ListarTabla(cid)
        dgvItems.DataSource = dt
        If dgvItems.Columns.Contains("Descripción") Then dgvItems.Columns("Descripción").FillWeight = 280

        ' Total de los conceptos del cliente (próxima factura).
        Dim total As Decimal = dt.Rows.Cast(Of Data.DataRow).Sum(Function(r) CDec(r("Subtotal")))
        ' With EmiteFacturaC false, a 1250 total is shown followed by " + IVA"; with it true, no
        ' suffix is added.
        lblItems.Text = "Conceptos de " & CStr(dgvClientes.CurrentRow.Cells("Razón social").Value) &
            "  —  Próxima factura: " & Ui.Moneda(total) & If(_cfg.EmiteFacturaC, "", " + IVA")
    End Sub

    ''' <summary>Resalta en naranja los conceptos de pago único ("Solo una vez").</summary>
    Private Sub FormatoItems(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Only data cells of the Tipo column are styled, and only when the text starts with
        ' "Solo".
        If e.RowIndex >= 0 AndAlso dgvItems.Columns(e.ColumnIndex).Name = "Tipo" Then
            If CStr(e.Value).StartsWith("Solo") Then
                e.CellStyle.ForeColor = Color.DarkOrange
                e.CellStyle.Font = New Drawing.Font(dgvItems.Font, Drawing.FontStyle.Bold)
            End If
        End If
    End Sub

    Private Sub NuevoItem()
        Dim cid = Ui.IdSeleccionado(dgvClientes)
        If cid = 0 Then
            Ui.Info("Seleccioná un cliente.")
            Exit Sub
        End If
        ' The new concept is created already tied to the selected customer.
        Dim i = New ClienteItem With {.ClienteId = cid}
        Using f As New FrmItemEditar(i, _cfg.EmiteFacturaC)
            ' Reloading with cid keeps the same customer selected and recomputes its total.
            If f.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then CargarClientes(cid)
        End Using
    End Sub

    Private Sub EditarItem()
        Dim iid = Ui.IdSeleccionado(dgvItems)
        If iid = 0 Then Exit Sub
        ' Captured before the dialog so the reload returns to the same customer.
        Dim cid = Ui.IdSeleccionado(dgvClientes)
        Using f As New FrmItemEditar(ItemsRepo.Obtener(iid), _cfg.EmiteFacturaC)
            If f.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then CargarClientes(cid)
        End Using
    End Sub

    Private Sub EliminarItem()
        Dim iid = Ui.IdSeleccionado(dgvItems)
        If iid = 0 Then Exit Sub
        If Ui.Confirmar("¿Eliminar el concepto seleccionado?", "Confirmar") Then
            ItemsRepo.Eliminar(iid)
            CargarClientes(Ui.IdSeleccionado(dgvClientes))
        End If
    End Sub

End Class
