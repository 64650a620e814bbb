' Stand-in de desarrollo: traduce a SQLite el T-SQL del programa y de sus scripts; parte del servidor que reemplaza a SQL Server en esta máquina.
Imports System.Globalization
Imports System.Text

Public Enum TipoTok
    Palabra     ' identificador o palabra clave sin comillas
    Nombre      ' [nombre] o "nombre"
    Cadena      ' 'texto' o N'texto' (Texto: el contenido)
    Numero
    Parametro   ' @nombre
    Simbolo
    Grupo       ' ( ... ), con Hijos
    Crudo       ' SQL de SQLite ya traducido
End Enum

Public Class Tok
    Public Tipo As TipoTok, Texto As String, Hijos As List(Of Tok)
    Public Sub New(tipo As TipoTok, texto As String, Optional hijos As List(Of Tok) = Nothing)
        Me.Tipo = tipo : Me.Texto = texto : Me.Hijos = hijos
    End Sub
    Public Function Es(ParamArray palabras() As String) As Boolean
        Return Tipo = TipoTok.Palabra AndAlso palabras.Any(Function(p) String.Equals(p, Texto, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Function Sim(s As String) As Boolean
        Return Tipo = TipoTok.Simbolo AndAlso Texto = s
    End Function
End Class

''' <summary>Una sentencia del lote: simple (Tokens), IF (Condicion/Entonces/Sino) o BEGIN...END (Bloque).</summary>
Public Class Sentencia
    Public Tokens As List(Of Tok)
    Public Condicion As List(Of Tok)
    Public Entonces As Sentencia, Sino As Sentencia
    Public Bloque As List(Of Sentencia)
End Class

''' <summary>Lo que la traducción le pregunta a la sesión sobre bases, tablas y columnas.</summary>
Public Interface ICatalogo
    Function IdBase(nombre As String) As Object
    Function IdObjeto(nombre As String) As Object
    Function LargoColumna(tabla As String, columna As String) As Object
    Function Esquema(baseDatos As String) As String
    Function TiposColumnas(esquema As String, tabla As String) As Dictionary(Of String, String)
    ''' <summary>Filas de sys.master_files: database_id, file_id, type, name, physical_name.</summary>
    Function Archivos() As List(Of Object())
End Interface

Public Class Traductor
    Public Const Ahora = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    Private Shared ReadOnly Reservadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IS", "IN", "LIKE", "BETWEEN", "AS", "ON", "JOIN", "LEFT", "RIGHT",
        "INNER", "OUTER", "CROSS", "FULL", "GROUP", "ORDER", "BY", "HAVING", "ASC", "DESC", "CASE", "WHEN", "THEN", "ELSE",
        "END", "DISTINCT", "TOP", "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE", "MERGE", "USING", "MATCHED",
        "OUTPUT", "UNION", "ALL", "EXISTS", "ESCAPE", "IF", "BEGIN", "CREATE", "TABLE", "ALTER", "ADD", "DROP", "PRIMARY",
        "KEY", "DEFAULT", "IDENTITY", "CONSTRAINT", "UNIQUE", "REFERENCES", "FOREIGN", "CHECK", "USE", "DATABASE", "WITH",
        "COLLATE", "EXCEPT", "INTERSECT", "PERCENT", "TRAN", "TRANSACTION", "COMMIT", "ROLLBACK", "DECLARE", "EXEC",
        "EXECUTE", "PRINT", "RETURN", "WHILE", "INDEX", "CLUSTERED", "NONCLUSTERED", "NULL", "COLUMN", "TARGET", "SOURCE"}

    Private Shared ReadOnly Comienzos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "MERGE", "BEGIN", "CREATE", "ALTER", "DROP", "EXEC", "EXECUTE", "USE", "SET",
        "PRINT", "DECLARE", "RETURN", "IF", "THROW", "RAISERROR", "TRUNCATE", "WHILE", "COMMIT", "ROLLBACK", "BACKUP", "RESTORE"}

    Private ReadOnly _cat As ICatalogo
    Private ReadOnly _pars As Dictionary(Of String, Object)
    ''' <summary>Parámetros (en minúsculas, con @) que aparecen en lo traducido.</summary>
    Public ReadOnly Usados As New HashSet(Of String)

    Public Sub New(cat As ICatalogo, pars As Dictionary(Of String, Object))
        _cat = cat : _pars = pars
    End Sub

    '── Tokens y sentencias ──────────────────────────────────────────────────────────────

    Public Shared Function Separar(sql As String) As List(Of Tok)
        Dim pila As New Stack(Of List(Of Tok)), actual As New List(Of Tok), i = 0
        Dim sig = Function(k As Integer) If(k + 1 < sql.Length, sql(k + 1), ChrW(0))
        While i < sql.Length
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso sig(i) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso sig(i) = "*"c Then
                Dim f = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(f < 0, sql.Length, f + 2)
            ElseIf c = "("c Then
                pila.Push(actual) : actual = New List(Of Tok) : i += 1
            ElseIf c = ")"c Then
                If pila.Count = 0 Then Throw New ErrorSql(102, "Incorrect syntax near ')'.")
                Dim g As New Tok(TipoTok.Grupo, "()", actual)
                actual = pila.Pop() : actual.Add(g) : i += 1
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso sig(i) = "'"c) OrElse c = "["c OrElse c = """"c Then
                If c <> "'"c AndAlso c <> "["c AndAlso c <> """"c Then i += 1 : c = "'"c
                Dim cierre = If(c = "["c, "]"c, c), sb As New StringBuilder
                i += 1
                Do
                    If i >= sql.Length Then Throw New ErrorSql(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                    If sql(i) = cierre Then
                        If sig(i) <> cierre Then i += 1 : Exit Do
                        i += 1
                    End If
                    sb.Append(sql(i)) : i += 1
                Loop
                actual.Add(New Tok(If(c = "'"c, TipoTok.Cadena, TipoTok.Nombre), sb.ToString()))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(sig(i))) Then
                Dim ini = i
                ' Only digits and dots are read. 1e5 becomes the number 1 followed by the word e5,
                ' and 0x1F becomes 0 followed by x1F. SQL Server reads both as single float or
                ' binary literals.
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                actual.Add(New Tok(TipoTok.Numero, sql.Substring(ini, i - ini)))
            ElseIf c = "@"c OrElse c = "_"c OrElse c = "#"c OrElse Char.IsLetter(c) Then
                Dim ini = i
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".Contains(sql(i))) : i += 1 : End While
                actual.Add(New Tok(If(c = "@"c, TipoTok.Parametro, TipoTok.Palabra), sql.Substring(ini, i - ini)))
            Else
                Dim dos = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                If {"<=", ">=", "<>", "!=", "!<", "!>"}.Contains(dos) Then
                    actual.Add(New Tok(TipoTok.Simbolo, dos)) : i += 2
                Else
                    actual.Add(New Tok(TipoTok.Simbolo, c.ToString())) : i += 1
                End If
            End If
        End While
        If pila.Count > 0 Then Throw New ErrorSql(102, "Incorrect syntax near '('.")
        Return actual
    End Function

    Public Shared Function Sentencias(sql As String) As List(Of Sentencia)
        Dim L = Separar(sql), i = 0
        Return LeerSentencias(L, i, False)
    End Function

    Private Shared Function LeerSentencias(L As List(Of Tok), ByRef i As Integer, hastaEnd As Boolean) As List(Of Sentencia)
        Dim lista As New List(Of Sentencia)
        While i < L.Count
            If L(i).Sim(";") Then
                i += 1
            ElseIf hastaEnd AndAlso L(i).Es("END") Then
                i += 1 : Return lista
            Else
                lista.Add(LeerSentencia(L, i))
            End If
        End While
        If hastaEnd Then Throw New ErrorSql(102, "Incorrect syntax near 'BEGIN'.")
        Return lista
    End Function

    Private Shared Function LeerSentencia(L As List(Of Tok), ByRef i As Integer) As Sentencia
        Dim s As New Sentencia, t = L(i)
        If t.Es("IF") Then
            i += 1
            Dim ini = i
            While i < L.Count AndAlso Not (L(i).Tipo = TipoTok.Palabra AndAlso Comienzos.Contains(L(i).Texto)) : i += 1 : End While
            If i >= L.Count Then Throw New ErrorSql(102, "Incorrect syntax near the end of the IF.")
            s.Condicion = L.GetRange(ini, i - ini)
            s.Entonces = LeerSentencia(L, i)
            While i < L.Count AndAlso L(i).Sim(";") : i += 1 : End While
            If i < L.Count AndAlso L(i).Es("ELSE") Then i += 1 : s.Sino = LeerSentencia(L, i)
            Return s
        End If
        If t.Es("BEGIN") AndAlso Not (i + 1 < L.Count AndAlso L(i + 1).Es("TRAN", "TRANSACTION")) Then
            i += 1 : s.Bloque = LeerSentencias(L, i, True) : Return s
        End If
        Dim inicio = i, tipo = t.Texto.ToUpperInvariant(), casos = 0, vioSelect = False
        i += 1
        While i < L.Count
            Dim u = L(i)
            If u.Sim(";") Then Exit While
            If u.Es("CASE") Then casos += 1
            If u.Es("END") Then
                If casos = 0 Then Exit While
                casos -= 1
            End If
            If casos = 0 AndAlso u.Es("ELSE") Then Exit While
            If casos = 0 AndAlso u.Tipo = TipoTok.Palabra AndAlso Comienzos.Contains(u.Texto) Then
                Dim sigue As Boolean
                Select Case u.Texto.ToUpperInvariant()
                    Case "SELECT"
                        sigue = (tipo = "INSERT" AndAlso Not vioSelect) OrElse L(i - 1).Es("UNION", "ALL", "EXCEPT", "INTERSECT")
                        vioSelect = True
                    Case "INSERT", "UPDATE", "DELETE" : sigue = tipo = "MERGE"
                    Case "SET" : sigue = tipo = "UPDATE" OrElse tipo = "MERGE" OrElse tipo = "ALTER"
                    Case "ROLLBACK" : sigue = L(i - 1).Es("WITH")          ' ALTER DATABASE ... WITH ROLLBACK IMMEDIATE
                    Case Else : sigue = False
                End Select
                If Not sigue Then Exit While
            End If
            i += 1
        End While
        s.Tokens = L.GetRange(inicio, i - inicio)
        If i < L.Count AndAlso L(i).Sim(";") Then i += 1
        Return s
    End Function

    ''' <summary>Separa por comas de primer nivel.</summary>
    Public Shared Function Argumentos(L As List(Of Tok)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), actual As New List(Of Tok)
        If L.Count = 0 Then Return r
        For Each t In L
            If t.Sim(",") Then
                r.Add(actual) : actual = New List(Of Tok)
            Else
                actual.Add(t)
            End If
        Next
        r.Add(actual)
        Return r
    End Function

    Public Shared Function Q(nombre As String) As String
        Return """" & nombre.Replace("""", """""") & """"
    End Function

    '── Expresiones ──────────────────────────────────────────────────────────────────────

    ''' <summary>Traduce una lista de tokens de un mismo nivel (sentencia, condición o contenido de paréntesis).</summary>
    Public Function Emitir(L As List(Of Tok)) As String
        Dim sb As New StringBuilder, limite As String = Nothing, retorno As String = Nothing, i = 0
        While i < L.Count
            Dim t = L(i)
            Dim fin = FinExpresion(L, i)
            If fin > i Then
                sb.Append(" "c).Append(EmitirExpresion(L, i, fin)) : i = fin : Continue While
            End If
            If t.Es("TOP") AndAlso i + 1 < L.Count Then
                limite = If(L(i + 1).Tipo = TipoTok.Grupo, Emitir(L(i + 1).Hijos), EmitirOperando(L, i + 1, i + 2))
                i += 2 : Continue While
            End If
            If t.Es("OUTPUT") Then
                Dim cols As New List(Of String)
                i += 1
                While i < L.Count AndAlso Not L(i).Es("VALUES", "SELECT", "DEFAULT", "INTO", "WHERE", "FROM")
                    If (L(i).Tipo = TipoTok.Palabra OrElse L(i).Tipo = TipoTok.Nombre) AndAlso Not L(i).Es("INSERTED", "DELETED") Then cols.Add(Q(L(i).Texto))
                    If L(i).Sim("*") Then cols.Add("*")
                    i += 1
                End While
                retorno = " RETURNING " & String.Join(", ", cols) : Continue While
            End If
            If t.Es("WITH") AndAlso i + 1 < L.Count AndAlso L(i + 1).Tipo = TipoTok.Grupo AndAlso L(i + 1).Hijos.Count > 0 AndAlso
               L(i + 1).Hijos(0).Es("NOLOCK", "UPDLOCK", "HOLDLOCK", "ROWLOCK", "TABLOCK", "TABLOCKX", "XLOCK", "READPAST", "PAGLOCK", "NOWAIT", "READCOMMITTED", "SERIALIZABLE") Then
                ' Table hints such as WITH (NOLOCK) or WITH (UPDLOCK) are simply dropped, so they
                ' change nothing about locking here, whereas SQL Server applies them.
                i += 2 : Continue While
            End If
            If t.Es("CLUSTERED", "NONCLUSTERED") Then i += 1 : Continue While
            Select Case t.Tipo
                Case TipoTok.Simbolo : sb.Append(If(t.Texto = "!<", " >=", If(t.Texto = "!>", " <=", " " & t.Texto)))
                Case TipoTok.Nombre : sb.Append(" "c).Append(Q(t.Texto))
                Case Else : sb.Append(" "c).Append(t.Texto)
            End Select
            i += 1
        End While
        If limite IsNot Nothing Then sb.Append(" LIMIT ").Append(limite)
        If retorno IsNot Nothing Then sb.Append(retorno)
        Return sb.ToString().Trim()
    End Function

    Private Function FinExpresion(L As List(Of Tok), i As Integer) As Integer
        Dim j = FinOperando(L, i)
        If j = i Then Return i
        While j < L.Count AndAlso L(j).Tipo = TipoTok.Simbolo AndAlso "+-*/%".Contains(L(j).Texto)
            Dim k = FinOperando(L, j + 1)
            If k = j + 1 Then Exit While
            j = k
        End While
        Return j
    End Function

    Private Function FinOperando(L As List(Of Tok), i As Integer) As Integer
        If i >= L.Count Then Return i
        Dim t = L(i)
        Select Case t.Tipo
            Case TipoTok.Numero, TipoTok.Cadena, TipoTok.Parametro, TipoTok.Grupo, TipoTok.Crudo
                Return i + 1
            Case TipoTok.Simbolo
                If t.Texto <> "-" AndAlso t.Texto <> "+" Then Return i
                Dim k = FinOperando(L, i + 1)
                Return If(k = i + 1, i, k)
        End Select
        Dim siguienteGrupo = i + 1 < L.Count AndAlso L(i + 1).Tipo = TipoTok.Grupo
        If t.Es("CASE") Then
            Dim prof = 0
            For j = i To L.Count - 1
                If L(j).Es("CASE") Then prof += 1
                If L(j).Es("END") Then
                    prof -= 1
                    If prof = 0 Then Return j + 1
                End If
            Next
            Throw New ErrorSql(102, "Incorrect syntax near 'CASE'.")
        End If
        If t.Tipo = TipoTok.Palabra AndAlso Reservadas.Contains(t.Texto) Then
            If t.Es("NULL") Then Return i + 1
            If t.Es("LEFT", "RIGHT") AndAlso siguienteGrupo Then Return i + 2
            Return i
        End If
        If t.Tipo = TipoTok.Palabra AndAlso siguienteGrupo Then Return i + 2
        Dim fin = i + 1
        While fin + 1 < L.Count AndAlso L(fin).Sim(".") AndAlso
              (L(fin + 1).Tipo = TipoTok.Palabra OrElse L(fin + 1).Tipo = TipoTok.Nombre OrElse L(fin + 1).Sim("*") OrElse L(fin + 1).Sim("."))
            fin += If(L(fin + 1).Sim("."), 1, 2)
        End While
        Return fin
    End Function

    Private Function EmitirExpresion(L As List(Of Tok), i As Integer, fin As Integer) As String
        Dim partes As New List(Of (Ini As Integer, Fin As Integer)), ops As New List(Of String), j = i
        Do
            Dim k = FinOperando(L, j)
            partes.Add((j, k)) : j = k
            If j >= fin Then Exit Do
            ops.Add(L(j).Texto) : j += 1
        Loop
        ' A bare column name never counts as text in EsTexto, so nombre + apellido on two text
        ' columns becomes numeric addition in SQLite. SQL Server concatenates them by column type.
        Dim texto = ops.Contains("+") AndAlso partes.Any(Function(p) EsTexto(L, p.Ini, p.Fin))
        Dim sb As New StringBuilder(EmitirOperando(L, partes(0).Ini, partes(0).Fin))
        For k = 0 To ops.Count - 1
            sb.Append(If(texto AndAlso ops(k) = "+", " || ", " " & ops(k) & " ")).Append(EmitirOperando(L, partes(k + 1).Ini, partes(k + 1).Fin))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>¿El operando es texto? (para traducir el + de T-SQL a ||).</summary>
    Private Function EsTexto(L As List(Of Tok), a As Integer, b As Integer) As Boolean
        Dim t = L(a)
        Select Case t.Tipo
            Case TipoTok.Cadena : Return True
            Case TipoTok.Parametro
                Dim v As Object = Nothing
                Return _pars.TryGetValue(t.Texto.ToLowerInvariant(), v) AndAlso TypeOf v Is String
            Case TipoTok.Grupo : Return EsTextoLista(t.Hijos)
        End Select
        If t.Es("CASE") Then
            For k = a + 1 To b - 2
                If L(k).Es("THEN", "ELSE") AndAlso EsTexto(L, k + 1, FinOperando(L, k + 1)) Then Return True
            Next
            Return False
        End If
        If b - a = 2 AndAlso L(a + 1).Tipo = TipoTok.Grupo Then
            Dim args = Argumentos(L(a + 1).Hijos)
            Select Case t.Texto.ToUpperInvariant()
                Case "LEFT", "RIGHT", "SUBSTRING", "REPLICATE", "LTRIM", "RTRIM", "TRIM", "UPPER", "LOWER", "REPLACE", "CONCAT", "STR", "FORMAT"
                    Return True
                Case "CAST"
                    Dim h = L(a + 1).Hijos
                    Dim k = h.FindLastIndex(Function(x) x.Es("AS"))
                    Return k >= 0 AndAlso k + 1 < h.Count AndAlso EsTipoTexto(h(k + 1))
                Case "CONVERT" : Return args.Count > 0 AndAlso args(0).Count > 0 AndAlso EsTipoTexto(args(0)(0))
                Case "ISNULL", "COALESCE", "IFNULL" : Return args.Any(Function(x) EsTextoLista(x))
            End Select
        End If
        Return False
    End Function

    Private Function EsTextoLista(L As List(Of Tok)) As Boolean
        If L.Count = 0 Then Return False
        Dim fin = FinExpresion(L, 0), j = 0
        While j < fin
            Dim k = FinOperando(L, j)
            If EsTexto(L, j, k) Then Return True
            j = k + 1
        End While
        Return False
    End Function

    Private Shared Function EsTipoTexto(t As Tok) As Boolean
        Return t.Es("VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT", "SYSNAME")
    End Function

    Private Function EmitirOperando(L As List(Of Tok), a As Integer, b As Integer) As String
        Dim t = L(a)
        Select Case t.Tipo
            Case TipoTok.Simbolo : Return t.Texto & EmitirOperando(L, a + 1, b)
            Case TipoTok.Numero, TipoTok.Crudo : Return t.Texto
            Case TipoTok.Cadena : Return "'" & t.Texto.Replace("'", "''") & "'"
            Case TipoTok.Parametro : Return Parametro(t.Texto)
            Case TipoTok.Grupo : Return "(" & Emitir(t.Hijos) & ")"
        End Select
        If t.Es("CASE") Then Return "CASE " & Emitir(L.GetRange(a + 1, b - a - 2)) & " END"
        If t.Es("NULL") Then Return "NULL"
        If t.Es("CURRENT_TIMESTAMP") Then Return Ahora
        If b - a = 2 AndAlso t.Tipo = TipoTok.Palabra AndAlso L(a + 1).Tipo = TipoTok.Grupo Then Return Funcion(t.Texto, L(a + 1).Hijos)
        Dim partes As New List(Of String)
        For k = a To b - 1
            If L(k).Sim(".") Then
                If k > a AndAlso L(k - 1).Sim(".") Then partes.Add("")
            Else
                partes.Add(L(k).Texto)
            End If
        Next
        Return NombreCompuesto(partes)
    End Function

    ''' <summary>[base].dbo.Tabla → esquema adjunto; dbo.Tabla → Tabla; apodo.Columna queda.</summary>
    Private Function NombreCompuesto(partes As List(Of String)) As String
        Dim qq = Function(s As String) If(s = "*", "*", Q(s))
        If partes.Count >= 3 Then
            Dim esquema = _cat.Esquema(partes(partes.Count - 3))
            Return If(esquema = "main", "", Q(esquema) & ".") & qq(partes(partes.Count - 1))
        End If
        If partes.Count = 2 AndAlso partes(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then Return qq(partes(1))
        If partes.Count = 2 AndAlso partes(0).Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso partes(1).Equals("master_files", StringComparison.OrdinalIgnoreCase) Then
            Dim txt = Function(v As Object) "'" & CStr(v).Replace("'", "''") & "'"
            Return "(" & String.Join(" UNION ALL ", _cat.Archivos().Select(Function(f) $"SELECT {f(0)} AS database_id, {f(1)} AS file_id, {f(2)} AS type, {txt(f(3))} AS name, {txt(f(4))} AS physical_name")) & ")"
        End If
        Return String.Join(".", partes.Select(qq))
    End Function

    Private Function Parametro(nombre As String) As String
        Dim n = nombre.ToLowerInvariant()
        If n = "@@identity" Then Return "last_insert_rowid()"
        If n = "@@rowcount" Then Return "changes()"
        If Not _pars.ContainsKey(n) Then Throw New ErrorSql(137, $"Must declare the scalar variable ""{nombre}"".", 15)
        Usados.Add(n)
        Return n
    End Function

    Private Function ValorDe(arg As List(Of Tok)) As String
        If arg.Count <> 1 Then Return Nothing
        If arg(0).Tipo = TipoTok.Cadena Then Return arg(0).Texto
        If arg(0).Tipo = TipoTok.Parametro Then
            Parametro(arg(0).Texto)
            Return Convert.ToString(_pars(arg(0).Texto.ToLowerInvariant()), CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function

    Private Shared Function Literal(v As Object) As String
        Return If(v Is Nothing, "NULL", Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function

    Private Function Funcion(nombre As String, hijos As List(Of Tok)) As String
        Dim args = Argumentos(hijos)
        Dim A = Function(k As Integer) Emitir(args(k))
        Dim campo = Function(formato As String) $"CAST(strftime('{formato}', {A(0)}) AS INTEGER)"
        Select Case nombre.ToUpperInvariant()
            Case "ISNULL"
                ' ISNULL(SUM(importe), 0) es decimal en SQL Server aunque no haya filas: el 0 va como 0.0.
                Dim cero = If(A(1) = "0" AndAlso RegularExpressions.Regex.IsMatch(A(0), "^\s*SUM\s*\(", RegularExpressions.RegexOptions.IgnoreCase), "0.0", A(1))
                Return $"IFNULL({A(0)}, {cero})"
            Case "GETDATE", "SYSDATETIME" : Return Ahora
            Case "YEAR" : Return campo("%Y")
            Case "MONTH" : Return campo("%m")
            Case "DAY" : Return campo("%d")
            Case "DATEDIFF"
                Dim desde = A(1), hasta = A(2)
                ' Only DAY, MONTH and YEAR and their abbreviations are handled. Any other
                ' datepart, such as HOUR or WEEK, falls through to the syntax error at the end,
                ' while SQL Server accepts them.
                Select Case args(0)(0).Texto.ToUpperInvariant()
                    Case "DAY", "DD", "D" : Return $"CAST(julianday(date({hasta})) - julianday(date({desde})) AS INTEGER)"
                    Case "MONTH", "MM", "M" : Return $"((CAST(strftime('%Y', {hasta}) AS INTEGER) - CAST(strftime('%Y', {desde}) AS INTEGER)) * 12 + CAST(strftime('%m', {hasta}) AS INTEGER) - CAST(strftime('%m', {desde}) AS INTEGER))"
                    Case "YEAR", "YY", "YYYY" : Return $"(CAST(strftime('%Y', {hasta}) AS INTEGER) - CAST(strftime('%Y', {desde}) AS INTEGER))"
                End Select
            Case "DATEADD"
                Dim unidad = Nothing
                Select Case args(0)(0).Texto.ToUpperInvariant()
                    Case "DAY", "DD", "D" : unidad = " days"
                    Case "MONTH", "MM", "M" : unidad = " months"
                    Case "YEAR", "YY", "YYYY" : unidad = " years"
                End Select
                ' SQLite month arithmetic overflows past the month end: adding 1 month to
                ' 2001-01-31 gives 2001-03-03. SQL Server's DATEADD clamps to 2001-02-28.
                ' Dateparts other than day, month and year also end in the syntax error here.
                If unidad IsNot Nothing Then Return $"strftime('%Y-%m-%d %H:%M:%f', {A(2)}, ({A(1)}) || '{unidad}')"
            Case "CAST"
                Dim k = hijos.FindLastIndex(Function(x) x.Es("AS"))
                If k > 0 Then Return Convertir(Emitir(hijos.GetRange(0, k)), hijos.GetRange(k + 1, hijos.Count - k - 1))
            Case "CONVERT"
                If args.Count = 3 AndAlso EsTipoTexto(args(0)(0)) Then
                    Dim formato As String = Nothing
                    Select Case Emitir(args(2))
                        Case "103" : formato = "%d/%m/%Y"
                        Case "112" : formato = "%Y%m%d"
                        Case "120", "20" : formato = "%Y-%m-%d %H:%M:%S"
                        Case "23" : formato = "%Y-%m-%d"
                        Case "108" : formato = "%H:%M:%S"
                    End Select
                    If formato IsNot Nothing Then Return $"strftime('{formato}', {A(1)})"
                End If
                If args.Count >= 2 Then Return Convertir(A(1), args(0))
            Case "LEFT" : Return $"substr({A(0)}, 1, {A(1)})"
            Case "RIGHT" : Return $"tsql_right({A(0)}, {A(1)})"
            Case "SUBSTRING" : Return $"substr({A(0)}, {A(1)}, {A(2)})"
            Case "LEN" : Return $"length(rtrim({A(0)}))"
            Case "REPLICATE" : Return $"replace(hex(zeroblob({A(1)})), '00', {A(0)})"
            ' Only two arguments are passed to instr, so a third start-position argument of
            ' CHARINDEX is ignored, unlike SQL Server, which starts the search there.
            Case "CHARINDEX" : Return $"instr({A(1)}, {A(0)})"
            Case "DB_ID" : Return Literal(_cat.IdBase(If(args.Count = 0, Nothing, ValorDe(args(0)))))
            Case "OBJECT_ID" : Return Literal(_cat.IdObjeto(ValorDe(args(0))))
            Case "COL_LENGTH" : Return Literal(_cat.LargoColumna(ValorDe(args(0)), ValorDe(args(1))))
            Case "SCOPE_IDENTITY" : Return "last_insert_rowid()"
            Case "IIF" : Return $"CASE WHEN {A(0)} THEN {A(1)} ELSE {A(2)} END"
            Case Else : Return nombre & "(" & String.Join(", ", args.Select(Function(x) Emitir(x))) & ")"
        End Select
        Throw New ErrorSql(102, $"Incorrect syntax near '{nombre}'.")
    End Function

    Private Function Convertir(expr As String, tipo As List(Of Tok)) As String
        Dim args = If(tipo.Count > 1 AndAlso tipo(1).Tipo = TipoTok.Grupo, Argumentos(tipo(1).Hijos), New List(Of List(Of Tok)))
        Select Case tipo(0).Texto.ToUpperInvariant()
            ' The declared length is ignored. CAST('abcdef' AS VARCHAR(3)) yields 'abc' in SQL
            ' Server but keeps all six characters here.
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT", "SYSNAME" : Return $"CAST({expr} AS TEXT)"
            Case "INT", "BIGINT", "SMALLINT", "TINYINT", "BIT" : Return $"CAST({expr} AS INTEGER)"
            ' The value is a binary REAL rounded to the scale, not an exact decimal as in SQL
            ' Server, so sums of many fractional amounts can drift in the last digits.
            Case "DECIMAL", "NUMERIC" : Return $"ROUND(CAST({expr} AS REAL), {If(args.Count > 1, Emitir(args(1)), "0")})"
            Case "MONEY" : Return $"ROUND(CAST({expr} AS REAL), 4)"
            Case "FLOAT", "REAL" : Return $"CAST({expr} AS REAL)"
            Case "DATE" : Return $"strftime('%Y-%m-%d 00:00:00.000', {expr})"
            Case "DATETIME", "DATETIME2", "SMALLDATETIME" : Return $"strftime('%Y-%m-%d %H:%M:%f', {expr})"
        End Select
        Throw New ErrorSql(243, $"Type {tipo(0).Texto} is not a defined system type.")
    End Function

    '── Sentencias de datos ──────────────────────────────────────────────────────────────

    ''' <summary>SELECT / INSERT / UPDATE / DELETE (y lo demás que SQLite entienda igual).</summary>
    Public Function Sql(tokens As List(Of Tok)) As String
        Dim L As New List(Of Tok)(tokens)
        If L(0).Es("INSERT") Then
            If Not L(1).Es("INTO") Then L.Insert(1, New Tok(TipoTok.Palabra, "INTO"))
            AjustarInsert(L)
        ElseIf L(0).Es("UPDATE") Then
            AjustarUpdate(L)
        ElseIf L(0).Es("DELETE") AndAlso Not L(1).Es("FROM") Then
            L.Insert(1, New Tok(TipoTok.Palabra, "FROM"))
        ElseIf L(0).Es("SELECT") Then
            SinNombre(L)
        End If
        Return Emitir(L)
    End Function

    ''' <summary>Como en SQL Server, una expresión sin alias da una columna sin nombre (SQLite le pondría el texto).</summary>
    Private Sub SinNombre(L As List(Of Tok))
        Dim ini = 1
        If L.Count > ini AndAlso L(ini).Es("DISTINCT", "ALL") Then ini += 1
        If L.Count > ini AndAlso L(ini).Es("TOP") Then ini += 2
        Dim fin = L.FindIndex(ini, Function(x) x.Es("FROM", "WHERE", "GROUP", "ORDER", "UNION", "INTO"))
        If fin < 0 Then fin = L.Count
        Dim items = Argumentos(L.GetRange(ini, fin - ini))
        For Each item In items
            Dim simple = item.All(Function(x) x.Tipo = TipoTok.Palabra OrElse x.Tipo = TipoTok.Nombre OrElse x.Sim(".") OrElse x.Sim("*"))
            If Not simple AndAlso FinExpresion(item, 0) = item.Count Then
                item.Add(New Tok(TipoTok.Palabra, "AS")) : item.Add(New Tok(TipoTok.Nombre, ""))
            End If
        Next
        L.RemoveRange(ini, fin - ini)
        L.InsertRange(ini, Unir(items))
    End Sub

    ''' <summary>Lee un nombre de tabla (con puntos) desde L(j); deja j después del nombre.</summary>
    Private Function Tabla(L As List(Of Tok), ByRef j As Integer) As (Esquema As String, Nombre As String, Sql As String)
        Dim partes As New List(Of String)
        Do
            If L(j).Sim(".") Then
                If L(j - 1).Sim(".") Then partes.Add("")
            Else
                partes.Add(L(j).Texto)
            End If
            j += 1
        Loop While j < L.Count AndAlso (L(j).Sim(".") OrElse L(j - 1).Sim("."))
        Dim esquema = If(partes.Count >= 3, _cat.Esquema(partes(partes.Count - 3)), "main")
        Dim nombre = partes(partes.Count - 1)
        Return (esquema, nombre, Q(esquema) & "." & Q(nombre))
    End Function

    ''' <summary>Lo que se escribe en columnas date/decimal se ajusta como lo haría SQL Server
    ''' (fecha sin hora, decimal redondeado a su escala).</summary>
    Private Shared Function Ajustar(valor As List(Of Tok), tipo As String) As List(Of Tok)
        If tipo Is Nothing Then Return valor
        Dim t = tipo.ToUpperInvariant()
        Dim m = RegularExpressions.Regex.Match(t, "DECIMAL\(\d+,(\d+)\)")
        If m.Success Then
            Dim h As New List(Of Tok)(valor) From {New Tok(TipoTok.Simbolo, ","), New Tok(TipoTok.Numero, m.Groups(1).Value)}
            Return New List(Of Tok) From {New Tok(TipoTok.Palabra, "ROUND"), New Tok(TipoTok.Grupo, "()", h)}
        End If
        If t = "DATE" Then
            Dim h As New List(Of Tok) From {New Tok(TipoTok.Cadena, "%Y-%m-%d 00:00:00.000"), New Tok(TipoTok.Simbolo, ",")}
            h.AddRange(valor)
            Return New List(Of Tok) From {New Tok(TipoTok.Palabra, "strftime"), New Tok(TipoTok.Grupo, "()", h)}
        End If
        Return valor
    End Function

    Private Shared Function Unir(partes As List(Of List(Of Tok))) As List(Of Tok)
        Dim r As New List(Of Tok)
        For k = 0 To partes.Count - 1
            If k > 0 Then r.Add(New Tok(TipoTok.Simbolo, ","))
            r.AddRange(partes(k))
        Next
        Return r
    End Function

    Private Sub AjustarInsert(L As List(Of Tok))
        Dim j = 2
        Dim t = Tabla(L, j)
        L.RemoveRange(2, j - 2)
        L.Insert(2, New Tok(TipoTok.Crudo, t.Sql))
        j = 3
        If j >= L.Count OrElse L(j).Tipo <> TipoTok.Grupo Then Return
        Dim tipos = _cat.TiposColumnas(t.Esquema, t.Nombre)
        Dim cols = Argumentos(L(j).Hijos).Select(Function(c) c.Last().Texto).ToList()
        Dim tipoDe = Function(k As Integer)
                         Dim v As String = Nothing
                         If k < cols.Count Then tipos.TryGetValue(cols(k), v)
                         Return v
                     End Function
        For k = j To L.Count - 1
            If L(k).Es("VALUES") Then
                For g = k + 1 To L.Count - 1
                    If L(g).Tipo = TipoTok.Grupo Then
                        Dim vals = Argumentos(L(g).Hijos)
                        L(g) = New Tok(TipoTok.Grupo, "()", Unir(vals.Select(Function(v, n) Ajustar(v, tipoDe(n))).ToList()))
                    ElseIf Not L(g).Sim(",") Then
                        Exit For
                    End If
                Next
                Exit For
            End If
            If L(k).Es("SELECT") Then
                Dim fin = L.FindIndex(k + 1, Function(x) x.Es("FROM", "WHERE", "ORDER", "GROUP", "UNION"))
                If fin < 0 Then fin = L.Count
                Dim items = Argumentos(L.GetRange(k + 1, fin - k - 1))
                L.RemoveRange(k + 1, fin - k - 1)
                L.InsertRange(k + 1, Unir(items.Select(Function(v, n) Ajustar(v, tipoDe(n))).ToList()))
                Exit For
            End If
        Next
    End Sub

    Private Sub AjustarUpdate(L As List(Of Tok))
        Dim j = 1
        Dim t = Tabla(L, j)
        L.RemoveRange(1, j - 1)
        L.Insert(1, New Tok(TipoTok.Crudo, t.Sql))
        Dim k = L.FindIndex(Function(x) x.Es("SET"))
        If k < 0 Then Return
        Dim tipos = _cat.TiposColumnas(t.Esquema, t.Nombre)
        Dim fin = L.FindIndex(k + 1, Function(x) x.Es("FROM", "WHERE", "OUTPUT"))
        If fin < 0 Then fin = L.Count
        Dim asignaciones As New List(Of List(Of Tok))
        For Each a In Argumentos(L.GetRange(k + 1, fin - k - 1))
            Dim igual = a.FindIndex(Function(x) x.Sim("="))
            If igual < 1 Then Throw New ErrorSql(102, "Incorrect syntax near 'SET'.")
            Dim col = a(igual - 1).Texto, tipo As String = Nothing
            tipos.TryGetValue(col, tipo)
            Dim nueva As New List(Of Tok) From {New Tok(TipoTok.Nombre, col), a(igual)}
            nueva.AddRange(Ajustar(a.GetRange(igual + 1, a.Count - igual - 1), tipo))
            asignaciones.Add(nueva)
        Next
        L.RemoveRange(k + 1, fin - k - 1)
        L.InsertRange(k + 1, Unir(asignaciones))
    End Sub

    ''' <summary>MERGE destino USING (origen) ON ... WHEN MATCHED THEN UPDATE ... WHEN NOT MATCHED THEN INSERT ...
    ''' → un UPDATE ... FROM y un INSERT ... SELECT ... WHERE NOT EXISTS (en T-SQL, para traducirlos como los demás).</summary>
    Public Shared Function Merge(L As List(Of Tok)) As List(Of List(Of Tok))
        Dim usingI = L.FindIndex(Function(x) x.Es("USING"))
        Dim onI = L.FindIndex(Function(x) x.Es("ON"))
        Dim whenI = L.FindIndex(Function(x) x.Es("WHEN"))
        If usingI < 0 OrElse onI < 0 OrElse whenI < 0 Then Throw New ErrorSql(102, "Incorrect syntax near 'MERGE'.")
        Dim ini = If(L(1).Es("INTO"), 2, 1)
        Dim destino = L.GetRange(ini, usingI - ini)
        Dim apodo As New List(Of Tok)
        If destino.Count >= 2 AndAlso Not destino(destino.Count - 2).Sim(".") Then
            apodo.Add(destino.Last()) : destino.RemoveAt(destino.Count - 1)
            If destino.Last().Es("AS") Then destino.RemoveAt(destino.Count - 1)
        End If
        Dim origen = L.GetRange(usingI + 1, onI - usingI - 1).Where(Function(x) Not x.Es("AS")).ToList()
        Dim apodoOrigen = origen.Last()
        origen.RemoveAt(origen.Count - 1)
        Dim cond = L.GetRange(onI + 1, whenI - onI - 1)
        Dim T = Function(s As String) Separar(s)
        Dim conAlias = Function() As List(Of Tok)
                           Dim r As New List(Of Tok)(destino)
                           If apodo.Count > 0 Then r.Add(New Tok(TipoTok.Palabra, "AS")) : r.AddRange(apodo)
                           Return r
                       End Function
        Dim resultado As New List(Of List(Of Tok))
        Dim clausulas As New List(Of List(Of Tok)), actual As List(Of Tok) = Nothing
        For k = whenI To L.Count - 1
            If L(k).Es("WHEN") Then actual = New List(Of Tok) : clausulas.Add(actual)
            actual.Add(L(k))
        Next
        For Each c In clausulas
            Dim thenI = c.FindIndex(Function(x) x.Es("THEN"))
            Dim accion = c.GetRange(thenI + 1, c.Count - thenI - 1)
            If c(1).Es("MATCHED") AndAlso accion(0).Es("UPDATE") Then
                Dim u = T("UPDATE")
                u.AddRange(conAlias()) : u.AddRange(accion.Skip(1)) : u.AddRange(T("FROM")) : u.AddRange(origen)
                u.AddRange(T("AS")) : u.Add(apodoOrigen) : u.AddRange(T("WHERE")) : u.AddRange(cond)
                resultado.Add(u)
            ElseIf c(1).Es("NOT") AndAlso accion(0).Es("INSERT") Then
                Dim valoresI = accion.FindIndex(Function(x) x.Es("VALUES"))
                Dim i = T("INSERT INTO")
                i.AddRange(destino) : i.AddRange(accion.GetRange(1, valoresI - 1)) : i.AddRange(T("SELECT"))
                i.AddRange(accion(valoresI + 1).Hijos) : i.AddRange(T("FROM")) : i.AddRange(origen) : i.AddRange(T("AS"))
                i.Add(apodoOrigen) : i.AddRange(T("WHERE NOT EXISTS"))
                Dim sub1 = T("SELECT 1 FROM")
                sub1.AddRange(conAlias()) : sub1.AddRange(T("WHERE")) : sub1.AddRange(cond)
                i.Add(New Tok(TipoTok.Grupo, "()", sub1))
                resultado.Add(i)
            Else
                ' Only WHEN MATCHED THEN UPDATE and WHEN NOT MATCHED THEN INSERT are accepted. A
                ' WHEN MATCHED THEN DELETE or a NOT MATCHED BY SOURCE clause raises a syntax error
                ' here, though SQL Server supports them.
                Throw New ErrorSql(102, "Incorrect syntax near 'WHEN'.")
            End If
        Next
        Return resultado
    End Function

    '── Definición de datos ──────────────────────────────────────────────────────────────

    ''' <summary>CREATE TABLE con los tipos de SQL Server guardados como tipo declarado
    ''' (decimal con afinidad REAL; texto con la intercalación TSQL, sin distinguir mayúsculas).</summary>
    Public Function CrearTabla(L As List(Of Tok)) As String
        Dim j = 2
        Dim t = Tabla(L, j)
        If j >= L.Count OrElse L(j).Tipo <> TipoTok.Grupo Then Throw New ErrorSql(102, "Incorrect syntax near 'TABLE'.")
        Dim defs As New List(Of String), restricciones As New List(Of String), identidad As String = Nothing
        For Each d In Argumentos(L(j).Hijos)
            If d(0).Es("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                Dim r = d.Where(Function(x) Not x.Es("CLUSTERED", "NONCLUSTERED")).ToList()
                If r(0).Es("CONSTRAINT") Then r.RemoveRange(0, 2)
                restricciones.Add(Emitir(r))
            ElseIf Not d(0).Es("INDEX") Then
                defs.Add(Columna(d, identidad))
            End If
        Next
        If identidad IsNot Nothing Then restricciones.RemoveAll(Function(r) r.StartsWith("PRIMARY KEY", StringComparison.OrdinalIgnoreCase))
        Return $"CREATE TABLE {t.Sql} ({String.Join(", ", defs.Concat(restricciones))})"
    End Function

    ''' <summary>ALTER TABLE t ADD col tipo ..., col2 ... | DROP COLUMN c.</summary>
    Public Function AlterarTabla(L As List(Of Tok)) As List(Of String)
        Dim j = 2
        Dim t = Tabla(L, j)
        Dim r As New List(Of String)
        If j < L.Count AndAlso L(j).Es("ADD") Then
            Dim identidad As String = Nothing
            For Each d In Argumentos(L.GetRange(j + 1, L.Count - j - 1))
                ' Constraint items in ALTER TABLE ... ADD (CONSTRAINT, PRIMARY KEY, UNIQUE,
                ' FOREIGN KEY, CHECK) are skipped without error. SQL Server adds them to the
                ' table.
                If Not d(0).Es("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then r.Add($"ALTER TABLE {t.Sql} ADD COLUMN {Columna(d, identidad)}")
            Next
        ElseIf j + 2 < L.Count AndAlso L(j).Es("DROP") AndAlso L(j + 1).Es("COLUMN") Then
            r.Add($"ALTER TABLE {t.Sql} DROP COLUMN {Q(L(j + 2).Texto)}")
        Else
            Throw New ErrorSql(102, "Incorrect syntax near 'ALTER TABLE'.")
        End If
        Return r
    End Function

    Private Function Columna(d As List(Of Tok), ByRef identidad As String) As String
        Dim nombre = d(0).Texto, k = 2
        Dim tipoNombre = d(1).Texto.ToUpperInvariant()
        Dim args = If(d.Count > 2 AndAlso d(2).Tipo = TipoTok.Grupo, Argumentos(d(2).Hijos).Select(Function(a) Emitir(a)).ToList(), New List(Of String))
        If args.Count > 0 Then k = 3
        Dim texto = False, tipo As String
        Select Case tipoNombre
            Case "INT", "INTEGER" : tipo = "INT"
            Case "BIGINT", "SMALLINT", "TINYINT", "BIT", "DATE", "FLOAT" : tipo = tipoNombre
            Case "DATETIME", "DATETIME2", "SMALLDATETIME" : tipo = "DATETIME"
            Case "REAL" : tipo = "FLOAT"
            Case "DECIMAL", "NUMERIC" : tipo = $"REAL DECIMAL({If(args.Count > 0, args(0), "18")},{If(args.Count > 1, args(1), "0")})"
            Case "MONEY" : tipo = "REAL DECIMAL(19,4)"
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT", "SYSNAME", "UNIQUEIDENTIFIER"
                texto = True
                ' The length only becomes part of the declared type. SQLite does not enforce it,
                ' so inserting a longer string succeeds here, while SQL Server rejects it as
                ' truncation.
                tipo = If(args.Count = 1 AndAlso args(0).ToUpperInvariant() <> """MAX""" AndAlso args(0).ToUpperInvariant() <> "MAX", $"NVARCHAR({args(0)})", "NVARCHAR")
            Case "VARBINARY", "BINARY", "IMAGE" : tipo = "VARBINARY"
            Case Else : Throw New ErrorSql(2715, $"Column, parameter, or variable #1: Cannot find data type {d(1).Texto}.")
        End Select
        Dim sb As New StringBuilder(Q(nombre) & " " & tipo & If(texto, " COLLATE TSQL", ""))
        Dim resto As New List(Of Tok)
        While k < d.Count
            Dim x = d(k)
            If x.Es("IDENTITY") Then
                identidad = nombre
                ' The seed and increment in IDENTITY(100, 5) are skipped. The column becomes
                ' INTEGER PRIMARY KEY AUTOINCREMENT, starting at 1 and stepping by 1, unlike SQL
                ' Server, which starts at 100 and steps by 5.
                k += If(k + 1 < d.Count AndAlso d(k + 1).Tipo = TipoTok.Grupo, 2, 1)
            ElseIf x.Es("PRIMARY") Then
                sb.Append(" PRIMARY KEY") : k += 2
            ElseIf x.Es("CONSTRAINT", "COLLATE") Then
                k += 2
            ElseIf x.Es("NULL", "CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE") Then
                k += 1
            ElseIf x.Es("NOT") Then
                sb.Append(" NOT NULL") : k += 2
            ElseIf x.Es("DEFAULT") Then
                Dim fin = FinExpresion(d, k + 1)
                Dim v = d.GetRange(k + 1, fin - k - 1)
                While v.Count = 1 AndAlso v(0).Tipo = TipoTok.Grupo : v = v(0).Hijos : End While
                Dim literal = v.Count = 1 AndAlso (v(0).Tipo = TipoTok.Numero OrElse v(0).Tipo = TipoTok.Cadena OrElse v(0).Es("NULL"))
                sb.Append(" DEFAULT ").Append(If(literal, Emitir(v), "(" & Emitir(v) & ")"))
                k = fin
            Else
                resto.Add(x) : k += 1
            End If
        End While
        If identidad = nombre Then Return Q(nombre) & " INTEGER PRIMARY KEY AUTOINCREMENT"
        If resto.Count > 0 Then sb.Append(" "c).Append(Emitir(resto))
        Return sb.ToString()
    End Function
End Class
