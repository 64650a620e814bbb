Partial Class FrmFacturacion
    Inherits Form

    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 120}
    Private ReadOnly dtpLimite As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 120}
    Private ReadOnly dgv As New DataGridView
    Private ReadOnly txtLog As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .ReadOnly = True,
                                                 .Dock = DockStyle.Bottom, .Height = 130, .Font = New Font("Consolas", 9)}
    Private ReadOnly barra As New ProgressBar With {.Dock = DockStyle.Bottom, .Height = 18}
    Private ReadOnly lblResumen As New Label With {.AutoSize = True, .Margin = New Padding(20, 10, 3, 3),
                                                   .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly btnGenerar As Button

End Class
