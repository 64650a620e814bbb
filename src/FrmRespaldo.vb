' Builds a fixed dialog with three columns for exporting a backup, importing one, and opening the
' automatic-backup folder, with a notice and a status label underneath. Export and import first
' ask for a file path on the UI thread. They then run Respaldo.Exportar or Respaldo.Importar on a
' thread-pool task while Ocupado disables both buttons and shows a wait cursor. After the await,
' the code resumes on the UI thread, updates the status and reports either success or the caught
' exception. A successful import shows the path that Respaldo.Importar returns and then restarts
' the application.
Imports System.IO

''' <summary>
''' Pantalla para exportar e importar copias de seguridad completas. La
''' copia lleva todos los datos (clientes, conceptos, facturas, notas de
''' crédito y configuración) en un archivo único. Permite pasar PelbeNia
''' a otra computadora o recuperar los datos.
''' </summary>
Public Class FrmRespaldo

    ''' <summary>
    ''' The constructor assigns btnExportar and btnImportar before either handler can run, since
    ''' Ocupado uses both.
    ''' </summary>
    Public Sub New()
        Me.Text = "Copia de seguridad"
        Me.Font = Ui.FuenteBase
        Me.Icon = Ui.IconoApp
        Me.ClientSize = New Size(980, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        ' The three columns share the width equally. Row 0 takes the remaining height and row 1
        ' sizes itself to the bottom notices.
        Dim tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2, .Padding = New Padding(16, 10, 16, 0)}
        For i = 0 To 2
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Next
        tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tabla.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' 1) Exportar
        Dim expCol = Columna()
        expCol.Controls.Add(Titulo("Exportar"))
        expCol.Controls.Add(Texto("Guarda en un archivo todos los datos: clientes, conceptos, facturas, notas de crédito y configuración. Sirve para tener una copia en un pendrive o en la nube, o para pasar PelbeNia a otra computadora."))
        btnExportar = Ui.Boton("Exportar copia de seguridad...", AddressOf Exportar, 0)
        btnExportar.Margin = New Padding(3, 10, 3, 6)
        expCol.Controls.Add(btnExportar)

        ' 2) Importar
        Dim impCol = Columna()
        impCol.Controls.Add(Titulo("Importar"))
        Dim avisoImp = Texto("Reemplaza TODOS los datos actuales por los del archivo. Antes de importar, PelbeNia guarda automáticamente una copia de lo que hay ahora, por si necesitás volver atrás.")
        avisoImp.ForeColor = Color.FromArgb(150, 60, 0)
        impCol.Controls.Add(avisoImp)
        btnImportar = Ui.Boton("Importar copia de seguridad...", AddressOf Importar, 0)
        btnImportar.Margin = New Padding(3, 10, 3, 6)
        impCol.Controls.Add(btnImportar)

        ' 3) Copias automáticas
        Dim autoCol = Columna()
        autoCol.Controls.Add(Titulo("Copias automáticas"))
        autoCol.Controls.Add(Texto("PelbeNia hace una copia por día al abrirse y guarda las últimas 10 en " &
                                   Respaldo.CarpetaAutomaticos & "."))
        Dim btnCarpeta = Ui.Boton("Abrir carpeta", Sub()
                                                       ' Creating the folder first lets explorer open it
                                                       ' even before any automatic copy exists. The call
                                                       ' does nothing if the folder is already there.
                                                       Directory.CreateDirectory(Respaldo.CarpetaAutomaticos)
                                                       ' The path is wrapped in quotes so explorer receives
                                                       ' it as a single argument even when it contains
                                                       ' spaces.
                                                       Process.Start("explorer.exe", """" & Respaldo.CarpetaAutomaticos & """")
                                                   End Sub, 0)
        btnCarpeta.Margin = New Padding(3, 10, 3, 6)
        autoCol.Controls.Add(btnCarpeta)

        tabla.Controls.Add(expCol, 0, 0)
        tabla.Controls.Add(impCol, 1, 0)
        tabla.Controls.Add(autoCol, 2, 0)

        ' Avisos y estado abajo
        Dim fila = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True}
        Dim aviso = Texto("Si pasás los datos a otra computadora, después de importar volvé a cargar en Configuración la contraseña del certificado y la del correo (por seguridad se guardan cifradas para cada equipo). La licencia Pro es por equipo y no se copia. Los PDF no van en la copia: PelbeNia los vuelve a generar cuando los abrís.")
        ' A width limit of 920 with height 0 lets the label wrap across the full dialog width and
        ' grow downward.
        aviso.MaximumSize = New Size(920, 0)
        aviso.ForeColor = Color.DimGray
        fila.Controls.Add(aviso)
        fila.Controls.Add(lblEstado)
        tabla.Controls.Add(fila, 0, 1)
        ' The bottom row spans all three columns.
        tabla.SetColumnSpan(fila, 3)

        ' DialogResult.OK closes the modal dialog, and CancelButton also lets Esc close it.
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 110, .Height = 32, .DialogResult = DialogResult.OK}
        Me.CancelButton = btnCerrar
        Me.Controls.Add(tabla)
        Me.Controls.Add(Ui.PanelBotones(btnCerrar))
    End Sub

    Private Shared Function Columna() As FlowLayoutPanel
        Return New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Margin = New Padding(6, 0, 12, 0)}
    End Function

    Private Shared Function Titulo(t As String) As Label
        Return New Label With {.Text = t, .AutoSize = True, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .ForeColor = Ui.ColorAcento, .Margin = New Padding(3, 14, 3, 4)}
    End Function

    Private Shared Function Texto(t As String) As Label
        ' A 290-pixel width limit makes the column text wrap inside its third of the dialog.
        Return New Label With {.Text = t, .AutoSize = True, .MaximumSize = New Size(290, 0)}
    End Function

    ''' <summary>
    ''' Disabling both buttons together stops a second export or import from starting while one is
    ''' running. Calling with False and no message clears the status label.
    ''' </summary>
    Private Sub Ocupado(si As Boolean, Optional mensaje As String = "")
        btnExportar.Enabled = Not si
        btnImportar.Enabled = Not si
        Me.UseWaitCursor = si
        lblEstado.Text = mensaje
    End Sub

    Private Async Sub Exportar()
        Dim rutaDestino As String
        Using dlg As New SaveFileDialog With {
            .Title = "Exportar copia de seguridad",
            .Filter = "Copia de seguridad de PelbeNia (*.bak)|*.bak",
            .FileName = Respaldo.NombreSugerido(),
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)}
            ' Cancelling the dialog returns before any control state changes.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            rutaDestino = dlg.FileName
        End Using
        Ocupado(True, "Exportando...")
        Try
            ' The await keeps the form responsive, and the code after it runs back on the UI
            ' thread, where it may touch controls.
            Await Task.Run(Sub() Respaldo.Exportar(rutaDestino))
            Ocupado(False, "Copia guardada: " & rutaDestino)
            Ui.Info("Copia de seguridad guardada en:" & vbCrLf & rutaDestino)
        Catch ex As Exception
            ' On failure the buttons are re-enabled and the status is cleared before the error is
            ' shown.
            Ocupado(False)
            Ui.MostrarError(ex)
        End Try
    End Sub

    Private Async Sub Importar()
        Dim rutaOrigen As String
        Using dlg As New OpenFileDialog With {
            .Title = "Importar copia de seguridad",
            .Filter = "Copia de seguridad de PelbeNia (*.bak)|*.bak|Todos los archivos|*.*",
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            rutaOrigen = dlg.FileName
        End Using

        ' The default button is No, so pressing Enter does not confirm replacing all data.
        If MessageBox.Show("Se van a REEMPLAZAR todos los datos actuales por los de:" & vbCrLf & vbCrLf &
                           rutaOrigen & vbCrLf & vbCrLf &
                           "Antes se guarda una copia automática de lo que hay ahora." & vbCrLf & vbCrLf &
                           "¿Continuar?",
                           "Importar copia de seguridad", MessageBoxButtons.YesNo,
                           MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Ocupado(True, "Importando, no cierres el programa...")
        Try
            ' The returned string is shown to the user as the location of the copy made before
            ' importing.
            Dim copia = Await Task.Run(Function() Respaldo.Importar(rutaOrigen))
            Ocupado(False, "Importación terminada.")
            MessageBox.Show("Los datos se importaron correctamente." & vbCrLf & vbCrLf &
                            "La copia de lo que había antes quedó en:" & vbCrLf & copia & vbCrLf & vbCrLf &
                            "PelbeNia se va a reiniciar.", "Importar copia de seguridad", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The restart only happens after a successful import and after the user has closed the
            ' message.
            Application.Restart()
        Catch ex As Exception
            Ocupado(False)
            Ui.MostrarError(ex)
        End Try
    End Sub

End Class
