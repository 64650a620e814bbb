Imports System.Globalization
Imports System.Net
Imports System.Threading
Imports System.Threading.Tasks

Public Module Program
    <STAThread>
    Sub Main()
        ' Process-wide TLS and Expect100Continue settings come first so every later HTTP call uses
        ' them.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ServicePointManager.Expect100Continue = False
        ' Setting es-AR on the UI thread makes number and date formatting follow that culture; the
        ' Task.Run workers use the default culture instead.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-AR")
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Unhandled exceptions on the UI thread go to MostrarError instead of ending the program.
        AddHandler Application.ThreadException, Sub(s, e) MostrarError(e.Exception)
        FuentesPdf.Registrar()

        'Antes de levantar la ventana, nos aseguramos de que la base exista y esté actualizada.
        If Not PrepararBase() Then Exit Sub

        ' These start only after the database is ready; the first two run in order on one worker,
        ' while the third runs in parallel with them.
        Task.Run(Sub()
                     ValidarOnlineSiCorresponde()
                     ActualizarPruebaSiCorresponde()
                 End Sub)
        Task.Run(Sub() AutomaticoSiCorresponde())
        Application.Run(New FrmPrincipal())
    End Sub

    'Ventana mínima mientras se crea o migra la base local (puede tardar unos segundos).
    Private Function PrepararBase() As Boolean
        ' A borderless, top-most splash stays visible while the base is checked on the UI thread.
        Dim espera As New Form With {.FormBorderStyle = FormBorderStyle.None,
                                     .StartPosition = FormStartPosition.CenterScreen,
                                     .Size = New Size(380, 90),
                                     .BackColor = ColorAcento,
                                     .ShowInTaskbar = False,
                                     .TopMost = True}
        Dim txt As New Label With {.Text = "PelbeNia" & vbCrLf & "Preparando la base de datos...",
                                   .Dock = DockStyle.Fill, .ForeColor = Color.White,
                                   .Font = New Font("Segoe UI", 11),
                                   .TextAlign = ContentAlignment.MiddleCenter}
        espera.Controls.Add(txt)
        espera.Show()
        ' DoEvents lets the splash paint before Verificar blocks the UI thread.
        Application.DoEvents()
        Try
            InstaladorBase.Verificar()
            Return True
        Catch ex As SqlClient.SqlException When ex.Number = -1 OrElse ex.Number = 2 OrElse
                                                 ex.Number = 53 OrElse ex.Number = -1983577832 OrElse
                                                 ex.Number = 0 ' cliente administrado de Mono: "SNI_ERROR_40", sin número
            ' The listed SqlException numbers get the connection-specific message; any other
            ' failure goes to MostrarError, and both paths stop the program from starting.
            espera.Close()
            MessageBox.Show(
                "No se pudo conectar con SQL Server." & vbCrLf & vbCrLf &
                "Si usás la instalación estándar, reinstalá el programa para que se instale SQL Server LocalDB." & vbCrLf &
                "Si usás otro servidor, revisá la cadena de conexión en PelbeNia.exe.config." & vbCrLf & vbCrLf &
                ex.Message,
                "Base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Catch ex As Exception
            espera.Close()
            MostrarError(ex)
            Return False
        Finally
            ' On success the form is still open and gets closed here; in the Catch paths it was
            ' already closed, which disposes a form shown with Show, so IsDisposed prevents a
            ' second Close.
            If Not espera.IsDisposed Then espera.Close()
        End Try
    End Function
End Module
