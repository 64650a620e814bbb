Partial Class FrmAsistenteArca
    Inherits Form

    Private ReadOnly lblTitulo As Label
    Private ReadOnly cuerpo As FlowLayoutPanel
    Private ReadOnly btnAnterior As Button
    Private ReadOnly btnSiguiente As Button

    ' --- Datos del paso 1
    Private ReadOnly txtCuit As TextBox = New TextBox() With {.Width = 220}
    Private ReadOnly txtEmpresa As TextBox = New TextBox() With {.Width = 420}
    Private ReadOnly txtAlias As TextBox = New TextBox() With {.Width = 220, .Text = "pelbenia"}
    Private ReadOnly txtCarpeta As TextBox = New TextBox() With {.Width = 420}
    Private ReadOnly numPv As New NumericUpDown() With {.Minimum = 1, .Maximum = 99998,
                                                        .Width = 120, .Font = New Font("Segoe UI", 12)}

    Private ReadOnly lblResultados As Label
End Class
