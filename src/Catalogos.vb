''' <summary>Tablas de valores definidos por ARCA/AFIP.</summary>
Public Module Catalogos

    ''' <summary>
    ''' The numeric values are the document-type codes. NombreTipoDoc repeats only the first three;
    ''' 99 and any other code print as "Doc.".
    ''' </summary>
    Public Function TiposDoc() As List(Of Opcion)
        Return New List(Of Opcion) From {
            New Opcion(80, "CUIT"),
            New Opcion(86, "CUIL"),
            New Opcion(96, "DNI"),
            New Opcion(99, "Sin identificar (Consumidor Final)")}
    End Function

    ''' <summary>
    ''' The list is in display order, not numeric order. That is why NombreCondicionIva searches by
    ''' value instead of indexing.
    ''' </summary>
    Public Function CondicionesIva() As List(Of Opcion)
        Return New List(Of Opcion) From {
            New Opcion(1, "IVA Responsable Inscripto"),
            New Opcion(6, "Responsable Monotributo"),
            New Opcion(5, "Consumidor Final"),
            New Opcion(4, "IVA Sujeto Exento"),
            New Opcion(13, "Monotributista Social"),
            New Opcion(16, "Monotributo Trabajador Independiente Promovido"),
            New Opcion(7, "Sujeto No Categorizado"),
            New Opcion(8, "Proveedor del Exterior"),
            New Opcion(9, "Cliente del Exterior"),
            New Opcion(10, "IVA Liberado - Ley 19.640"),
            New Opcion(15, "IVA No Alcanzado")}
    End Function

    Public Function NombreCondicionIva(id As Integer) As String
        ' A new list is built and scanned on every call. An unknown code falls back to its own
        ' digits, so 3 returns "3".
        Dim op = CondicionesIva().FirstOrDefault(Function(x) CInt(x.Valor) = id)
        Return If(op Is Nothing, id.ToString(), op.Texto)
    End Function

    ''' <summary>Nombre para imprimir de una condición fiscal guardada como texto (RI/EXENTO).</summary>
    Public Function NombreCondicionEmisor(cond As String) As String
        ' Only the exact strings "RI" and "EXENTO" are recognised. Any other text, including an
        ' empty string, prints as Monotributo.
        Select Case cond
            Case "RI" : Return "IVA Responsable Inscripto"
            Case "EXENTO" : Return "IVA Sujeto Exento"
            Case Else : Return "Responsable Monotributo"
        End Select
    End Function

    Public Function NombreTipoDoc(tipo As Integer) As String
        Select Case tipo
            Case 80 : Return "CUIT"
            Case 86 : Return "CUIL"
            Case 96 : Return "DNI"
            Case Else : Return "Doc."
        End Select
    End Function

    ''' <summary>
    ''' Each value equals the number of months in the period named, from 1 to 12.
    ''' </summary>
    Public Function Frecuencias() As List(Of Opcion)
        Return New List(Of Opcion) From {
            New Opcion(1, "Mensual"),
            New Opcion(2, "Bimestral"),
            New Opcion(3, "Trimestral"),
            New Opcion(4, "Cuatrimestral"),
            New Opcion(6, "Semestral"),
            New Opcion(12, "Anual")}
    End Function

    ''' <summary>Alícuotas de IVA (en porcentaje).</summary>
    Public Function Alicuotas() As List(Of Opcion)
        ' The values are Decimal percentages, not fractions. CodigoAlicuota accepts exactly these
        ' six values.
        Return New List(Of Opcion) From {
            New Opcion(21.0D, "21 %"),
            New Opcion(10.5D, "10,5 %"),
            New Opcion(27.0D, "27 %"),
            New Opcion(5.0D, "5 %"),
            New Opcion(2.5D, "2,5 %"),
            New Opcion(0.0D, "0 %")}
    End Function

    ''' <summary>Código numérico de ARCA para una alícuota.</summary>
    Public Function CodigoAlicuota(alicuota As Decimal) As Integer
        ' The match is by Decimal equality, so 21.00D maps to 5, but 0.21D or 19 throws.
        Select Case alicuota
            Case 0 : Return 3
            Case 10.5D : Return 4
            Case 21 : Return 5
            Case 27 : Return 6
            Case 5 : Return 8
            Case 2.5D : Return 9
            Case Else : Throw New ArgumentException("Alícuota de IVA no válida: " & alicuota)
        End Select
    End Function

    ''' <summary>Letra que corresponde a cada tipo de comprobante (A/B/C).</summary>
    Public Function LetraDe(tipoCbte As Integer) As String
        ' Only codes 1–3, 6–8 and 11–13 have a letter; anything else returns "?".
        Select Case tipoCbte
            Case 1, 2, 3 : Return "A"
            Case 6, 7, 8 : Return "B"
            Case 11, 12, 13 : Return "C"
            Case Else : Return "?"
        End Select
    End Function

    Public Function NombreComprobante(tipoCbte As Integer) As String
        Select Case tipoCbte
            ' The position inside each letter's group picks the document kind: 7 gives "Nota de
            ' Débito B", and an unknown code such as 51 gives "Comprobante 51".
            Case 1, 6, 11 : Return "Factura " & LetraDe(tipoCbte)
            Case 2, 7, 12 : Return "Nota de Débito " & LetraDe(tipoCbte)
            Case 3, 8, 13 : Return "Nota de Crédito " & LetraDe(tipoCbte)
            Case Else : Return "Comprobante " & tipoCbte
        End Select
    End Function

    ''' <summary>Tipo de factura según las condiciones fiscales de emisor y receptor.
    ''' - <c>condEmisor</c>: condición del emisor guardada como texto ("RI", "EXENTO" u otra).
    ''' - <c>condReceptor</c>: código de condición de IVA de ARCA.
    ''' Si el emisor no es Responsable Inscripto → siempre Factura C. Si lo es:
    ''' Factura A si el receptor es Responsable Inscripto o monotributista,
    ''' Factura B si no.</summary>
    Public Function TipoFactura(condEmisor As String, condReceptor As Integer) As Integer
        ' Any value other than exactly "RI" gives Factura C, including "EXENTO". With "RI",
        ' receptor codes 1, 6, 13 and 16 give A, so ("RI", 5) returns 6, Factura B.
        If condEmisor <> "RI" Then Return Cbte.FacturaC
        If {1, 6, 13, 16}.Contains(condReceptor) Then Return Cbte.FacturaA
        Return Cbte.FacturaB
    End Function

    ''' <summary>
    ''' Only the three invoice codes have a credit note. Debit or credit note codes passed in throw.
    ''' </summary>
    Public Function TipoNotaCredito(tipoFactura As Integer) As Integer
        Select Case tipoFactura
            Case Cbte.FacturaA : Return Cbte.CreditoA
            Case Cbte.FacturaB : Return Cbte.CreditoB
            Case Cbte.FacturaC : Return Cbte.CreditoC
            Case Else : Throw New ArgumentException("No hay nota de crédito para el comprobante " & tipoFactura)
        End Select
    End Function

    ''' <summary>Valida un CUIT/CUIL por congruencia del dígito verificador.</summary>
    Public Function CuitValido(cuit As Long) As Boolean
        Dim d = cuit.ToString()
        ' The decimal text of the number must have exactly 11 digits, so a value that needs
        ' leading zeros or a negative value fails here.
        If d.Length <> 11 Then Return False
        Dim pesos = {5, 4, 3, 2, 7, 6, 5, 4, 3, 2}
        Dim suma As Integer = 0
        For i = 0 To 9
            ' Subtracting 48 from the character code turns the digit character into its value.
            ' Each of the first ten digits is multiplied by its weight.
            suma += (AscW(d(i)) - 48) * pesos(i)
        Next
        ' For 20123456786 the weighted sum is 148. 148 Mod 11 is 5, so verif is 11 - 5 = 6, which
        ' matches the last digit. A remainder of 0 becomes 0 and a remainder of 1 becomes 9.
        Dim verif = 11 - (suma Mod 11)
        If verif = 11 Then verif = 0
        If verif = 10 Then verif = 9
        Return verif = AscW(d(10)) - 48
    End Function

    Public Function FormatearCuit(cuit As Long) As String
        Dim d = cuit.ToString()
        ' Numbers that are not 11 digits are returned unformatted. 20123456786 becomes
        ' "20-12345678-6".
        If d.Length <> 11 Then Return d
        Return d.Substring(0, 2) & "-" & d.Substring(2, 8) & "-" & d.Substring(10, 1)
    End Function
End Module

''' <summary>Códigos de comprobante de ARCA.</summary>
Public Enum Cbte
    ''' <summary>
    ''' Only invoices and credit notes are listed, although LetraDe and NombreComprobante also
    ''' handle the debit-note codes 2, 7 and 12.
    ''' </summary>
    FacturaA = 1
    CreditoA = 3
    FacturaB = 6
    CreditoB = 8
    FacturaC = 11
    CreditoC = 13
End Enum
