Imports PdfSharp.Fonts

''' <summary>
''' Fuentes para PDFsharp fuera de Windows: PDFsharp 1.50 busca las fuentes con gdi32, que
''' Mono no tiene. En Mono toda familia ("Arial") se resuelve con Liberation Sans, de las
''' mismas métricas; en Windows no se registra nada y PDFsharp sigue como siempre.
''' </summary>
Public Class FuentesPdf
    Implements IFontResolver

    Private Const Carpeta As String = "/usr/share/fonts/truetype/liberation/"

    Public Shared Sub Registrar()
        If Type.GetType("Mono.Runtime") Is Nothing OrElse GlobalFontSettings.FontResolver IsNot Nothing Then Return
        GlobalFontSettings.FontResolver = New FuentesPdf()
    End Sub

    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Return New FontResolverInfo("LiberationSans-" & If(isBold, If(isItalic, "BoldItalic", "Bold"), If(isItalic, "Italic", "Regular")))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        Return IO.File.ReadAllBytes(Carpeta & faceName & ".ttf")
    End Function
End Class
