Imports System.IO
Imports System.Data.SqlClient

''' <summary>Copia de seguridad y restauración de la base de datos de
''' PelbeNia. El archivo que genera es la propia base de SQL Server
''' (un .bak): se exporta con BACKUP DATABASE y se importa con RESTORE
''' DATABASE, ambos sobre el servidor que maneja la aplicación.</summary>
Public Module Respaldo

    ''' <summary>Cantidad de respaldos automáticos que se conservan;
    ''' los más viejos se borran solos.</summary>
    Private Const MaxAutomaticos As Integer = 10

    ''' <summary>Carpeta donde se guardan los respaldos automáticos.</summary>
    Public ReadOnly Property CarpetaAutomaticos As String
        Get
            Return Path.Combine(Environment.GetFolderPath(
                Environment.SpecialFolder.CommonApplicationData),
                "FacturadorArca", "Respaldos")
        End Get
    End Property

    ''' <summary>Nombre de la base configurada en la cadena de conexión.</summary>
    Private ReadOnly Property NombreBase As String
        Get
            Dim b = New SqlConnectionStringBuilder(Db.CadenaConexion).InitialCatalog
            Return If(String.IsNullOrEmpty(b), "FacturadorArca", b)
        End Get
    End Property

    ''' <summary>Conexión a la base "master", que es la que permite hacer
    ''' BACKUP y RESTORE de la nuestra.</summary>
    Private Function ConexionMaster() As SqlConnection
        Dim csb = New SqlConnectionStringBuilder(Db.CadenaConexion) With {.InitialCatalog = "master"}
        ' Values above 60 seconds in the connection string are kept; only shorter ones are raised.
        If csb.ConnectTimeout < 60 Then csb.ConnectTimeout = 60
        Dim cn = New SqlConnection(csb.ConnectionString)
        cn.Open()
        Return cn
    End Function

    Private Sub SqlEjecutar(cn As SqlConnection, sql As String, ParamArray pars() As SqlParameter)
        Using cmd = New SqlCommand(sql, cn)
            ' Backup and restore of a large database can take minutes, so this is longer than the
            ' 300 seconds used for queries.
            cmd.CommandTimeout = 900
            cmd.Parameters.AddRange(pars)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function SqlConsultar(cn As SqlConnection, sql As String, ParamArray pars() As SqlParameter) As DataTable
        Using cmd = New SqlCommand(sql, cn)
            cmd.CommandTimeout = 300
            cmd.Parameters.AddRange(pars)
            Dim dt = New DataTable
            Using da = New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    Public Function NombreSugerido() As String
        Return "PelbeNia_respaldo_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".bak"
    End Function

    ''' <summary>Genera el archivo de respaldo en la ruta indicada,
    ''' pisando si ya existe.</summary>
    Public Sub Exportar(destino As String)
        ' Relative paths are resolved against this process's current directory before any folders
        ' are created.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destino)))
        ' Removing the old file first means SQL Server always writes a fresh backup file.
        If File.Exists(destino) Then File.Delete(destino)
        Try
            Using cn = ConexionMaster()
                ' SQL Server opens this path, not this process, so the folder must be writable by
                ' the SQL Server service. COPY_ONLY keeps the backup out of the database's
                ' differential and log backup sequence.
                SqlEjecutar(cn,
                    "BACKUP DATABASE [" & NombreBase & "] TO DISK = @p WITH INIT, COPY_ONLY, NAME = @n",
                    New SqlParameter("@p", destino),
                    New SqlParameter("@n", "PelbeNia " & DateTime.Now.ToString("dd/MM/yyyy HH:mm")))
            End Using
        Catch ex As SqlException When ex.Number = 3201 OrElse ex.Number = 3013
            '3013 es el error genérico "BACKUP DATABASE is terminating
            'abnormally"; 3201 indica que SQL Server no pudo abrir el archivo.
            Throw New Exception("SQL Server no pudo escribir en esa carpeta." & vbCrLf &
                "Probá con otra (por ejemplo Documentos o un pendrive). Si usás un " &
                "SQL Server instalado como servicio, la carpeta tiene que ser accesible " &
                "para ese servicio." & vbCrLf & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>Reemplaza la base de PelbeNia por la del archivo indicado.
    ''' Antes deja un respaldo automático de los datos actuales, así un
    ''' error no deja a la empresa sin nada. Devuelve la ruta de ese
    ''' respaldo.</summary>
    Public Function Importar(origen As String) As String
        If Not File.Exists(origen) Then Throw New FileNotFoundException("No se encontró el archivo.", origen)
        ' Read once, so the check after the restore looks at the same database name.
        Dim baseNombre = NombreBase
        '1. ¿Es realmente un respaldo de SQL Server?
        Dim archivos As DataTable
        Using cn = ConexionMaster()
            Try
                ' This only reads the backup header and changes no data. It also returns the
                ' logical file names that the MOVE clauses need.
                archivos = SqlConsultar(cn, "RESTORE FILELISTONLY FROM DISK = @p",
                    New SqlParameter("@p", origen))
            Catch ex As SqlException
                Throw New Exception("El archivo no es una copia de seguridad válida de PelbeNia." &
                    vbCrLf & vbCrLf & ex.Message, ex)
            End Try
        End Using
        '2. Respaldo automático de los datos actuales, antes de tocar nada.
        Dim automatico = Path.Combine(CarpetaAutomaticos,
            "antes_de_importar_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".bak")
        ' If this export throws, Importar stops before the current database is touched.
        Exportar(automatico)
        '3. Restaurar.
        RestaurarDesde(origen, archivos)
        '4. Confirmar que lo restaurado es una base de PelbeNia.
        Dim esPelbeNia As Boolean
        Using cn = ConexionMaster()
            ' Three-part names let the check run from master against the restored database.
            Using cmd = New SqlCommand("SELECT CASE WHEN OBJECT_ID(N'[" & baseNombre & "].dbo.Facturas') IS NOT NULL " &
                                       "AND OBJECT_ID(N'[" & baseNombre & "].dbo.Clientes') IS NOT NULL THEN 1 ELSE 0 END", cn)
                esPelbeNia = CInt(cmd.ExecuteScalar()) = 1
            End Using
        End Using
        If Not esPelbeNia Then
            Using cn = ConexionMaster()
                ' Puts back the data saved in step 2 before the error is thrown.
                RestaurarDesde(automatico, SqlConsultar(cn, "RESTORE FILELISTONLY FROM DISK = @p",
                    New SqlParameter("@p", automatico)))
            End Using
            Throw New Exception("El archivo no contiene una base de datos de PelbeNia. Se dejaron los datos como estaban.")
        End If
        SqlConnection.ClearAllPools()
        InstaladorBase.Verificar()
        Licencia.Invalidar()
        Return automatico
    End Function

    ''' <summary>Restaura el archivo sobre la base actual, ubicando los
    ''' archivos del respaldo junto a los de la base existente.</summary>
    Private Sub RestaurarDesde(origen As String, archivos As DataTable)
        Dim baseNombre = NombreBase
        ' Pooled connections from this process keep sessions open on the database, and those
        ' sessions would hold up the switch to single-user mode.
        SqlConnection.ClearAllPools()
        Using cn = ConexionMaster()
            Dim actuales = SqlConsultar(cn,
                "SELECT type, physical_name FROM sys.master_files " &
                "WHERE database_id = DB_ID(@b) ORDER BY file_id",
                New SqlParameter("@b", baseNombre))
            Dim mdf = actuales.Rows.Cast(Of DataRow)().Where(
                Function(r) CInt(r("type")) = 0).Select(
                Function(r) CStr(r("physical_name"))).FirstOrDefault()
            Dim ldf = actuales.Rows.Cast(Of DataRow)().Where(
                Function(r) CInt(r("type")) = 1).Select(
                Function(r) CStr(r("physical_name"))).FirstOrDefault()
            ' Restored files are placed beside the current ones, so both a data file and a log
            ' file of the existing database are required.
            If mdf Is Nothing OrElse ldf Is Nothing Then Throw New Exception("No se encontró la base de datos actual.")
            'El primer archivo de datos y el primero de log ocupan el lugar
            'de los actuales; los demás se numeran a su lado (.ndf / .ldf).
            Dim moves As New List(Of String)
            Dim pars As New List(Of SqlParameter) From {New SqlParameter("@p", origen)}
            Dim idxMdf As Integer = 0, idxLdf As Integer = 0, contador As Integer = 0
            For Each archivo As DataRow In archivos.Rows
                Dim destino As String
                If CStr(archivo("Type")).Trim.ToUpperInvariant = "L" Then
                    ' Example: with a log file at C:\Data\X_log.ldf, the second log file in the
                    ' backup goes to C:\Data\X_log_1.ldf. A second data file beside C:\Data\X.mdf
                    ' goes to C:\Data\X_1.ndf.
                    destino = If(idxLdf = 0, ldf, Path.ChangeExtension(ldf, Nothing) & "_" & idxLdf & ".ldf")
                    idxLdf += 1
                Else
                    destino = If(idxMdf = 0, mdf, Path.ChangeExtension(mdf, Nothing) & "_" & idxMdf & ".ndf")
                    idxMdf += 1
                End If
                ' Each file in the backup gets one MOVE with its own numbered parameters @l0/@f0,
                ' @l1/@f1, and so on.
                moves.Add("MOVE @l" & contador & " TO @f" & contador)
                pars.Add(New SqlParameter("@l" & contador, CStr(archivo("LogicalName"))))
                pars.Add(New SqlParameter("@f" & contador, destino))
                contador += 1
            Next
            ' RESTORE needs exclusive access. This rolls back other sessions' open transactions
            ' and disconnects them.
            SqlEjecutar(cn, "ALTER DATABASE [" & baseNombre & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE")
            Try
                SqlEjecutar(cn, "RESTORE DATABASE [" & baseNombre & "] FROM DISK = @p WITH REPLACE, " & String.Join(", ", moves), pars.ToArray())
            Finally
                ' Runs even when the restore fails, so the database is not left open to only one
                ' session. Any error here is ignored so that the restore error is the one raised.
                Try
                    SqlEjecutar(cn, "ALTER DATABASE [" & baseNombre & "] SET MULTI_USER")
                Catch
                End Try
            End Try
        End Using
        ' Pooled connections still point at sessions that were closed during the restore.
        SqlConnection.ClearAllPools()
    End Sub

    ''' <summary>Hace un respaldo automático en la carpeta común si todavía
    ''' no se hizo hoy, conservando los últimos y borrando los más
    ''' viejos. Nunca interrumpe el inicio del programa.</summary>
    Public Sub AutomaticoSiCorresponde()
        Try
            Directory.CreateDirectory(CarpetaAutomaticos)
            Dim existentes = New DirectoryInfo(CarpetaAutomaticos).GetFiles("PelbeNia_auto_*.bak").
                OrderByDescending(Function(f) f.LastWriteTime).ToList
            'Si ya hay uno de hoy, no hace falta otro.
            If existentes.Count > 0 AndAlso existentes(0).LastWriteTime.Date = DateTime.Today Then Return
            Exportar(Path.Combine(CarpetaAutomaticos, "PelbeNia_auto_" & DateTime.Now.ToString("yyyyMMdd") & ".bak"))
            'Conservar sólo los últimos.
            For Each viejo In New DirectoryInfo(CarpetaAutomaticos).GetFiles("PelbeNia_auto_*.bak").
                                    OrderByDescending(Function(f) f.LastWriteTime).Skip(MaxAutomaticos)
                ' A file that cannot be deleted is skipped, and the rest are still removed.
                Try : viejo.Delete() : Catch : End Try
            Next
        Catch
        End Try
    End Sub

End Module
