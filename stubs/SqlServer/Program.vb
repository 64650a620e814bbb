' Stand-in de desarrollo: servidor TDS en localhost que reemplaza a SQL Server en esta máquina (cada base es un archivo SQLite).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Uso: SqlServerStandIn [puerto=1433] [carpeta de datos=./datos]</summary>
Module Program
    Sub Main(args As String())
        Dim puerto = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim carpeta = Path.GetFullPath(If(args.Length > 1, args(1), "datos"))
        Directory.CreateDirectory(carpeta)
        ' Each database is a single SQLite file named after it in this folder, instead of SQL
        ' Server's data and log files, and master starts as an empty file.
        If Not File.Exists(Path.Combine(carpeta, "master.sqlite")) Then Sesion.Conectar(Path.Combine(carpeta, "master.sqlite")).Dispose()
        Dim escuchas As New List(Of TcpListener)
        For Each ip In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Try
                Dim l As New TcpListener(ip, puerto)
                l.Start()
                escuchas.Add(l)
            Catch ex As SocketException When ip.Equals(IPAddress.IPv6Loopback)
            End Try
        Next
        Console.WriteLine($"Stand-in de SQL Server escuchando en localhost:{puerto}; datos en {carpeta}")
        For Each l In escuchas
            Dim escucha = l
            Dim hilo As New Thread(Sub() Aceptar(escucha, carpeta)) With {.IsBackground = escucha IsNot escuchas(0)}
            hilo.Start()
        Next
    End Sub

    Private Sub Aceptar(escucha As TcpListener, carpeta As String)
        Do
            Dim cliente = escucha.AcceptTcpClient()
            cliente.NoDelay = True
            Dim hilo As New Thread(Sub()
                                       Using cliente
                                           Call New Sesion(cliente.GetStream(), carpeta).Atender()
                                       End Using
                                   End Sub) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub
End Module
