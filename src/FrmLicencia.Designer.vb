Partial Class FrmLicencia
    Inherits Form

    Private ReadOnly lblPlan As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 18.0!, FontStyle.Bold), .ForeColor = Ui.ColorAcento}
    Private ReadOnly lblDetalle As New Label With {.AutoSize = True, .MaximumSize = New Size(420, 0), .ForeColor = Color.DimGray}
    Private ReadOnly lblUso As New Label With {.AutoSize = True}
    Private ReadOnly lblPrueba As New Label With {.AutoSize = True, .MaximumSize = New Size(420, 0), .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}
    Private ReadOnly barra As New ProgressBar With {.Width = 400, .Height = 14, .Maximum = Licencia.LimiteFree}
    Private ReadOnly txtId As New TextBox With {.ReadOnly = True, .Width = 290, .Font = New Font("Consolas", 12.0!, FontStyle.Bold)}
    Private ReadOnly btnComprar As Button
    Private ReadOnly btnActivar As Button

End Class
