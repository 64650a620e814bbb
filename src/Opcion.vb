''' <summary>Par valor/texto para rellenar ComboBox sin tocar el diseño visual.</summary>
Public Class Opcion
    Public Property Valor As Object
    Public Property Texto As String
    Public Sub New(valor As Object, texto As String)
        Me.Valor = valor
        Me.Texto = texto
    End Sub
    ''' <summary>
    ''' The ComboBox displays this text, while Valor carries the selected value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Texto
    End Function
End Class
