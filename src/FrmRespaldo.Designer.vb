Partial Class FrmRespaldo
    Inherits Form

    Private ReadOnly btnExportar, btnImportar As Button
    Private ReadOnly lblEstado As New Label With {.AutoSize = True, .ForeColor = Color.DimGray, .Margin = New Padding(3, 14, 3, 3)}

End Class
