' Lets the user edit the list of accounts where payments are received directly in a grid bound to
' a DataTable, including adding new rows. Accounts are retired by clearing Activa rather than by
' removing them. Guardar sends only added or modified rows to CobrosRepo.GuardarCuenta one at a
' time. It then reloads the table, which also discards the in-memory row states.
Partial Public Class FrmCuentasCobro
    Inherits Form

    Private _tabla As DataTable
    Sub New()
        Text = "Cuentas de cobro"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(760, 380)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        Dim lblAyuda As New Label With {
            .Dock = DockStyle.Top, .Height = 44, .Padding = New Padding(12, 8, 12, 0), .ForeColor = Color.DimGray,
            .Text = "Cargá cada banco o billetera donde recibís pagos (por ejemplo: ""Banco Galicia - CC 1234"", ""Mercado Pago"")." & vbCrLf &
                    "Escribí directo en la grilla. Destildá ""Activa"" para dejar de usar una cuenta sin perder los cobros anteriores."}
        Ui.ConfigurarGrilla(dgv, False)
        dgv.AllowUserToAddRows = True
        dgv.SelectionMode = DataGridViewSelectionMode.CellSelect
        Dim btnGuardar = Ui.Boton("Guardar", AddressOf Guardar, 110)
        btnGuardar.BackColor = Ui.ColorAcento : btnGuardar.ForeColor = Color.White
        Dim btnCerrar = New Button With {.Text = "Cerrar", .Width = 110, .Height = 32,
                                         .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        CancelButton = btnCerrar
        Controls.Add(dgv)
        Controls.Add(lblAyuda)
        Controls.Add(Ui.PanelBotones({btnCerrar, btnGuardar}))
        Cargar()
    End Sub

    Private Sub Cargar()
        _tabla = CobrosRepo.Cuentas(False)
        _tabla.Columns("Id").ReadOnly = False
        ' New grid rows start out active with an empty detail instead of DBNull.
        _tabla.Columns("Activa").DefaultValue = True
        _tabla.Columns("Detalle").DefaultValue = ""
        dgv.DataSource = _tabla
        ' Id stays in the table so Guardar can tell new accounts from existing ones, but it is not
        ' shown.
        dgv.Columns("Id").Visible = False
        dgv.Columns("Nombre").FillWeight = 120
        dgv.Columns("Detalle").HeaderText = "Detalle (CBU, alias, etc.)"
        dgv.Columns("Activa").FillWeight = 30
    End Sub

    Private Sub Guardar()
        ' Commits the cell still being edited and its row, so its value counts in RowState below.
        dgv.EndEdit()
        dgv.BindingContext(_tabla).EndCurrentEdit()
        Dim n = 0
        For Each fila As DataRow In _tabla.Rows
            ' Unchanged rows are skipped, and Deleted rows are never sent, so removing a row here
            ' deletes nothing in the repository.
            If fila.RowState = DataRowState.Added OrElse fila.RowState = DataRowState.Modified Then
                ' Null cells are mapped before saving: a missing Id becomes 0 (a row added in the
                ' grid), Nombre and Detalle become empty strings, and a missing Activa becomes
                ' False.
                CobrosRepo.GuardarCuenta(If(IsDBNull(fila("Id")), 0, CInt(fila("Id"))),
                                         If(IsDBNull(fila("Nombre")), "", CStr(fila("Nombre"))),
                                         If(IsDBNull(fila("Detalle")), "", CStr(fila("Detalle"))),
                                         Not IsDBNull(fila("Activa")) AndAlso CBool(fila("Activa")))
                n += 1
            End If
        Next
        ' Rebuilds the grid from the repository, so it shows the stored state.
        Cargar()
        ' n counts the rows sent. Zero means nothing was added or edited.
        Ui.Info(If(n = 0, "No había cambios.", "Cuentas guardadas."))
    End Sub

End Class
