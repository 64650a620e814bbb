Imports System.Net
Imports System.Threading.Tasks

Public Module Actualizador
    Public Const UrlInstalador As String = "https://descargas.example/instalador.exe"

    Private Class InfoArchivo
        Public Url As String
        Public Fecha As Date?
        Public Tamanio As Long
    End Class

    ''' <summary>
    ''' Runs the check off the UI thread, then asks before downloading; each early exit leaves the
    ''' installed copy untouched, and a failed download or launch keeps the program open.
    ''' </summary>
    Public Async Sub Buscar()
        Dim archivo As InfoArchivo = Nothing
        Cursor.Current = Cursors.WaitCursor
        Try
            ' Consultar blocks on network I/O, so Task.Run keeps the form responsive; the Finally
            ' restores the cursor on success and on error alike.
            archivo = Await Task.Run(Function() Consultar())
        Catch ex As Exception
            MostrarError(ex)
            Exit Sub
        Finally
            Cursor.Current = Cursors.Default
        End Try

        ' Consultar returns Nothing when every candidate URL was skipped by its guards or answered
        ' 404.
        If archivo Is Nothing Then
            Info("No hay actualizaciones disponibles." & vbCrLf & "Versión instalada: " & Version)
            Exit Sub
        End If

        'Si el servidor trae un archivo igual o más viejo que la copia instalada, ya está al día.
        Dim hoy As Date
        ' The installed version is read as a ddMMyyyy date; if it doesn't parse, hoy stays at
        ' Date.MinValue, so any dated server file counts as newer.
        Date.TryParseExact(Version, "ddMMyyyy",
            System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, hoy)
        ' Only the date parts are compared: a server file modified 05/03/2024 at 18:00 against
        ' version 05032024 counts as up to date, and a file with no Last-Modified date always goes
        ' on to the offer.
        If archivo.Fecha IsNot Nothing AndAlso archivo.Fecha.Value.Date <= hoy.Date Then
            Info("Ya tenés la última versión (" & Version & ").")
            Exit Sub
        End If

        Dim cuando = If(archivo.Fecha Is Nothing, "", " del " & archivo.Fecha.Value.ToString("dd/MM/yyyy"))
        If Not Confirmar("Hay una actualización disponible" & cuando & "." & vbCrLf & vbCrLf &
                         "¿Descargarla e instalarla ahora? PelbeNia se va a cerrar para actualizarse." & vbCrLf &
                         "(Los datos no se pierden.)",
                         "Actualizar PelbeNia") Then Exit Sub

        ' The timestamp makes each download's file name unique down to the second, so an older
        ' temp file isn't overwritten or reused.
        Dim destino = IO.Path.Combine(IO.Path.GetTempPath(),
                                      "PelbeNia_actualizacion_" & Date.Now.ToString("yyyyMMddHHmmss") & ".exe")
        If Await Descargar(archivo, destino) Then
            Try
                ' The installer is started before the program exits; if Process.Start throws,
                ' Application.Exit is skipped and the program stays open.
                Process.Start(destino)
                Application.Exit()
            Catch ex As Exception
                MostrarError(ex)
            End Try
        End If
    End Sub

    'Sin descargar nada grande: GET del instalador y leemos fecha y tamaño de los headers.
    Private Function Consultar() As InfoArchivo
        ' Forces TLS 1.2 here too, since this runs on a worker thread and may be called
        ' independently of startup settings.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim fallo As Exception = Nothing
        ' The loop runs over a one-element array; Continue For skips to the end, and the method
        ' returns Nothing unless an exception was saved.
        For Each u In {Afip.UrlServicio(UrlInstalador)}
            Try
                Dim wr = CType(WebRequest.Create(u), HttpWebRequest)
                wr.Method = "GET"
                wr.Timeout = 15000
                wr.AllowAutoRedirect = True
                wr.UserAgent = "PelbeNia/" & Version
                Using r = CType(wr.GetResponse, HttpWebResponse)
                    'Guard: con hosting gratuito a veces entrega igual un HTML
                    '(anti-bot), o una red rara deja pasar respuestas vacías.
                    If r.StatusCode <> HttpStatusCode.OK Then Continue For
                    If r.ResponseUri Is Nothing OrElse r.ResponseUri.Scheme <> Uri.UriSchemeHttps Then Continue For
                    If r.ContentType IsNot Nothing AndAlso
                       r.ContentType.ToLowerInvariant().Contains("text/html") Then Continue For
                    ' A ContentLength of -1 (unknown) passes; a known size under 100000 bytes,
                    ' such as a 4 KB error page, is rejected as not a real installer.
                    If r.ContentLength >= 0 AndAlso r.ContentLength < 100000 Then Continue For

                    Dim info As New InfoArchivo With {.Url = r.ResponseUri.ToString(),
                                                      .Tamanio = r.ContentLength}
                    Dim modificado = r.Headers("Last-Modified")
                    If Not String.IsNullOrEmpty(modificado) Then info.Fecha = r.LastModified
                    ' Aborting stops the GET before the body is read, so only the headers are
                    ' fetched.
                    wr.Abort()
                    Return info
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso
                                          CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound
                'Sin instalador publicado: no hay actualización.
            Catch ex As Exception
                fallo = ex
            End Try
        Next
        ' A non-404 failure is rethrown only after the loop, so Buscar's Catch shows it to the
        ' user.
        If fallo IsNot Nothing Then Throw fallo
        Return Nothing
    End Function

    Private Async Function Descargar(info As InfoArchivo, destino As String) As Task(Of Boolean)
        Dim espera As New Form With {.Text = "Descargando actualización...",
                                     .Icon = IconoApp, .Font = FuenteBase,
                                     .ClientSize = New Size(420, 90),
                                     .FormBorderStyle = FormBorderStyle.FixedDialog,
                                     .StartPosition = FormStartPosition.CenterScreen,
                                     .ControlBox = False, .ShowInTaskbar = False}
        Dim lblProg As New Label With {.Dock = DockStyle.Top, .Height = 36,
                                       .TextAlign = ContentAlignment.MiddleCenter,
                                       .Text = "Conectando..."}
        Dim prog As New ProgressBar With {.Dock = DockStyle.Top, .Height = 22}
        ' WinForms docks the last-added control first, so adding the bar before the label puts the
        ' label above it.
        espera.Controls.Add(prog)
        espera.Controls.Add(lblProg)
        espera.Show()
        Try
            Using wc As New WebClient()
                wc.Headers.Add(HttpRequestHeader.UserAgent, "PelbeNia/" & Version)
                AddHandler wc.DownloadProgressChanged, Sub(s, e)
                                                           ' The percentage is clamped to 0–100 for
                                                           ' ProgressBar.Value, and an unknown total (-1) shows
                                                           ' as 0 MB; 5242880 bytes received shows as 5.0 MB.
                                                           prog.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
                                                           lblProg.Text = String.Format("{0:N1} MB de {1:N1} MB", e.BytesReceived / 1048576, Math.Max(0L, e.TotalBytesToReceive) / 1048576)
                                                       End Sub
                Dim origen As New Uri(info.Url)
                ' The URL comes from the final redirect target, so the scheme is checked again;
                ' the exception goes through the Catch below and returns False.
                If origen.Scheme <> Uri.UriSchemeHttps Then
                    Throw New WebException("La descarga requiere una conexión HTTPS.")
                End If
                Await wc.DownloadFileTaskAsync(origen, destino)
            End Using
            Return True
        Catch ex As Exception
            MostrarError(New Exception("No se pudo descargar la actualización.", ex))
            Return False
        Finally
            ' Closing in Finally removes the dialog whether the download succeeded or failed.
            espera.Close()
        End Try
    End Function
End Module
