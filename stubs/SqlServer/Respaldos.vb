' Stand-in de desarrollo: BACKUP / RESTORE / ALTER DATABASE SET SINGLE_USER de una base (archivo SQLite); parte del servidor que reemplaza a SQL Server en esta máquina.
Imports System.IO
Imports System.Text

''' <summary>Un respaldo es: la marca, base, archivo de datos de origen, NAME y fecha (cadenas de BinaryWriter),
''' el largo y los bytes de una copia SQLite de la base hecha con VACUUM INTO.</summary>
Partial Public Class Sesion
    ''' <summary>
    ''' Backups use this marker and a private layout that wraps a SQLite copy, not SQL Server's
    ''' backup media format, so neither side can read the other's backup files.
    ''' </summary>
    Private Shared ReadOnly Marca As Byte() = Encoding.ASCII.GetBytes("RESPALDO-STANDIN-SQLSERVER-1" & vbLf)
    Private Shared ReadOnly _abiertas As New List(Of Sesion)
    Private Shared ReadOnly _unUsuario As New Dictionary(Of String, Sesion)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _terminada As New Threading.ManualResetEventSlim(False)

    '── Sesiones y SINGLE_USER ───────────────────────────────────────────────────────────

    Private Sub Terminar()
        SyncLock _abiertas
            _abiertas.Remove(Me)
            For Each b In _unUsuario.Where(Function(x) x.Value Is Me).Select(Function(x) x.Key).ToList()
                _unUsuario.Remove(b)
            Next
        End SyncLock
        _terminada.Set()
    End Sub

    Private Function OcupadaPorOtra(base As String) As Boolean
        Dim s As Sesion = Nothing
        SyncLock _abiertas
            Return _unUsuario.TryGetValue(base, s) AndAlso s IsNot Me
        End SyncLock
    End Function

    ''' <summary>Corta las otras conexiones que están en la base (su transacción abierta se deshace) y espera que terminen.</summary>
    Private Sub CerrarOtras(base As String)
        Dim otras As List(Of Sesion)
        SyncLock _abiertas
            otras = _abiertas.Where(Function(s) s IsNot Me AndAlso s._base.Equals(base, StringComparison.OrdinalIgnoreCase)).ToList()
        End SyncLock
        For Each s In otras
            s._red.Close()
            s._terminada.Wait(TimeSpan.FromSeconds(30))
        Next
    End Sub

    ''' <summary>ALTER DATABASE [b] SET SINGLE_USER WITH ROLLBACK IMMEDIATE | SET MULTI_USER.</summary>
    Private Sub AlterarBase(L As List(Of Tok))
        Dim base = L(2).Texto
        If Not File.Exists(Ruta(base)) Then Throw New ErrorSql(5011, $"User does not have permission to alter database '{base}', the database does not exist, or the database is not in a state that allows access checks.", 14)
        Dim k = L.FindIndex(Function(x) x.Es("SET"))
        If k < 0 OrElse k + 1 >= L.Count OrElse Not L(k + 1).Es("SINGLE_USER", "MULTI_USER") Then Throw New ErrorSql(102, "Incorrect syntax near 'ALTER DATABASE'.", 15)
        SyncLock _abiertas
            If L(k + 1).Es("MULTI_USER") Then _unUsuario.Remove(base) : Return
            If OcupadaPorOtra(base) Then Throw New ErrorSql(5064, $"Changes to the state or options of database '{base}' cannot be made at this time. The database is in single-user mode, and a user is currently connected to it.")
            _unUsuario(base) = Me
        End SyncLock
        ' Other connections to the database are always cut here, whatever termination clause is
        ' given, whereas SQL Server without WITH ROLLBACK waits for them to leave.
        CerrarOtras(base)
    End Sub

    '── Archivos de las bases ────────────────────────────────────────────────────────────

    ''' <summary>Archivo de datos (el .sqlite) y de log (su -wal) de una base: nombre lógico, físico y tipo.</summary>
    Private Shared Function ArchivosDe(base As String, datos As String) As List(Of Object())
        Return New List(Of Object()) From {New Object() {base, datos, "D"}, New Object() {base & "_log", datos & "-wal", "L"}}
    End Function

    Public Function Archivos() As List(Of Object()) Implements ICatalogo.Archivos
        Dim r As New List(Of Object())
        For Each f In Directory.GetFiles(_carpeta, "*.sqlite")
            Dim base = Path.GetFileNameWithoutExtension(f)
            For Each a In ArchivosDe(base, f)
                Dim log = CStr(a(2)) = "L"
                r.Add({IdBase(base), If(log, 2, 1), If(log, 1, 0), a(0), a(1)})
            Next
        Next
        Return r
    End Function

    '── BACKUP y RESTORE ─────────────────────────────────────────────────────────────────

    Private Shared Function Valor(t As Tok, pars As Dictionary(Of String, Object)) As String
        Return If(t.Tipo = TipoTok.Parametro, CStr(pars(t.Texto.ToLowerInvariant())), t.Texto)
    End Function

    Private Shared Function Disco(L As List(Of Tok), pars As Dictionary(Of String, Object)) As String
        Dim k = L.FindIndex(Function(x) x.Es("DISK"))
        If k < 0 OrElse k + 2 >= L.Count Then Throw New ErrorSql(102, "Incorrect syntax near 'DISK'.", 15)
        Return Valor(L(k + 2), pars)
    End Function

    Private Shared Function Terminando(e As ErrorSql, sentencia As String) As ErrorSql
        e.Otro = New ErrorSql(3013, sentencia & " is terminating abnormally.")
        Return e
    End Function

    Private Shared Function AbrirDispositivo(ruta As String, modo As FileMode, sentencia As String) As FileStream
        Try
            Return New FileStream(ruta, modo, If(modo = FileMode.Open, FileAccess.Read, FileAccess.Write))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            Dim so = If(TypeOf ex Is FileNotFoundException, "2(The system cannot find the file specified.)",
                     If(TypeOf ex Is DirectoryNotFoundException, "3(The system cannot find the path specified.)", "5(Access is denied.)"))
            Throw Terminando(New ErrorSql(3201, $"Cannot open backup device '{ruta}'. Operating system error {so}."), sentencia)
        End Try
    End Function

    ''' <summary>BACKUP DATABASE [b] TO DISK = @p WITH INIT, COPY_ONLY, NAME = @n: pisa el archivo con una copia consistente.</summary>
    Private Sub Respaldar(L As List(Of Tok), pars As Dictionary(Of String, Object))
        Dim base = L(2).Texto, destino = Disco(L, pars)
        If Not File.Exists(Ruta(base)) Then Throw Terminando(New ErrorSql(911, $"Database '{base}' does not exist. Make sure that the name is entered correctly."), "BACKUP DATABASE")
        Dim k = L.FindIndex(Function(x) x.Es("NAME"))
        Dim nombre = If(k < 0, "", Valor(L(k + 2), pars))
        ' The device is always overwritten, as if WITH INIT were given, whereas SQL Server without
        ' INIT appends a new backup set to the existing media.
        Using salida = AbrirDispositivo(destino, FileMode.Create, "BACKUP DATABASE"), w As New BinaryWriter(salida)
            Dim copia = Path.GetTempFileName()
            Try
                Using cn = Conectar(Ruta(base)), c = cn.CreateCommand()
                    c.CommandText = "VACUUM INTO @r"
                    c.Parameters.AddWithValue("@r", copia)
                    c.ExecuteNonQuery()
                End Using
                Dim datos = File.ReadAllBytes(copia)
                w.Write(Marca) : w.Write(base) : w.Write(Ruta(base)) : w.Write(nombre) : w.Write(DateTime.Now.ToString("o"))
                w.Write(datos.Length) : w.Write(datos)
            Finally
                File.Delete(copia)
            End Try
        End Using
    End Sub

    ''' <summary>Lee el encabezado de un respaldo; con copiarA, deja ahí el archivo SQLite que trae.</summary>
    Private Function LeerRespaldo(origen As String, sentencia As String, Optional copiarA As String = Nothing) As (Base As String, Datos As String)
        Using f = AbrirDispositivo(origen, FileMode.Open, sentencia), rd As New BinaryReader(f)
            Try
                If Not rd.ReadBytes(Marca.Length).SequenceEqual(Marca) Then Throw New EndOfStreamException()
                Dim base = rd.ReadString(), datos = rd.ReadString()
                rd.ReadString() : rd.ReadString()
                Dim largo = rd.ReadInt32()
                If copiarA IsNot Nothing Then
                    Dim b = rd.ReadBytes(largo)
                    If b.Length <> largo Then Throw New EndOfStreamException()
                    File.WriteAllBytes(copiarA, b)
                End If
                Return (base, datos)
            Catch ex As Exception When TypeOf ex Is EndOfStreamException OrElse TypeOf ex Is DecoderFallbackException
                Throw Terminando(New ErrorSql(3241, $"The media family on device '{origen}' is incorrectly formed. SQL Server cannot process this media family."), sentencia)
            End Try
        End Using
    End Function

    ''' <summary>RESTORE FILELISTONLY FROM DISK = @p: manda LogicalName, PhysicalName, Type; devuelve cuántas filas.</summary>
    Private Function ListarArchivos(L As List(Of Tok), pars As Dictionary(Of String, Object), r As Escritor) As Integer
        Dim a = LeerRespaldo(Disco(L, pars), "RESTORE FILELIST")
        Dim filas = ArchivosDe(a.Base, a.Datos)
        ' Only three nvarchar columns are returned, while SQL Server's RESTORE FILELISTONLY
        ' returns many more, such as FileGroupName and Size.
        r.Resultado({"LogicalName", "PhysicalName", "Type"}.Select(Function(n) New Columna With {.Nombre = n, .Tipo = "nvarchar"}).ToList(), filas)
        Return filas.Count
    End Function

    ''' <summary>RESTORE DATABASE [b] FROM DISK = @p WITH REPLACE, MOVE @l0 TO @f0, ...: la base pasa a ser la del respaldo.</summary>
    Private Sub Restaurar(L As List(Of Tok), pars As Dictionary(Of String, Object))
        Const Sentencia = "RESTORE DATABASE"
        Dim base = L(2).Texto
        If base.Equals(_base, StringComparison.OrdinalIgnoreCase) Then Throw Terminando(New ErrorSql(3102, $"RESTORE cannot process database '{base}' because it is in use by this session. It is recommended that the master database be used when performing this operation."), Sentencia)
        Dim nueva = Ruta(base) & ".restaurando"
        Try
            Dim a = LeerRespaldo(Disco(L, pars), Sentencia, nueva)
            Dim archivos = ArchivosDe(a.Base, a.Datos)
            For k = 0 To L.Count - 4
                If Not L(k).Es("MOVE") Then Continue For
                Dim logico = Valor(L(k + 1), pars), fisico = Valor(L(k + 3), pars)
                Dim archivo = archivos.FirstOrDefault(Function(x) CStr(x(0)).Equals(logico, StringComparison.OrdinalIgnoreCase))
                If archivo Is Nothing Then Throw Terminando(New ErrorSql(3234, $"Logical file '{logico}' is not part of database '{base}'. Use RESTORE FILELISTONLY to list the logical file names."), Sentencia)
                ' MOVE is accepted only when it names the database's current file path, whereas
                ' SQL Server can restore the files to any valid location.
                If Path.GetFullPath(fisico) <> If(CStr(archivo(2)) = "D", Ruta(base), Ruta(base) & "-wal") Then _
                    Throw Terminando(New ErrorSql(3156, $"File '{logico}' cannot be restored to '{fisico}'. Use WITH MOVE to identify a valid location for the file."), Sentencia)
            Next
            ' Other connections to the target database are cut, where SQL Server would make
            ' RESTORE fail because exclusive access cannot be obtained.
            CerrarOtras(base)
            File.Delete(Ruta(base) & "-wal") : File.Delete(Ruta(base) & "-shm")
            File.Move(nueva, Ruta(base), True)
            Using cn = Conectar(Ruta(base)), c = cn.CreateCommand()
                c.CommandText = "PRAGMA journal_mode=WAL"
                c.ExecuteNonQuery()
            End Using
        Finally
            File.Delete(nueva)
        End Try
    End Sub
End Class
