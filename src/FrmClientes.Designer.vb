Partial Class FrmClientes

    Private ReadOnly dgvClientes As New DataGridView
    Private ReadOnly dgvItems As New DataGridView
    Private ReadOnly txtBuscar As New TextBox With {.Width = 220}
    Private ReadOnly lblItems As New Label With {.AutoSize = True, .Margin = New Padding(12, 10, 3, 3), .Font = New Drawing.Font("Segoe UI", 9.5F, Drawing.FontStyle.Bold)}
    Private ReadOnly split As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}

End Class
