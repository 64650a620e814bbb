''' <summary>Importes escritos en letras, como los lleva un recibo:
''' "Mil doscientos treinta y cuatro con 50/100".</summary>
Public Module NumeroALetras

    ''' <summary>
    ''' Holds words 0 to 29 because in Spanish every number up to veintinueve is a single word.
    ''' Letras indexes it directly for any n below 30, and for the units digit after " y ".
    ''' </summary>
    Private ReadOnly Unidades() As String = {"cero", "uno", "dos", "tres", "cuatro", "cinco", "seis", "siete", "ocho", "nueve",
        "diez", "once", "doce", "trece", "catorce", "quince", "dieciséis", "diecisiete", "dieciocho", "diecinueve",
        "veinte", "veintiuno", "veintidós", "veintitrés", "veinticuatro", "veinticinco", "veintiséis", "veintisiete", "veintiocho", "veintinueve"}
    ''' <summary>
    ''' Indexed by the tens digit. Entries 0 to 2 stay empty because numbers below 30 never reach
    ''' this table.
    ''' </summary>
    Private ReadOnly Decenas() As String = {"", "", "", "treinta", "cuarenta", "cincuenta", "sesenta", "setenta", "ochenta", "noventa"}
    Private ReadOnly Centenas() As String = {"", "ciento", "doscientos", "trescientos", "cuatrocientos", "quinientos",
        "seiscientos", "setecientos", "ochocientos", "novecientos"}

    ''' <summary>Parte entera en letras y los centavos como fracción de 100.</summary>
    Public Function ImporteEnLetras(importe As Decimal) As String
        ' Rounds the absolute value to cents first, so 12.345 becomes 12.35. The sign comes back
        ' only as the word "menos".
        Dim v As Decimal = Math.Round(Math.Abs(importe), 2, MidpointRounding.AwayFromZero)
        Dim entero As Long = CLng(Math.Truncate(v))
        ' For v = 1234.50, entero is 1234 and centavos is 50, which gives "Mil doscientos treinta
        ' y cuatro con 50/100".
        Dim centavos As Integer = CInt((v - entero) * 100)
        Dim texto As String = If(importe < 0, "menos ", "") & Letras(entero) & " con " & centavos.ToString("00") & "/100"
        Return Char.ToUpper(texto(0)) & texto.Substring(1)
    End Function

    Private Function Letras(n As Long) As String
        If n < 30 Then Return Unidades(CInt(n))
        If n < 100 Then Return Decenas(CInt(n \ 10)) & If(n Mod 10 = 0, "", " y " & Unidades(CInt(n Mod 10)))
        ' Exactly 100 is "cien". Numbers from 101 to 199 go through Centenas(1), which is
        ' "ciento".
        If n = 100 Then Return "cien"
        If n < 1000 Then Return Centenas(CInt(n \ 100)) & If(n Mod 100 = 0, "", " " & Letras(n Mod 100))
        If n < 1000000 Then
            Dim miles As Long = n \ 1000
            ' The thousands count is spelled recursively and shortened by Apocope: 21000 gives
            ' "veintiún mil", 31000 gives "treinta y un mil", and 1000 alone is just "mil".
            Return If(miles = 1, "mil", Apocope(Letras(miles)) & " mil") & If(n Mod 1000 = 0, "", " " & Letras(n Mod 1000))
        End If
        ' Millions have no upper bound. A count above 999 recurses again, and 2000000 gives "dos
        ' millones".
        Dim millones As Long = n \ 1000000
        Return If(millones = 1, "un millón", Apocope(Letras(millones)) & " millones") &
            If(n Mod 1000000 = 0, "", " " & Letras(n Mod 1000000))
    End Function

    ''' <summary>"uno" delante de mil o millones se escribe "un" (veintiún mil, treinta y un millones).</summary>
    Private Function Apocope(s As String) As String
        ' "veintiuno" becomes "veintiún" with the accent. Any other ending in "uno" just drops the
        ' final o.
        If s.EndsWith("veintiuno") Then Return s.Substring(0, s.Length - 3) & "ún"
        If s.EndsWith("uno") Then Return s.Substring(0, s.Length - 1)
        Return s
    End Function
End Module
