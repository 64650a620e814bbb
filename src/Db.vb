' Wraps SQL Server access so that each helper opens its own connection with NuevaConexion, using
' the "Facturador" connection string from App.config. Each helper runs one command and disposes
' the connection and command before returning, so no connection or transaction spans two calls. P
' builds parameters and sends Nothing as DBNull. Texto, Entero and FechaN convert values read
' back, turning DBNull into "", 0 or Nothing.
Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Acceso a datos (SQL Server) con ADO.NET puro. La conexión se lee de
''' App.config y está fija; no depende de la configuración de facturación.
''' </summary>
Public Module Db

    Public ReadOnly Property CadenaConexion As String
        Get
            Return ConfigurationManager.ConnectionStrings("Facturador").ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Returns an already opened connection; the caller owns it and must dispose it.
    ''' </summary>
    Public Function NuevaConexion() As SqlConnection
        Dim c As New SqlConnection(CadenaConexion)
        c.Open()
        Return c
    End Function

    Public Function P(nombre As String, valor As Object) As SqlParameter
        ' Only a Nothing reference becomes DBNull, so SQL receives NULL; a value such as 0 or ""
        ' is sent as is.
        Return New SqlParameter(nombre, If(valor, DBNull.Value))
    End Function

    Public Function Consultar(sql As String, ParamArray pars() As SqlParameter) As DataTable
        Using cn = NuevaConexion(), cmd As New SqlCommand(sql, cn)
            If pars IsNot Nothing Then cmd.Parameters.AddRange(pars)
            Dim dt As New DataTable()
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    Public Function Ejecutar(sql As String, ParamArray pars() As SqlParameter) As Integer
        Using cn = NuevaConexion(), cmd As New SqlCommand(sql, cn)
            If pars IsNot Nothing Then cmd.Parameters.AddRange(pars)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Escalar(sql As String, ParamArray pars() As SqlParameter) As Object
        Using cn = NuevaConexion(), cmd As New SqlCommand(sql, cn)
            If pars IsNot Nothing Then cmd.Parameters.AddRange(pars)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Texto(o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return CStr(o)
    End Function

    Public Function Entero(r As DataRow, columna As String) As Integer
        ' A column missing from the result also yields 0, so queries that omit it can still be
        ' read.
        If Not r.Table.Columns.Contains(columna) OrElse IsDBNull(r(columna)) Then Return 0
        Return CInt(r(columna))
    End Function

    Public Function FechaN(o As Object) As Date?
        If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
        Return CDate(o)
    End Function
End Module
