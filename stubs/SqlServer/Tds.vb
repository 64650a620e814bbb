' Stand-in de desarrollo: protocolo TDS (paquetes, pedidos y tokens) del servidor que reemplaza a SQL Server en esta máquina.
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>Un mensaje TDS completo, armado con todos sus paquetes.</summary>
Public Class MensajeTds
    Public Tipo As Byte
    Public Reiniciar As Boolean      ' RESETCONNECTION / RESETCONNECTIONSKIPTRAN
    Public Datos As Byte()
End Class

''' <summary>Columna de un resultado: tipo TDS que se le anuncia al cliente.</summary>
Public Class Columna
    Public Nombre As String
    Public Tipo As String            ' int, bigint, bit, decimal, datetime, float, nvarchar, varbinary
    Public Precision As Byte = 38
    Public Escala As Byte
    Public Largo As Boolean          ' nvarchar(max) / varbinary(max)
End Class

Public Module Paquetes
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

    Public Function Leer(s As Stream) As MensajeTds
        Dim ms As New MemoryStream, m As MensajeTds = Nothing
        Do
            Dim h = LeerExacto(s, 8)
            If h Is Nothing Then Return Nothing
            Dim d = LeerExacto(s, (h(2) * 256 + h(3)) - 8)
            If d Is Nothing Then Return Nothing
            If m Is Nothing Then m = New MensajeTds With {.Tipo = h(0), .Reiniciar = (h(1) And &H18) <> 0}
            ms.Write(d, 0, d.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        m.Datos = ms.ToArray()
        Return m
    End Function

    Private Function LeerExacto(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte, pos = 0
        While pos < n
            Dim leidos = s.Read(b, pos, n - pos)
            If leidos <= 0 Then Return Nothing
            pos += leidos
        End While
        Return b
    End Function

    ''' <summary>Manda una respuesta partida en paquetes de 4096 bytes (tipo 4: resultado tabular).</summary>
    Public Sub Escribir(s As Stream, datos As Byte())
        ' Responses are always split at 4096 bytes, whatever packet size the client asked for at
        ' login, whereas SQL Server splits at the negotiated size.
        Const Util = 4096 - 8
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(Util, datos.Length - pos)
            Dim fin = pos + n >= datos.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = CByte(If(fin, 1, 0)) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255)
            ' Every packet carries session id 51 and a zero window byte, whereas SQL Server puts
            ' each session's own id in the header.
            p(5) = 51 : p(6) = CByte(id And 255)
            Array.Copy(datos, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n : id += 1
        Loop While pos < datos.Length
        s.Flush()
    End Sub
End Module

''' <summary>Lee los datos de un pedido (little-endian).</summary>
Public Class Lector
    Public D As Byte(), Pos As Integer
    Public Sub New(datos As Byte(), Optional inicio As Integer = 0)
        D = datos : Pos = inicio
    End Sub
    Public ReadOnly Property Quedan As Boolean
        Get
            Return Pos < D.Length
        End Get
    End Property
    Public Function B() As Byte
        Pos += 1 : Return D(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(D, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(D, Pos - 4)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(D, Pos, r, 0, n) : Pos += n : Return r
    End Function
    Public Function Texto(caracteres As Integer) As String
        Pos += caracteres * 2 : Return Encoding.Unicode.GetString(D, Pos - caracteres * 2, caracteres * 2)
    End Function
    ''' <summary>Salta ALL_HEADERS (TDS 7.2+).</summary>
    Public Sub SaltarEncabezados()
        Pos += BitConverter.ToInt32(D, Pos)
    End Sub

    ''' <summary>Lee TYPE_INFO y el valor de un parámetro RPC; devuelve el valor .NET (Nothing si es NULL).</summary>
    Public Function Valor() As Object
        Dim t = B()
        Select Case t
            Case &H1F : Return Nothing
            Case &H30 : Return CInt(B())
            Case &H32 : Return B() <> 0
            Case &H34 : Return CInt(BitConverter.ToInt16(Bytes(2), 0))
            Case &H38 : Return I32()
            Case &H7F : Return BitConverter.ToInt64(Bytes(8), 0)
            Case &H3E : Return BitConverter.ToDouble(Bytes(8), 0)
            Case &H3D : Return FechaTds(Bytes(8))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24         ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                B()
                Dim n = B()
                If n = 0 Then Return Nothing
                Dim v = Bytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CInt(v(0)), If(n = 2, CInt(BitConverter.ToInt16(v, 0)), If(n = 4, CObj(BitConverter.ToInt32(v, 0)), BitConverter.ToInt64(v, 0))))
                    Case &H68 : Return v(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
                    Case &H6E : Return If(n = 4, BitConverter.ToInt32(v, 0) / 10000D, ((CLng(BitConverter.ToInt32(v, 0)) << 32) Or BitConverter.ToUInt32(v, 4)) / 10000D)
                    Case &H6F : Return FechaTds(v)
                    Case Else : Return New Guid(v).ToString()
                End Select
            Case &H6A, &H6C                                    ' DECIMALN, NUMERICN
                B()
                B()
                Dim escala = B(), n = B()
                If n = 0 Then Return Nothing
                Dim signo = B(), m(15) As Byte
                Array.Copy(Bytes(n - 1), m, n - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), signo = 0, escala)
            Case &H28                                          ' DATEN
                Dim n = B()
                If n = 0 Then Return Nothing
                Dim v = Bytes(3)
                Return New DateTime(1, 1, 1).AddDays(v(0) Or (CInt(v(1)) << 8) Or (CInt(v(2)) << 16))
            Case &H2A                                          ' DATETIME2N
                Dim escala = B(), n = B()
                If n = 0 Then Return Nothing
                Dim v = Bytes(n), unidades As Long = 0
                For i = n - 4 To 0 Step -1 : unidades = unidades * 256 + v(i) : Next
                Dim dias = v(n - 3) Or (CInt(v(n - 2)) << 8) Or (CInt(v(n - 1)) << 16)
                Return New DateTime(1, 1, 1).AddDays(dias).AddTicks(unidades * CLng(10 ^ (7 - escala)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD            ' (n)varchar, (n)char, varbinary, binary
                Dim max = U16()
                Dim esTexto = t <> &HA5 AndAlso t <> &HAD
                If esTexto Then Bytes(5)
                Dim v As Byte()
                If max = &HFFFF Then
                    v = Plp()
                Else
                    Dim n = U16()
                    v = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If v Is Nothing OrElse Not esTexto Then Return v
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(v), Encoding.Latin1.GetString(v))
            Case &H63, &H23, &H22                              ' ntext, text, image
                I32()
                If t <> &H22 Then Bytes(5)
                Dim n = I32()
                If n = -1 Then Return Nothing
                Dim v = Bytes(n)
                Return If(t = &H63, Encoding.Unicode.GetString(v), If(t = &H23, CObj(Encoding.Latin1.GetString(v)), v))
            ' Parameter types outside this list, such as real, money, smalldatetime, time,
            ' datetimeoffset, xml or table-valued parameters, raise error 8009 here, whereas SQL
            ' Server accepts them.
            Case Else
                Throw New ErrorSql(8009, $"El tipo de datos TDS 0x{t:X2} de un parámetro no está soportado.")
        End Select
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(Bytes(8), 0)
        If total = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Bytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function FechaTds(v As Byte()) As DateTime
        If v.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0))
    End Function
End Class

''' <summary>Arma la respuesta: tokens TDS en little-endian.</summary>
Public Class Escritor
    Private ReadOnly _m As New MemoryStream

    Public Function Datos() As Byte()
        Return _m.ToArray()
    End Function
    Public Sub B(v As Integer)
        _m.WriteByte(CByte(v And 255))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        _m.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub I64(v As Long)
        _m.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub Bytes(v As Byte())
        _m.Write(v, 0, v.Length)
    End Sub
    Public Sub BTexto(s As String)       ' B_VARCHAR
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsTexto(s As String)      ' US_VARCHAR
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>Respuesta a PRELOGIN: versión 15.0.2000, sin cifrado (ENCRYPT_NOT_SUP), sin MARS.</summary>
    Public Sub Prelogin()
        Dim opciones = {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim desplazamiento = opciones.Length * 5 + 1
        For Each o In opciones
            B(o.Item1) : B(desplazamiento >> 8) : B(desplazamiento) : B(0) : B(o.Item2.Length)
            desplazamiento += o.Item2.Length
        Next
        B(&HFF)
        For Each o In opciones : Bytes(o.Item2) : Next
    End Sub

    Public Sub EnvTexto(tipo As Integer, nuevo As String, viejo As String)
        B(&HE3) : U16(3 + 2 * (nuevo.Length + viejo.Length)) : B(tipo) : BTexto(nuevo) : BTexto(viejo)
    End Sub
    Public Sub EnvBytes(tipo As Integer, nuevo As Byte(), viejo As Byte())
        B(&HE3) : U16(3 + nuevo.Length + viejo.Length) : B(tipo)
        B(nuevo.Length) : Bytes(nuevo) : B(viejo.Length) : Bytes(viejo)
    End Sub

    Public Sub LoginAck()
        Const Programa = "Microsoft SQL Server"
        B(&HAD) : U16(1 + 4 + 1 + Programa.Length * 2 + 4)
        B(1) : Bytes({&H74, 0, 0, 4}) : BTexto(Programa) : Bytes({15, 0, 7, &HD0})
    End Sub

    Public Sub Done(token As Integer, estado As Integer, comando As Integer, filas As Long)
        B(token) : U16(estado) : U16(comando) : I64(filas)
    End Sub

    Public Sub ErrorSql(numero As Integer, clase As Integer, mensaje As String)
        Const Servidor = "localhost"
        B(&HAA) : U16(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + Servidor.Length * 2 + 1 + 4)
        I32(numero) : B(1) : B(clase) : UsTexto(mensaje) : BTexto(Servidor) : BTexto("") : I32(1)
    End Sub

    Public Sub EstadoRetorno(v As Integer)
        B(&H79) : I32(v)
    End Sub

    ''' <summary>COLMETADATA y una fila ROW por cada fila; los valores ya vienen con el tipo .NET de su columna.</summary>
    Public Sub Resultado(cols As List(Of Columna), filas As List(Of Object()))
        B(&H81) : U16(cols.Count)
        For Each c In cols
            ' Every column goes out with user type 0 and only the nullable flag, whereas SQL
            ' Server sets the flags from the column's definition, such as NOT NULL, identity or
            ' computed.
            I32(0) : U16(1)                                  ' UserType, Flags (nullable)
            Select Case c.Tipo
                Case "int" : B(&H26) : B(4)
                Case "bigint" : B(&H26) : B(8)
                Case "bit" : B(&H68) : B(1)
                ' A decimal column is always declared with 17 bytes, and each value is written
                ' with 17 bytes, whatever its precision, whereas SQL Server uses 5, 9, 13 or 17
                ' bytes by precision.
                Case "decimal" : B(&H6A) : B(17) : B(c.Precision) : B(c.Escala)
                Case "datetime" : B(&H6F) : B(8)
                Case "float" : B(&H6D) : B(8)
                ' A varbinary or nvarchar column that is not max is always declared with 8000
                ' bytes, and any other type name is sent as nvarchar, whereas SQL Server declares
                ' each column's real type and length.
                Case "varbinary" : B(&HA5) : U16(If(c.Largo, &HFFFF, 8000))
                Case Else : B(&HE7) : U16(If(c.Largo, &HFFFF, 8000)) : Bytes(Collation)
            End Select
            BTexto(If(c.Nombre.Length > 128, c.Nombre.Substring(0, 128), c.Nombre))
        Next
        For Each f In filas
            B(&HD1)
            For i = 0 To cols.Count - 1
                ValorFila(cols(i), f(i))
            Next
        Next
    End Sub

    Private Sub ValorFila(c As Columna, v As Object)
        Dim nulo = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Tipo
            Case "int" : If nulo Then B(0) Else B(4) : I32(CInt(v))
            Case "bigint" : If nulo Then B(0) Else B(8) : I64(CLng(v))
            Case "bit" : If nulo Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
            Case "float" : If nulo Then B(0) Else B(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case "datetime"
                If nulo Then B(0) : Return
                Dim d = CDate(v)
                Dim dias = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim tics = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If tics >= 25920000 Then dias += 1 : tics = 0
                B(8) : I32(dias) : I32(CInt(CUInt(tics)))
            Case "decimal"
                If nulo Then B(0) : Return
                Dim d = Math.Round(CDec(v), c.Escala, MidpointRounding.AwayFromZero)
                Dim bits = Decimal.GetBits(d)
                Dim entero = New BigInteger(CUInt(bits(0))) + (New BigInteger(CUInt(bits(1))) << 32) + (New BigInteger(CUInt(bits(2))) << 64)
                entero *= BigInteger.Pow(10, c.Escala - ((bits(3) >> 16) And 255))
                Dim m(15) As Byte, e = entero.ToByteArray()
                Array.Copy(e, m, Math.Min(16, e.Length))
                B(17) : B(If(d < 0, 0, 1)) : Bytes(m)
            Case Else
                Dim datos As Byte() = Nothing
                If Not nulo Then datos = If(c.Tipo = "varbinary", CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                If c.Largo Then
                    If nulo Then I64(-1) : Return
                    I64(datos.Length)
                    If datos.Length > 0 Then I32(datos.Length) : Bytes(datos)
                    I32(0)
                ElseIf nulo Then
                    U16(&HFFFF)
                Else
                    U16(datos.Length) : Bytes(datos)
                End If
        End Select
    End Sub
End Class

''' <summary>Error que viaja al cliente como token ERROR (SqlException.Number = Numero).</summary>
Public Class ErrorSql
    Inherits Exception
    Public ReadOnly Numero As Integer, Clase As Integer
    ''' <summary>Error que lo sigue en la misma respuesta (p. ej. 3013 después de 3201).</summary>
    Public Otro As ErrorSql
    Public Sub New(numero As Integer, mensaje As String, Optional clase As Integer = 16)
        MyBase.New(mensaje)
        Me.Numero = numero : Me.Clase = clase
    End Sub
End Class
