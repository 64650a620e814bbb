' Stand-in de desarrollo: una conexión del cliente, que ejecuta sus pedidos sobre SQLite; parte del servidor que reemplaza a SQL Server en esta máquina.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Partial Public Class Sesion
    Implements ICatalogo

    Private Shared ReadOnly FormatoFecha As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared ReadOnly _patrones As New Concurrent.ConcurrentDictionary(Of String, Regex)

    Private ReadOnly _red As Stream, _carpeta As String
    Private _baseLogin As String = "master", _base As String = "master"
    Private _cn As SqliteConnection
    Private _tx As Long, _ultimaTx As Long
    Private ReadOnly _adjuntas As New List(Of String)
    Private ReadOnly _tipos As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(red As Stream, carpeta As String)
        _red = red : _carpeta = carpeta
    End Sub

    Public Function Ruta(base As String) As String
        Return Path.Combine(_carpeta, base.ToLowerInvariant() & ".sqlite")
    End Function

    ''' <summary>Abre un archivo de base con lo que el T-SQL traducido necesita: intercalación TSQL
    ''' (sin distinguir mayúsculas), LIKE sin distinguir mayúsculas, RIGHT y ROUND decimal.</summary>
    Public Shared Function Conectar(ruta As String) As SqliteConnection
        Dim cn As New SqliteConnection($"Data Source={ruta};Pooling=False;Default Timeout=30")
        cn.Open()
        cn.CreateCollation("TSQL", Function(a As String, b As String) String.Compare(a, b, CultureInfo.InvariantCulture,
                                        CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth))
        cn.CreateFunction(Of Object, Object, Object)("like", Function(p, v) Como(p, v), True)
        ' The three-argument form ignores the escape character, so LIKE with ESCAPE behaves as if
        ' no escape were given, unlike SQL Server.
        cn.CreateFunction(Of Object, Object, Object, Object)("like", Function(p, v, e) Como(p, v), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_right",
            Function(s, n)
                If s Is Nothing OrElse TypeOf s Is DBNull OrElse n Is Nothing OrElse TypeOf n Is DBNull Then Return Nothing
                Dim t = Convert.ToString(s, CultureInfo.InvariantCulture), k = CInt(Convert.ToInt64(n))
                ' A negative length gives an empty string here, while SQL Server's RIGHT raises an
                ' invalid length error.
                Return If(k <= 0, "", If(k >= t.Length, t, t.Substring(t.Length - k)))
            End Function, True)
        ' ROUND como en SQL Server con decimales: exacto (49,995 → 50,00), no en punto flotante.
        cn.CreateFunction(Of Object, Object, Object)("round",
            Function(v, d)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
                ' The result is always a double and only the two-argument form exists, whereas SQL
                ' Server keeps the decimal type and accepts a third, truncating argument.
                Return CDbl(Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), CInt(Convert.ToInt64(d)), MidpointRounding.AwayFromZero))
            End Function, True)
        Return cn
    End Function

    Private Shared Function Como(p As Object, v As Object) As Object
        If p Is Nothing OrElse TypeOf p Is DBNull OrElse v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim rx = _patrones.GetOrAdd(Convert.ToString(p, CultureInfo.InvariantCulture),
            Function(patron)
                Dim sb As New StringBuilder("^"), i = 0
                While i < patron.Length
                    Dim c = patron(i), cierre = patron.IndexOf("]"c, i + 1)
                    If c = "%"c Then
                        sb.Append(".*")
                    ElseIf c = "_"c Then
                        sb.Append("."c)
                    ElseIf c = "["c AndAlso cierre > i Then
                        Dim dentro = patron.Substring(i + 1, cierre - i - 1)
                        Dim negado = dentro.StartsWith("^")
                        sb.Append("["c).Append(If(negado, "^", "")).Append(Regex.Escape(If(negado, dentro.Substring(1), dentro)).Replace("\-", "-")).Append("]"c)
                        i = cierre
                    Else
                        sb.Append(Regex.Escape(c.ToString()))
                    End If
                    i += 1
                End While
                Return New Regex(sb.Append("$"c).ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
            End Function)
        Return If(rx.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture)), 1L, 0L)
    End Function

    '── Ciclo de la conexión ─────────────────────────────────────────────────────────────

    Public Sub Atender()
        SyncLock _abiertas : _abiertas.Add(Me) : End SyncLock
        Try
            Do
                Dim m = Paquetes.Leer(_red)
                If m Is Nothing Then Exit Do
                Dim r As New Escritor
                If m.Reiniciar Then Reiniciar()
                _tipos.Clear()
                Select Case m.Tipo
                    Case 18 : r.Prelogin()
                    Case 16 : Login(m.Datos, r)
                    Case 1
                        Dim l As New Lector(m.Datos)
                        l.SaltarEncabezados()
                        Lote(l.Texto((l.D.Length - l.Pos) \ 2), New Dictionary(Of String, Object), r, False)
                    Case 3 : Rpc(m.Datos, r)
                    Case 14 : Transaccion(m.Datos, r)
                    Case 6 : r.Done(&HFD, &H20, 0, 0)
                    Case Else
                        r.ErrorSql(50000, 16, $"Tipo de mensaje TDS {m.Tipo} no soportado.") : r.Done(&HFD, 2, 0, 0)
                End Select
                Paquetes.Escribir(_red, r.Datos())
                Desadjuntar()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("Conexión cerrada por un error: " & ex.ToString())
        Finally
            _cn?.Dispose()
            Terminar()
        End Try
    End Sub

    Private Sub Login(d As Byte(), r As Escritor)
        ' Only the database name is read from the login packet, and the user name and password are
        ' never checked, unlike SQL Server authentication.
        Dim base = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        If base = "" Then base = "master"
        If Not File.Exists(Ruta(base)) Then
            r.ErrorSql(4060, 11, $"Cannot open database ""{base}"" requested by the login. The login failed.")
            r.Done(&HFD, 2, 0, 0)
            Return
        End If
        If OcupadaPorOtra(base) Then
            r.ErrorSql(924, 14, $"Database '{base}' is already open and can only have one user at a time.")
            r.Done(&HFD, 2, 0, 0)
            Return
        End If
        _baseLogin = base
        Abrir(base)
        r.EnvTexto(1, base, "master")
        r.EnvBytes(7, Collation, {})
        r.EnvTexto(4, BitConverter.ToInt32(d, 8).ToString(CultureInfo.InvariantCulture), "4096")
        r.LoginAck()
        r.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Abrir(base As String)
        _cn?.Dispose()
        _cn = Conectar(Ruta(base))
        _base = base
    End Sub

    ''' <summary>Conexión devuelta al pool y reusada: vuelve a la base del login y sin transacción.</summary>
    Private Sub Reiniciar()
        If _tx <> 0 Then
            Try
                Sqlite("ROLLBACK")
            Catch ex As SqliteException
            End Try
            _tx = 0
        End If
        If Not _base.Equals(_baseLogin, StringComparison.OrdinalIgnoreCase) Then Abrir(_baseLogin)
    End Sub

    Private Sub Rpc(d As Byte(), r As Escritor)
        Try
            Dim l As New Lector(d)
            l.SaltarEncabezados()
            Dim largo = l.U16(), proc As String
            proc = If(largo = &HFFFF, If(l.U16() = 10, "sp_executesql", "?"), l.Texto(largo))
            l.U16()
            Dim valores As New List(Of (Nombre As String, Valor As Object))
            While l.Quedan AndAlso l.D(l.Pos) <> &HFF AndAlso l.D(l.Pos) <> &H80
                Dim nombre = l.Texto(l.B())
                l.B()
                valores.Add((nombre, l.Valor()))
            End While
            ' Only sp_executesql can be called, and any other procedure name, or a procedure ID
            ' other than 10, gives error 2812.
            If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New ErrorSql(2812, $"Could not find stored procedure '{proc}'.")
            Dim pars As New Dictionary(Of String, Object)
            For k = 2 To valores.Count - 1
                pars(valores(k).Nombre.ToLowerInvariant()) = valores(k).Valor
            Next
            Lote(CStr(valores(0).Valor), pars, r, True)
        Catch ex As ErrorSql
            r.ErrorSql(ex.Numero, ex.Clase, ex.Message)
            r.Done(&HFE, 2, 0, 0)
        End Try
    End Sub

    Private Sub Transaccion(d As Byte(), r As Escritor)
        Try
            Dim l As New Lector(d)
            l.SaltarEncabezados()
            Dim tipo = l.U16()
            Select Case tipo
                Case 5                                     ' TM_BEGIN_XACT
                    Empezar(r)
                Case 7, 8                                  ' TM_COMMIT_XACT / TM_ROLLBACK_XACT
                    Dim nombre = l.Texto(l.B())
                    Dim volverAEmpezar = l.Quedan AndAlso (l.B() And 1) <> 0
                    If tipo = 7 Then
                        Sqlite("COMMIT")
                    Else
                        Try
                            Sqlite("ROLLBACK")
                        Catch ex As SqliteException
                        End Try
                    End If
                    r.EnvBytes(If(tipo = 7, 9, 10), {}, BitConverter.GetBytes(_tx))
                    _tx = 0
                    If volverAEmpezar Then Empezar(r)
                Case Else
                    Throw New ErrorSql(50000, $"Pedido de transacción {tipo} no soportado.")
            End Select
            r.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Dim e = AErrorSql(ex)
            r.ErrorSql(e.Numero, e.Clase, e.Message)
            r.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub Empezar(r As Escritor)
        Sqlite("BEGIN")
        _ultimaTx += 1 : _tx = _ultimaTx
        r.EnvBytes(8, BitConverter.GetBytes(_tx), {})
    End Sub

    '── Lotes y sentencias ───────────────────────────────────────────────────────────────

    Private Sub Lote(sql As String, pars As Dictionary(Of String, Object), r As Escritor, rpc As Boolean)
        Dim fin = If(rpc, &HFE, &HFD)
        Try
            ' The first failing statement ends the whole batch, whereas in SQL Server many errors,
            ' such as a duplicate key, end only that statement and the batch goes on.
            For Each s In Traductor.Sentencias(sql)
                Ejecutar(s, pars, r, rpc)
            Next
            If rpc Then r.EstadoRetorno(0)
            r.Done(fin, 0, 0, 0)
        Catch ex As Exception
            Dim e = AErrorSql(ex)
            Console.Error.WriteLine($"Error {e.Numero}: {e.Message}{vbLf}  en: {sql.Trim()}")
            While e IsNot Nothing
                r.ErrorSql(e.Numero, e.Clase, e.Message)
                e = e.Otro
            End While
            r.Done(fin, 2, 0, 0)
        End Try
    End Sub

    Private Sub Ejecutar(s As Sentencia, pars As Dictionary(Of String, Object), r As Escritor, rpc As Boolean)
        If s.Bloque IsNot Nothing Then
            For Each h In s.Bloque : Ejecutar(h, pars, r, rpc) : Next
            Return
        End If
        Dim tr As New Traductor(Me, pars)
        If s.Condicion IsNot Nothing Then
            Dim sql = "SELECT CASE WHEN " & tr.Emitir(s.Condicion) & " THEN 1 ELSE 0 END"
            If CLng(Correr(sql, tr, pars, Nothing).Filas(0)(0)) = 1 Then
                Ejecutar(s.Entonces, pars, r, rpc)
            ElseIf s.Sino IsNot Nothing Then
                Ejecutar(s.Sino, pars, r, rpc)
            End If
            Return
        End If
        Dim L = s.Tokens, hecho = If(rpc, &HFF, &HFD)
        Dim nombre = Function(k As Integer) If(L.Count > k, L(k).Texto, "")
        Select Case L(0).Texto.ToUpperInvariant()
            Case "USE"
                If Not File.Exists(Ruta(nombre(1))) Then Throw New ErrorSql(911, $"Database '{nombre(1)}' does not exist. Make sure that the name is entered correctly.")
                If OcupadaPorOtra(nombre(1)) Then Throw New ErrorSql(924, $"Database '{nombre(1)}' is already open and can only have one user at a time.", 14)
                Dim anterior = _base
                Abrir(nombre(1))
                r.EnvTexto(1, nombre(1), anterior)
            ' SET options and PRINT are accepted and ignored, so no option changes and no
            ' informational message is sent, unlike SQL Server.
            Case "SET", "PRINT"
            Case "CREATE"
                If L(1).Es("DATABASE") Then
                    If File.Exists(Ruta(nombre(2))) Then Throw New ErrorSql(1801, $"Database '{nombre(2)}' already exists. Choose a different database name.")
                    Using cn = Conectar(Ruta(nombre(2))), c = cn.CreateCommand()
                        c.CommandText = "PRAGMA journal_mode=WAL"
                        c.ExecuteNonQuery()
                    End Using
                Else
                    Sqlite(If(L(1).Es("TABLE"), tr.CrearTabla(L), tr.Sql(L)))
                    _tipos.Clear()
                End If
                r.Done(hecho, 1, 0, 0)
            Case "ALTER"
                If L(1).Es("DATABASE") Then AlterarBase(L) : r.Done(hecho, 0, 0, 0) : Return
                For Each q In tr.AlterarTabla(L) : Sqlite(q) : Next
                _tipos.Clear()
                r.Done(hecho, 1, 0, 0)
            Case "MERGE"
                Dim total = 0
                For Each parte In Traductor.Merge(L)
                    Dim t2 As New Traductor(Me, pars)
                    total += Correr(t2.Sql(parte), t2, pars, Nothing).Afectadas
                Next
                r.Done(hecho, &H11, &HC5, total)
            Case "BACKUP"
                Respaldar(L, pars)
                r.Done(hecho, 0, 0, 0)
            Case "RESTORE"
                If L(1).Es("FILELISTONLY") Then
                    r.Done(hecho, &H11, &HC1, ListarArchivos(L, pars, r))
                Else
                    Restaurar(L, pars)
                    r.Done(hecho, 0, 0, 0)
                End If
            Case "BEGIN", "COMMIT", "ROLLBACK"
                ' Transaction statements go straight to SQLite, so a nested BEGIN TRAN fails
                ' instead of raising the transaction count as in SQL Server.
                Sqlite(If(L(0).Es("BEGIN"), "BEGIN", L(0).Texto.ToUpperInvariant()))
            Case "THROW"
                Dim a = Traductor.Argumentos(L.Skip(1).ToList())
                ' The error number is not checked against SQL Server's required THROW range of
                ' 50000 and above.
                Throw New ErrorSql(CInt(a(0)(0).Texto), a(1)(0).Texto)
            Case "RAISERROR"
                Dim a = Traductor.Argumentos(L(1).Hijos)
                Throw New ErrorSql(50000, a(0)(0).Texto, CInt(a(1)(0).Texto))
            Case Else
                Dim esSelect = L(0).Es("SELECT")
                Dim res = Correr(tr.Sql(L), tr, pars, r)
                Dim comando = If(esSelect, &HC1, If(L(0).Es("INSERT"), &HC3, If(L(0).Es("DELETE"), &HC4, &HC5)))
                r.Done(hecho, &H11, comando, If(esSelect, res.Filas.Count, res.Afectadas))
        End Select
    End Sub

    Private Sub Sqlite(sql As String)
        Using c = _cn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Ejecuta una sentencia ya traducida; si devuelve filas y hay escritor, manda el resultado.</summary>
    Private Function Correr(sql As String, tr As Traductor, pars As Dictionary(Of String, Object), r As Escritor) As (Filas As List(Of Object()), Afectadas As Integer)
        Dim filas As New List(Of Object())
        Using c = _cn.CreateCommand()
            c.CommandText = sql
            For Each n In tr.Usados
                c.Parameters.AddWithValue(n, ParaSqlite(pars(n)))
            Next
            Using rd = c.ExecuteReader()
                If rd.FieldCount > 0 Then
                    While rd.Read()
                        Dim f(rd.FieldCount - 1) As Object
                        rd.GetValues(f)
                        filas.Add(f)
                    End While
                    If r IsNot Nothing Then r.Resultado(Columnas(rd, filas), filas)
                End If
                Return (filas, Math.Max(0, rd.RecordsAffected))
            End Using
        End Using
    End Function

    Private Shared Function ParaSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is DateTime Then Return CDate(v).ToString(FormatoFecha, CultureInfo.InvariantCulture)
        Return v
    End Function

    '── Tipos de las columnas del resultado ──────────────────────────────────────────────

    ''' <summary>Columnas de tablas: su tipo declarado. Calculadas: el tipo que muestran sus valores.
    ''' Convierte los valores de las filas al tipo .NET de cada columna.</summary>
    Private Function Columnas(rd As SqliteDataReader, filas As List(Of Object())) As List(Of Columna)
        Dim esquema = rd.GetSchemaTable(), cols As New List(Of Columna)
        For i = 0 To rd.FieldCount - 1
            Dim fila = esquema.Rows(i), declarado As String = Nothing
            Dim tabla = Convert.ToString(fila("BaseTableName")), columna = Convert.ToString(fila("BaseColumnName"))
            If tabla <> "" AndAlso columna <> "" Then
                Dim esq = Convert.ToString(fila("BaseSchemaName"))
                TiposColumnas(If(esq = "", "main", esq), tabla).TryGetValue(columna, declarado)
            End If
            Dim n = i
            ' Computed columns take their type from the values returned, so the same expression
            ' can come back as int, bigint, decimal or nvarchar depending on the rows, and an
            ' empty result gives nvarchar; SQL Server types it from the expression.
            Dim c = If(PorDeclaracion(declarado), PorValores(filas.Select(Function(f) f(n)).ToList()))
            c.Nombre = rd.GetName(i)
            For Each f In filas
                f(i) = AlTipo(f(i), c)
            Next
            cols.Add(c)
        Next
        Return cols
    End Function

    Private Shared Function PorDeclaracion(declarado As String) As Columna
        If declarado Is Nothing Then Return Nothing
        Dim t = declarado.ToUpperInvariant()
        Dim m = Regex.Match(t, "DECIMAL\((\d+),(\d+)\)")
        If m.Success Then Return New Columna With {.Tipo = "decimal", .Precision = CByte(m.Groups(1).Value), .Escala = CByte(m.Groups(2).Value)}
        If t.StartsWith("BIGINT") Then Return New Columna With {.Tipo = "bigint"}
        If t.Contains("INT") Then Return New Columna With {.Tipo = "int"}
        If t = "BIT" Then Return New Columna With {.Tipo = "bit"}
        If t.StartsWith("DATE") Then Return New Columna With {.Tipo = "datetime"}
        If t.Contains("CHAR") Then Return New Columna With {.Tipo = "nvarchar", .Largo = Not t.Contains("(")}
        If t.Contains("BINARY") Then Return New Columna With {.Tipo = "varbinary", .Largo = True}
        If t = "FLOAT" Then Return New Columna With {.Tipo = "float"}
        Return Nothing
    End Function

    Private Shared Function PorValores(valores As List(Of Object)) As Columna
        Dim v = valores.Where(Function(x) x IsNot Nothing AndAlso Not TypeOf x Is DBNull).ToList()
        If v.Count = 0 Then Return New Columna With {.Tipo = "nvarchar"}
        If v.Any(Function(x) TypeOf x Is Byte()) Then Return New Columna With {.Tipo = "varbinary", .Largo = True}
        If v.Any(Function(x) TypeOf x Is String) Then
            If v.All(Function(x) TypeOf x Is String AndAlso Regex.IsMatch(CStr(x), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")) Then Return New Columna With {.Tipo = "datetime"}
            Return New Columna With {.Tipo = "nvarchar", .Largo = v.Any(Function(x) Convert.ToString(x, CultureInfo.InvariantCulture).Length > 4000)}
        End If
        If v.Any(Function(x) TypeOf x Is Double) Then
            Dim escala = v.Max(Function(x) (Decimal.GetBits(ADecimal(x))(3) >> 16) And 255)
            Return New Columna With {.Tipo = "decimal", .Escala = CByte(escala)}
        End If
        Return New Columna With {.Tipo = If(v.All(Function(x) CLng(x) >= Integer.MinValue AndAlso CLng(x) <= Integer.MaxValue), "int", "bigint")}
    End Function

    Private Shared Function ADecimal(x As Object) As Decimal
        If TypeOf x Is String Then Return Decimal.Parse(CStr(x), NumberStyles.Float, CultureInfo.InvariantCulture)
        Return Convert.ToDecimal(x, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function AlTipo(v As Object, c As Columna) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Try
            Select Case c.Tipo
                Case "int" : Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
                Case "bigint" : Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
                Case "bit" : Return Convert.ToInt64(v, CultureInfo.InvariantCulture) <> 0
                Case "float" : Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case "decimal" : Return Math.Round(ADecimal(v), c.Escala, MidpointRounding.AwayFromZero)
                Case "datetime"
                    Dim d As DateTime
                    If DateTime.TryParseExact(CStr(v), {FormatoFecha, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss"},
                                              CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                    Return DBNull.Value
                Case "varbinary" : Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(CStr(v)))
                Case Else : Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
            ' Values that don't convert become NULL silently, where SQL Server would raise a
            ' conversion error.
            Return DBNull.Value
        End Try
    End Function

    '── Catálogo (ICatalogo) ─────────────────────────────────────────────────────────────

    Public Function IdBase(nombre As String) As Object Implements ICatalogo.IdBase
        If nombre Is Nothing Then nombre = _base
        Dim sistema = Array.FindIndex({"master", "tempdb", "model", "msdb"}, Function(x) x.Equals(nombre, StringComparison.OrdinalIgnoreCase))
        If sistema >= 0 Then Return sistema + 1
        If Not File.Exists(Ruta(nombre)) Then Return Nothing
        Dim bases = Directory.GetFiles(_carpeta, "*.sqlite").Select(Function(f) Path.GetFileNameWithoutExtension(f)).
            Where(Function(f) Not {"master", "tempdb", "model", "msdb"}.Contains(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        ' User database ids follow name order, not creation order as in SQL Server, so adding a
        ' database can change the ids of others.
        Return 5 + bases.IndexOf(nombre.ToLowerInvariant())
    End Function

    Private Function Partes(nombre As String) As (Base As String, Tabla As String)
        Dim p = nombre.Split("."c).Select(Function(x) x.Trim().Trim("["c, "]"c)).ToArray()
        Return (If(p.Length >= 3, p(p.Length - 3), _base), p(p.Length - 1))
    End Function

    Public Function IdObjeto(nombre As String) As Object Implements ICatalogo.IdObjeto
        If nombre Is Nothing Then Return Nothing
        Dim p = Partes(nombre)
        If Not File.Exists(Ruta(p.Base)) Then Return Nothing
        Dim cn = If(p.Base.Equals(_base, StringComparison.OrdinalIgnoreCase), _cn, Conectar(Ruta(p.Base)))
        Try
            Using c = cn.CreateCommand()
                c.CommandText = "SELECT rowid FROM sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE"
                c.Parameters.AddWithValue("@n", p.Tabla)
                Dim v = c.ExecuteScalar()
                Return If(v Is Nothing, Nothing, CObj(1000 + CLng(v)))
            End Using
        Finally
            If cn IsNot _cn Then cn.Dispose()
        End Try
    End Function

    Public Function LargoColumna(tabla As String, columna As String) As Object Implements ICatalogo.LargoColumna
        If tabla Is Nothing OrElse columna Is Nothing Then Return Nothing
        Dim tipo As String = Nothing
        If Not TiposColumnas(Esquema(Partes(tabla).Base), Partes(tabla).Tabla).TryGetValue(columna, tipo) Then Return Nothing
        Dim m = Regex.Match(tipo, "CHAR\((\d+)\)", RegexOptions.IgnoreCase)
        ' Every CHAR(n) type reports 2n bytes, as nvarchar would, whereas SQL Server's COL_LENGTH
        ' gives n for char and varchar; other sizes, such as 1 for bit, are reported as 4 here.
        If m.Success Then Return 2 * CInt(m.Groups(1).Value)
        If tipo.ToUpperInvariant().Contains("CHAR") OrElse tipo.ToUpperInvariant().Contains("BINARY") Then Return -1
        Return If(tipo.ToUpperInvariant().StartsWith("BIGINT") OrElse tipo.ToUpperInvariant().StartsWith("DATETIME"), 8, 4)
    End Function

    ''' <summary>Esquema de SQLite para una base: "main" si es la actual; si no, la adjunta con su nombre.</summary>
    Public Function Esquema(baseDatos As String) As String Implements ICatalogo.Esquema
        If baseDatos = "" OrElse baseDatos.Equals(_base, StringComparison.OrdinalIgnoreCase) Then Return "main"
        Dim apodo = baseDatos.ToLowerInvariant()
        If _adjuntas.Contains(apodo) Then Return apodo
        If Not File.Exists(Ruta(baseDatos)) Then Throw New ErrorSql(208, $"Invalid object name '{baseDatos}'.")
        Using c = _cn.CreateCommand()
            c.CommandText = $"ATTACH DATABASE @r AS {Traductor.Q(apodo)}"
            c.Parameters.AddWithValue("@r", Ruta(baseDatos))
            c.ExecuteNonQuery()
        End Using
        _adjuntas.Add(apodo)
        Return apodo
    End Function

    Private Sub Desadjuntar()
        If _tx <> 0 OrElse _cn Is Nothing Then Return
        For Each a In _adjuntas
            Sqlite("DETACH DATABASE " & Traductor.Q(a))
        Next
        _adjuntas.Clear()
    End Sub

    Public Function TiposColumnas(esquema As String, tabla As String) As Dictionary(Of String, String) Implements ICatalogo.TiposColumnas
        Dim clave = esquema & "." & tabla, r As Dictionary(Of String, String) = Nothing
        If _tipos.TryGetValue(clave, r) Then Return r
        r = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using c = _cn.CreateCommand()
            c.CommandText = $"SELECT name, type FROM pragma_table_info(@t, @e)"
            c.Parameters.AddWithValue("@t", tabla)
            c.Parameters.AddWithValue("@e", esquema)
            Using rd = c.ExecuteReader()
                While rd.Read() : r(rd.GetString(0)) = rd.GetString(1) : End While
            End Using
        End Using
        _tipos(clave) = r
        Return r
    End Function

    '── Errores ──────────────────────────────────────────────────────────────────────────

    ''' <summary>Errores de SQLite con el número que daría SQL Server.</summary>
    Private Function AErrorSql(ex As Exception) As ErrorSql
        If TypeOf ex Is ErrorSql Then Return DirectCast(ex, ErrorSql)
        Dim s = TryCast(ex, SqliteException)
        If s Is Nothing Then Return New ErrorSql(50000, ex.GetType().Name & ": " & ex.Message)
        Dim m = Regex.Match(s.Message, "'(.*)'\.?$", RegexOptions.Singleline)
        Dim texto = If(m.Success, m.Groups(1).Value, s.Message)
        Dim despues = Function(prefijo As String) Regex.Replace(texto.Substring(texto.IndexOf(prefijo, StringComparison.Ordinal) + prefijo.Length), " - .*$", "").Trim().Trim(""""c)
        ' The message leaves out the constraint name and the duplicate key value that SQL Server's
        ' error 2627 includes.
        If s.SqliteExtendedErrorCode = 1555 Then Return New ErrorSql(2627, $"Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object 'dbo.{despues(":").Split("."c)(0)}'.", 14)
        If s.SqliteExtendedErrorCode = 2067 Then Return New ErrorSql(2601, $"Cannot insert duplicate key row in object 'dbo.{despues(":").Split("."c)(0)}' with unique index ({despues(":")}).", 14)
        If texto.Contains("NOT NULL constraint failed") Then
            Dim tc = despues(":").Split("."c)
            Return New ErrorSql(515, $"Cannot insert the value NULL into column '{tc.Last()}', table '{_base}.dbo.{tc(0)}'; column does not allow nulls. INSERT fails.")
        End If
        If texto.Contains("FOREIGN KEY constraint failed") OrElse texto.Contains("CHECK constraint failed") Then Return New ErrorSql(547, "The statement conflicted with a constraint. " & texto)
        If texto.StartsWith("no such table:") Then Return New ErrorSql(208, $"Invalid object name '{despues(":")}'.")
        If texto.StartsWith("no such column:") Then Return New ErrorSql(207, $"Invalid column name '{despues(":")}'.")
        If texto.Contains("syntax error") OrElse texto.Contains("incomplete input") Then
            Dim cerca = Regex.Match(texto, "near ""(.*)""")
            Return New ErrorSql(102, $"Incorrect syntax near '{If(cerca.Success, cerca.Groups(1).Value.Trim(""""c), "")}'.", 15)
        End If
        If texto.Contains("already exists") Then Return New ErrorSql(2714, $"There is already an object named '{Regex.Match(texto, "\w+ (\S+) already").Groups(1).Value}' in the database.")
        If texto.StartsWith("duplicate column name:") Then Return New ErrorSql(2705, $"Column names in each table must be unique. Column name '{despues(":")}' is specified more than once.")
        Return New ErrorSql(50000, texto)
    End Function
End Class
