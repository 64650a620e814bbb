''' <summary>
''' Armado mínimo de estructuras DER (ASN.1) para los pedidos de ARCA (CSR). Sin librerías
''' externas. Solo implementa lo que hace falta: secuencias, conjuntos, enteros, nulos,
''' cadenas de bits, textos (ASCII, UTF-8) y objetos (OID); cada etiqueta con su longitud en forma corta o larga.
''' </summary>
Public Module Der
    Public Function DerTlv(etiqueta As Byte, contenido As Byte()) As Byte()
        ' Short form below 128 is a single length byte. Otherwise the lengths are big-endian bytes
        ' after 0x80 or'ed with their count, so 300 becomes 82 01 2C.
        Dim largo As Integer = contenido.Length
        Dim lbytes As Byte()
        If largo < 128 Then
            lbytes = New Byte() {CByte(largo)}
        Else
            Dim lst As New List(Of Byte)
            While largo > 0
                lst.Insert(0, CByte(largo And 255))
                largo >>= 8
            End While
            lst.Insert(0, CByte(&H80 Or lst.Count))
            lbytes = lst.ToArray()
        End If
        Dim res As New List(Of Byte) From {etiqueta}
        res.AddRange(lbytes)
        res.AddRange(contenido)
        Return res.ToArray()
    End Function
    Private Function Unir(partes As Byte()()) As Byte()
        Return partes.SelectMany(Function(p) p).ToArray()
    End Function
    ''' <summary>Secuencia (ASN.1 SEQUENCE): agrupa elementos en orden.</summary>
    Public Function DerSeq(ParamArray partes As Byte()()) As Byte()
        Return DerTlv(&H30, Unir(partes))
    End Function
    ''' <summary>Conjunto (ASN.1 SET).</summary>
    Public Function DerSet(ParamArray partes As Byte()()) As Byte()
        Return DerTlv(&H31, Unir(partes))
    End Function
    ''' <summary>Número entero para DER, dejando los bytes significativos sin ceros a la izquierda sobrantes.</summary>
    Public Function DerEntero(valor As Byte()) As Byte()
        ' An empty or all-zero input becomes the single byte 00.
        Dim b As List(Of Byte) = valor.SkipWhile(Function(x) x = 0).ToList()
        If b.Count = 0 Then b.Add(CByte(0))
        ' A set high bit would read as negative, so 00 is prepended. A 256-byte modulus starting
        ' with C3 becomes 257 content bytes: 02 82 01 01 00 C3 and so on.
        If (b(0) And &H80) <> 0 Then b.Insert(0, CByte(0))
        Return DerTlv(2, b.ToArray())
    End Function
    ''' <summary>Nulo para DER (ASN.1 NULL).</summary>
    Public Function DerNulo() As Byte()
        Return New Byte() {5, 0}
    End Function
    ''' <summary>Cadena de bits para DER (firmas, claves públicas, etc.).</summary>
    Public Function DerBits(contenido As Byte()) As Byte()
        ' The leading byte counts unused bits in the last byte. It is always 0 because content is
        ' whole bytes.
        Dim l As New List(Of Byte) From {CByte(0)}
        l.AddRange(contenido)
        Return DerTlv(3, l.ToArray())
    End Function
    ''' <summary>Texto para DER (ASN.1 PrintableString).</summary>
    Public Function DerTexto(s As String) As Byte()
        Return DerTlv(&H13, System.Text.Encoding.ASCII.GetBytes(s))
    End Function
    ''' <summary>Texto UTF-8 para DER (ASN.1 UTF8String).</summary>
    Public Function DerUtf8(s As String) As Byte()
        Return DerTlv(12, System.Text.Encoding.UTF8.GetBytes(s))
    End Function
    ''' <summary>Objeto (OID) en notación punteada (ej.: "1.2.840.113549.1.1.11").</summary>
    Public Function DerOid(punteado As String) As Byte()
        Dim nums() As Long = punteado.Split("."c).Select(Function(x) Long.Parse(x)).ToArray()
        ' The first two arcs share one byte as first times 40 plus second, so "1.2" becomes 2A.
        Dim l As New List(Of Byte) From {CByte(nums(0) * 40 + nums(1))}
        For i = 2 To nums.Length - 1
            Dim v As Long = nums(i)
            ' Each later arc is written in base 128, with the high bit set on every byte except
            ' the last. For example, 840 becomes 86 48.
            Dim g As New List(Of Byte) From {CByte(v And 127)}
            v >>= 7
            While v > 0
                g.Insert(0, CByte((v And 127) Or 128))
                v >>= 7
            End While
            l.AddRange(g)
        Next
        Return DerTlv(6, l.ToArray())
    End Function
End Module
