''' <summary>
''' Builds the monthly invoicing screen in two steps: a preview, then emission. VistaPrevia asks the
''' invoicing service to assemble one invoice per client with items and flags rows that start after
''' the cut-off, fail validation or were already invoiced. It loads them into a checkbox grid, whose
''' checked rows drive the running total and what Generar issues. Generar checks the free-plan quota
''' and confirms, including the mail and WhatsApp choices. It then issues each selected client on a
''' background task, reporting every result back to the UI thread for the progress bar and log.
''' Afterwards it summarizes, rebuilds the preview, and opens the WhatsApp and issued-invoice
''' dialogs.
''' </summary>
Public Class FrmFacturacion

    ''' <summary>
    ''' Configuration reloaded by every preview; Generar captures it for the background task, and
    ''' ConfirmarEmision updates its send flags in place.
    ''' </summary>
    Private _cfg As Configuracion
    ''' <summary>
    ''' The sorted copy actually bound to the grid; checkbox edits land in this table, so Marcar,
    ''' Seleccionados and the total all read it rather than the unsorted table VistaPrevia builds.
    ''' </summary>
    Private _tabla As DataTable

    Public Sub New()
        Text = "Facturación"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        Size = New Size(1250, 720)
        StartPosition = FormStartPosition.CenterParent
        ' Defaults the cut-off to the last day of the current month: first of the month, plus one
        ' month, minus one day, so any day in March gives 1 April minus one day, 31 March.
        dtpLimite.Value = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1).AddDays(-1)

        Dim barra1 = Ui.BarraHerramientas()
        barra1.Height = 48
        barra1.Controls.Add(Ui.Etiqueta("Fecha de factura:"))
        barra1.Controls.Add(dtpFecha)
        barra1.Controls.Add(Ui.Etiqueta("Incluir períodos que empiezan hasta:"))
        barra1.Controls.Add(dtpLimite)
        barra1.Controls.Add(Ui.Boton("1) Vista previa", AddressOf VistaPrevia, 0))
        barra1.Controls.Add(Ui.Boton("Marcar todos", Sub() Marcar(True), 0))
        barra1.Controls.Add(Ui.Boton("Desmarcar", Sub() Marcar(False), 0))
        ' Stays disabled until a preview produces at least one row.
        btnGenerar = Ui.Boton("2) EMITIR FACTURAS", AddressOf Generar, 0)
        btnGenerar.BackColor = Ui.ColorAcento
        btnGenerar.ForeColor = Color.White
        btnGenerar.Font = New Font("Segoe UI", 9.5, FontStyle.Bold)
        btnGenerar.Enabled = False
        barra1.Controls.Add(btnGenerar)

        Dim barra2 = Ui.BarraHerramientas()
        barra2.Dock = DockStyle.Bottom
        barra2.Controls.Add(lblResumen)

        Ui.ConfigurarGrilla(dgv, False)
        ' A checkbox click only marks the cell dirty; committing at once raises CellValueChanged
        ' immediately, so the total updates without the user leaving the cell.
        AddHandler dgv.CurrentCellDirtyStateChanged, Sub()
                                                          If dgv.IsCurrentCellDirty Then dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                      End Sub
        AddHandler dgv.CellValueChanged, Sub() ActualizarResumen()
        AddHandler dgv.CellFormatting, AddressOf Formato
        ' Every generated column becomes read-only except Facturar, so the checkbox is the only
        ' editable cell; each width is set only if that column exists.
        AddHandler dgv.DataBindingComplete, Sub()
                                                For Each c As DataGridViewColumn In dgv.Columns
                                                    c.ReadOnly = (c.Name <> "Facturar")
                                                Next
                                                If dgv.Columns.Contains("Facturar") Then dgv.Columns("Facturar").FillWeight = 40
                                                If dgv.Columns.Contains("Cliente") Then dgv.Columns("Cliente").FillWeight = 160
                                                If dgv.Columns.Contains("Período") Then dgv.Columns("Período").FillWeight = 120
                                                If dgv.Columns.Contains("Conceptos") Then dgv.Columns("Conceptos").FillWeight = 220
                                                If dgv.Columns.Contains("Observación") Then dgv.Columns("Observación").FillWeight = 160
                                            End Sub

        ' The adding order and BringToFront decide docking: the grid, brought to the front, is
        ' laid out last and fills whatever space the bars and log leave.
        Controls.Add(dgv)
        Controls.Add(barra2)
        Controls.Add(barra)
        Controls.Add(txtLog)
        Controls.Add(barra1)
        dgv.BringToFront()
    End Sub

    ''' <summary>
    ''' Runs the first preview once the form is visible, so a missing CUIT or a load failure appears
    ''' as an error dialog over the form rather than breaking construction.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            VistaPrevia()
        Catch ex As Exception
            Ui.MostrarError(ex)
        End Try
    End Sub

    ' -----------------------------------------------------------------------------------------------

    Private Sub VistaPrevia()
        ' Reloaded on each preview so settings changed elsewhere are picked up; a CUIT of zero
        ' aborts before any table is built.
        _cfg = Configuracion.Cargar()
        If _cfg.CuitEmisor = 0 Then Throw New Exception("Primero cargá tu CUIT en Configuración → Emisores (o con el asistente de ARCA).")
        Dim fac As New FacturacionService(_cfg)
        Dim fecha = dtpFecha.Value.Date, limite = dtpLimite.Value.Date

        ' Column order must match the positional Rows.Add below; ClienteId is the only value
        ' Generar passes on to issue, and Facturar, Total and Observación are read back by name.
        Dim tabla As New DataTable
        tabla.Columns.Add("Facturar", GetType(Boolean))
        tabla.Columns.Add("ClienteId", GetType(Integer))
        tabla.Columns.Add("Cliente", GetType(String))
        tabla.Columns.Add("Se factura como", GetType(String))
        tabla.Columns.Add("Frecuencia", GetType(String))
        tabla.Columns.Add("Período", GetType(String))
        tabla.Columns.Add("Comprobante", GetType(String))
        tabla.Columns.Add("Conceptos", GetType(String))
        tabla.Columns.Add("Neto", GetType(Decimal))
        tabla.Columns.Add("IVA", GetType(Decimal))
        tabla.Columns.Add("Total", GetType(Decimal))
        tabla.Columns.Add("Observación", GetType(String))

        Dim nombresFr = Catalogos.Frecuencias()
        ' The issuer's formatted CUIT is appended to the "invoiced as" text only when more than
        ' one issuer is active.
        Dim verFantasia = EmisoresRepo.CantidadActivos() > 1
        ' Keyed by "EmisorId|FantasiaId", so clients sharing an issuer and trade name (for example
        ' EmisorId 2 and FantasiaId 5, key "2|5") trigger the repository lookups only once per
        ' preview.
        Dim cacheComo As New Dictionary(Of String, String)
        Dim facturaComo = Function(cli As Cliente) As String
                        Dim k = cli.EmisorId & "|" & cli.FantasiaId
                        If Not cacheComo.ContainsKey(k) Then
                            ' Falls back to the principal issuer when the client's issuer is not
                            ' found; a trade name wins over the issuer's legal name, and the text
                            ' is empty when neither exists.
                            Dim emi = If(EmisoresRepo.Obtener(cli.EmisorId), EmisoresRepo.Principal())
                            Dim fan = EmisoresRepo.ObtenerFantasia(cli.FantasiaId)
                            Dim t = If(fan IsNot Nothing, fan.Nombre, If(emi Is Nothing, "", emi.RazonSocial))
                            If verFantasia AndAlso emi IsNot Nothing Then t &= " (" & Catalogos.FormatearCuit(emi.Cuit) & ")"
                            cacheComo(k) = t
                        End If
                        Return cacheComo(k)
                    End Function

        For Each cli In ClientesRepo.ListarConItems()
            Dim conceptos = ItemsRepo.Listar(cli.Id)
            ' The invoice is assembled for the chosen invoice date only to show amounts and the
            ' period; nothing is issued here.
            Dim f = fac.ArmarFactura(cli, conceptos, fecha)

            Dim problemas As New List(Of String)
            ' ok becomes the row's initial checkbox: only the three blocking problems below clear
            ' it, while one-off items and a missing email are noted but leave the row checked.
            Dim ok = True
            Dim desdeFactura = f.FchServDesde.Value
            ' Compares the service-period start with the cut-off: with a cut-off of 31/03, a
            ' period starting 01/04 is left unchecked and noted as not yet due.
            If desdeFactura > limite Then
                problemas.Add("Todavía no corresponde (empieza el " & desdeFactura.ToString("dd/MM/yyyy") & ")")
                ok = False
            End If
            Dim v = fac.Validar(f)
            ' An empty string from Validar means the invoice passed validation; any text is shown
            ' as the problem.
            If v <> "" Then
                problemas.Add(v)
                ok = False
            End If
            ' Generar searches Observación for this exact "YA FACTURADO" text to ask before
            ' re-invoicing, so both strings must stay the same.
            If FacturasRepo.YaFacturado(cli.Id, desdeFactura) Then
                problemas.Add("YA FACTURADO este período")
                ok = False
            End If
            If conceptos.Any(Function(i) Not i.Mensual) Then problemas.Add("Incluye conceptos por única vez")
            If String.IsNullOrWhiteSpace(cli.Email) Then problemas.Add("Sin email")

            ' The frequency name is matched by numeric value; a value missing from the catalogue
            ' shows as the count, for example 4 becomes "4 meses".
            Dim o = nombresFr.FirstOrDefault(Function(x) CInt(x.Valor) = cli.Frecuencia)
            ' Items that are not monthly get " (*)" in the concept list, matching the one-off
            ' warning in Observación.
            tabla.Rows.Add(ok, cli.Id, cli.RazonSocial,
                           facturaComo(cli),
                           If(o Is Nothing, cli.Frecuencia & " meses", o.Texto),
                           f.PeriodoTexto, Catalogos.NombreComprobante(f.TipoCbte),
                           String.Join(" · ", conceptos.Select(Function(i) i.Descripcion & If(i.Mensual, "", " (*)"))),
                           f.Neto, f.Iva, f.Total, String.Join(" | ", problemas))
        Next
        ' ToTable materializes the sorted view, so the bound table is already ordered
        ' checked-first then by client, and that row order is the order Generar issues in and the
        ' free-plan cap cuts by.
        tabla.DefaultView.Sort = "Facturar DESC, Cliente ASC"
        dgv.DataSource = tabla.DefaultView.ToTable()
        _tabla = CType(dgv.DataSource, DataTable)
        btnGenerar.Enabled = _tabla.Rows.Count > 0
        ActualizarResumen()
        ' Seleccionados here counts the rows left checked by the preview in the table just bound.
        Log("Vista previa: " & _tabla.Rows.Count & " clientes con conceptos, " & Seleccionados.Count & " para facturar." & If(_cfg.Produccion, "  [PRODUCCIÓN]", "  [HOMOLOGACIÓN]"))
    End Sub

    ''' <summary>
    ''' Greys every cell of an unchecked row; it reads the bound row so it follows checkbox changes,
    ''' and skips the header row at index -1.
    ''' </summary>
    Private Sub Formato(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim row = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If row IsNot Nothing AndAlso Not CBool(row("Facturar")) Then e.CellStyle.ForeColor = Color.Gray
    End Sub

    Private Sub Marcar(valor As Boolean)
        If _tabla Is Nothing Then Return
        For Each fila As DataRow In _tabla.Rows
            fila("Facturar") = valor
        Next
        ActualizarResumen()
    End Sub

    ''' <summary>
    ''' Returns rows in _tabla order, which stays the preview's sort even if the user re-sorts the
    ''' grid by a column header.
    ''' </summary>
    Private Function Seleccionados() As List(Of DataRow)
        If _tabla Is Nothing Then Return New List(Of DataRow)
        Return _tabla.Rows.Cast(Of DataRow)().Where(Function(r) CBool(r("Facturar"))).ToList
    End Function

    Private Sub ActualizarResumen()
        Dim sel = Seleccionados()
        ' Invalidate repaints the grid so Formato greys or restores rows whose checkbox just
        ' changed.
        lblResumen.Text = sel.Count & " facturas seleccionadas — Total: " & Ui.Moneda(sel.Sum(Function(r) CDec(r("Total"))))
        dgv.Invalidate()
    End Sub

    ''' <summary>
    ''' Called both directly and from the progress callback, which runs on the UI thread, so the
    ''' text box is always touched from that thread.
    ''' </summary>
    Private Sub Log(texto As String)
        txtLog.AppendText(Date.Now.ToString("HH:mm:ss") & "  " & texto & vbCrLf)
    End Sub

    ''' <summary>
    ''' Returns False on cancel without touching the ByRef flags or the saved settings; on OK it
    ''' sets both flags and tries to remember them as next time's defaults.
    ''' </summary>
    Private Function ConfirmarEmision(cantidad As Integer, total As Decimal, ByRef enviarMails As Boolean, ByRef enviarWhatsapp As Boolean) As Boolean
        Using f As New Form With {.Text = "Emitir facturas", .Font = Ui.FuenteBase, .Icon = Ui.IconoApp, .ClientSize = New Size(620, 320),
                                  .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                  .MaximizeBox = False, .MinimizeBox = False, .BackColor = Color.White}
            Dim lbl As New Label With {.AutoSize = True, .MaximumSize = New Size(570, 0), .Location = New Point(24, 20),
                                       .Font = New Font("Segoe UI", 10.5),
                                       .Text = "Se van a emitir " & cantidad & " facturas en " &
                                               If(_cfg.Produccion, "PRODUCCIÓN (con validez fiscal)", "HOMOLOGACIÓN") &
                                               " por un total de " & Ui.Moneda(total) & "."}
            'Los dos envios se deciden aca, antes de largar, asi el resumen puede ser en vivo durante la emision.
            Dim chkMail As New CheckBox With {.AutoSize = True, .Location = New Point(26, 86), .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
                                              .Text = "Enviar cada factura por mail al cliente a medida que se emite",
                                              .Checked = (_cfg.Obtener("EnviarAlEmitir", "1") = "1")}
            Dim ayMail As New Label With {.AutoSize = True, .MaximumSize = New Size(560, 0), .Location = New Point(46, 114),
                                          .ForeColor = Color.DimGray,
                                          .Text = "Se usa el asunto y el texto de Configuración. Los clientes sin email se saltean; esas facturas las podés mandar después desde Comprobantes emitidos."}
            Dim chkWa As New CheckBox With {.AutoSize = True, .Location = New Point(26, 168), .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
                                            .Text = "Al terminar, enviar por WhatsApp a los clientes con número",
                                            .Checked = (_cfg.Obtener("WhatsappAlEmitir", "0") = "1")}
            Dim ayWa As New Label With {.AutoSize = True, .MaximumSize = New Size(560, 0), .Location = New Point(46, 196),
                                        .ForeColor = Color.DimGray,
                                        .Text = "Se abre el chat de cada cliente con el mensaje escrito y el PDF listo para pegar; vos apretás Enviar."}
            Dim btnOk As New Button With {.Text = "Emitir", .Width = 120, .Height = 34, .DialogResult = DialogResult.OK,
                                          .BackColor = Ui.ColorAcento, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
                                          .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Location = New Point(350, 266)}
            Dim btnCancelar As New Button With {.Text = "Cancelar", .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel,
                                                .Location = New Point(480, 266)}
            f.Controls.AddRange({lbl, chkMail, ayMail, chkWa, ayWa, btnOk, btnCancelar})
            f.AcceptButton = btnOk
            f.CancelButton = btnCancelar
            ' Flags are read before the Using block disposes the dialog and its checkboxes.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return False
            enviarMails = chkMail.Checked
            enviarWhatsapp = chkWa.Checked
        End Using
        'la deja para la proxima
        Try
            ' Saves through a freshly loaded configuration and mirrors the values into _cfg so the
            ' emission uses them; a failure to save is swallowed and emission still goes ahead.
            Dim c = Configuracion.Cargar()
            c.Establecer("EnviarAlEmitir", If(enviarMails, "1", "0"))
            c.Establecer("WhatsappAlEmitir", If(enviarWhatsapp, "1", "0"))
            c.Guardar()
            _cfg.Establecer("EnviarAlEmitir", If(enviarMails, "1", "0"))
            _cfg.Establecer("WhatsappAlEmitir", If(enviarWhatsapp, "1", "0"))
        Catch
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Async button handler: awaits keep the UI responsive, and every early Return leaves nothing
    ''' issued.
    ''' </summary>
    Private Async Sub Generar()
        Dim seleccion = Seleccionados()
        If seleccion.Count = 0 Then Ui.Info("No hay facturas seleccionadas.") : Return
        ' One confirmation covers every selected row already invoiced for its period.
        If seleccion.Any(Function(r) CStr(r("Observación")).Contains("YA FACTURADO")) Then
            If Not Ui.Confirmar("Hay clientes que YA fueron facturados en ese período. ¿Facturarlos otra vez?", "Confirmar") Then Return
        End If
        ' Free-plan checks run off the UI thread under a wait cursor; a non-empty block reason
        ' stops emission and only offers the licence form, otherwise the remaining quota is
        ' fetched.
        If Not Licencia.EsPro Then
            Dim razon As String = ""
            Dim restantes As Integer
            Me.UseWaitCursor = True
            Try
                razon = Await Task.Run(Function() Licencia.MotivoBloqueoFree(_cfg))
                restantes = 0
                ' The quota is queried only when there is no block reason; restantes stays 0
                ' otherwise.
                If razon = "" Then restantes = Await Task.Run(Function() Licencia.Restantes(_cfg))
            Finally
                Me.UseWaitCursor = False
            End Try
            If razon <> "" Then
                If Not Ui.Confirmar(razon & vbCrLf & vbCrLf & "¿Querés ver cómo pasarte a PelbeNia Pro?", "Plan Free") Then Return
                Using f As New FrmLicencia
                    f.ShowDialog(Me)
                    Return
                End Using
            End If
            ' No quota left ends here.
            If restantes <= 0 Then
                If Not Ui.Confirmar("Llegaste al límite del plan Free (" & Licencia.LimiteFree & " comprobantes por mes)." & vbCrLf & vbCrLf & "¿Querés ver cómo pasarte a PelbeNia Pro?", "Plan Free") Then Return
                Using f As New FrmLicencia
                    f.ShowDialog(Me)
                    Return
                End Using
            End If
            If seleccion.Count > restantes Then
                'Más elegidos que cupo: se ofrece tope a lo que quedaba.
                If Not Ui.Confirmar("Plan Free: este mes te quedan " & restantes & " comprobantes y seleccionaste " & seleccion.Count & "." & vbCrLf & vbCrLf &
                                    "Se van a emitir solo los primeros " & restantes & ". ¿Continuar?", "Plan Free") Then Return
                ' Keeps the first rows in table order: with 3 left and 5 selected, the first 3
                ' checked rows in the grid's preview order are issued.
                seleccion = seleccion.Take(restantes).ToList()
            End If
        End If

        ' Computed after any cap, so the confirmation shows the amount that will actually be
        ' issued.
        Dim total = seleccion.Sum(Function(r) CDec(r("Total")))
        Dim enviarMails, enviarWhatsapp As Boolean
        If Not ConfirmarEmision(seleccion.Count, total, enviarMails, enviarWhatsapp) Then Return

        ' Only client ids cross into the background task; each invoice is rebuilt by the service
        ' with this date, not taken from the preview row.
        Dim ids = seleccion.Select(Function(r) CInt(r("ClienteId"))).ToList()
        Dim fechaFactura = dtpFecha.Value.Date
        ' Captured in a local so the background lambda uses the configuration as confirmed,
        ' including the send flags just set.
        Dim cfg = _cfg
        Dim resultados = New List(Of ResultadoFactura)
        Dim cantEnviadas As Integer = 0
        Dim cantSinEnviar As Integer = 0
        ' Created on the UI thread, so each Report runs this callback there; Math.Min keeps the
        ' bar's value from exceeding Maximum.
        Dim progreso As IProgress(Of ResultadoFactura) = New Progress(Of ResultadoFactura)(
            Sub(r)
                barra.Value = Math.Min(barra.Maximum, barra.Value + 1)
                Log(r.Estado.ToUpper().PadRight(10) & r.Cliente & "  " & r.Comprobante & "  " & Ui.Moneda(r.Total) &
                    If(r.Cae <> "", "  CAE " & r.Cae, "") & If(r.Mensaje <> "", "  → " & r.Mensaje, ""))
            End Sub)
        ' Disabling the form blocks grid edits and a second click while issuing; the Finally below
        ' restores it even if the task throws.
        Me.Enabled = False
        Me.UseWaitCursor = True
        barra.Maximum = ids.Count
        barra.Value = 0
        Log("Iniciando emisión de " & ids.Count & " facturas...")

        ' Issues clients one by one: any other exception becomes an Error result and the loop
        ' continues, but LimiteAlcanzadoException records a "Límite" result and stops after
        ' reporting it.
        Dim emitir As Action = Sub()
                                   Dim fac As New FacturacionService(cfg)
                                   For Each cid In ids
                                       Dim r As ResultadoFactura
                                       Dim limite As Boolean = False
                                       Try
                                           r = fac.FacturarCliente(cid, fechaFactura)
                                       Catch ex As LimiteAlcanzadoException
                                           r = New ResultadoFactura With {.ClienteId = cid, .Cliente = "Cliente #" & cid, .Estado = "Límite", .Mensaje = ex.Message}
                                           limite = True
                                       Catch ex As Exception
                                           r = New ResultadoFactura With {.ClienteId = cid, .Cliente = "Cliente #" & cid, .Estado = "Error", .Mensaje = ex.Message}
                                       End Try
                                       ' Mail is attempted only for approved invoices with an id;
                                       ' a mail failure leaves the invoice approved and only
                                       ' changes its message and the unsent count.
                                       If enviarMails AndAlso r.Estado = "Aprobada" AndAlso r.FacturaId > 0 Then
                                           Try
                                               Dim f = FacturasRepo.Obtener(r.FacturaId)
                                               If String.IsNullOrWhiteSpace(f.Email) Then
                                                   r.Mensaje = "Sin email: no se envió por mail"
                                                   cantSinEnviar += 1
                                               Else
                                                   Dim pdf = fac.ObtenerPdf(r.FacturaId)
                                                   ' Per-invoice configuration supplies the subject and
                                                   ' body templates and is passed to EnviarFactura
                                                   ' along with the PDF.
                                                   Dim c = Configuracion.ParaFactura(f)
                                                   MailService.EnviarFactura(c, f.Email, MailService.AplicarPlantilla(c.Obtener("MailAsunto", ""), f, c),
                                                                             MailService.AplicarPlantilla(c.Obtener("MailCuerpo", ""), f, c), pdf)
                                                   ' Marked as mailed only after EnviarFactura returns
                                                   ' without throwing.
                                                   FacturasRepo.MarcarEmailEnviado(r.FacturaId)
                                                   r.Mensaje = "Enviada por mail a " & f.Email
                                                   cantEnviadas += 1
                                               End If
                                           Catch ex As Exception
                                               r.Mensaje = "Aprobada, pero el mail no se pudo enviar: " & ex.Message
                                               cantSinEnviar += 1
                                           End Try
                                       End If
                                       ' Guards the shared list while the task adds to it; it is
                                       ' read only after the await below completes.
                                       SyncLock resultados
                                           resultados.Add(r)
                                       End SyncLock
                                       progreso.Report(r)
                                       ' Exits after reporting, so the limit row still reaches the
                                       ' log and the final summary.
                                       If limite Then Exit For
                                   Next
                               End Sub

        Try
            ' An exception escaping the whole task is shown, and whatever results were collected
            ' before it are still summarized below.
            Await Task.Run(emitir)
        Catch ex As Exception
            Ui.MostrarError(ex)
        Finally
            Me.Enabled = True
            Me.UseWaitCursor = False
        End Try

        ' Every state other than "Aprobada", including Límite and Error, counts as a problem in
        ' the summary.
        Dim aprobadas = resultados.Where(Function(r) r.Estado = "Aprobada").ToList
        Dim conProblemas = resultados.Where(Function(r) r.Estado <> "Aprobada").ToList
        Log("Fin. Aprobadas: " & aprobadas.Count & "  Con problemas: " & conProblemas.Count)
        Dim resumen = "Facturas aprobadas: " & aprobadas.Count & " por " & Ui.Moneda(aprobadas.Sum(Function(x) x.Total))
        If enviarMails Then resumen &= vbCrLf & "Enviadas por mail: " & cantEnviadas & If(cantSinEnviar > 0, "   ·   Sin enviar: " & cantSinEnviar & " (las podés mandar desde Comprobantes emitidos)", "")
        If conProblemas.Count > 0 Then resumen &= vbCrLf & vbCrLf & "Con problemas (" & conProblemas.Count & "):" & vbCrLf & String.Join(vbCrLf, conProblemas.Select(Function(r) "• " & r.Cliente & ": " & r.Mensaje))
        MessageBox.Show(resumen, "Resultado", MessageBoxButtons.OK, If(conProblemas.Count = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))

        Try
            ' Rebuilds the grid so the clients just issued show as already invoiced. A failure
            ' here is shown, and the WhatsApp and list steps still run.
            VistaPrevia()
        Catch ex As Exception
            Ui.MostrarError(ex)
        End Try

        ' Taken before the WhatsApp step: every result with a positive invoice id goes to the
        ' issued-invoice list, whatever its state.
        Dim aMandar = resultados.Where(Function(r) r.FacturaId > 0).Select(Function(r) r.FacturaId).ToList()
        If enviarWhatsapp Then
            Try
                ' Only approved invoices whose client number is non-blank after trimming are
                ' passed to the WhatsApp form; each invoice is loaded again to read that number.
                Dim conNumero = resultados.Where(Function(r) r.Estado = "Aprobada" AndAlso r.FacturaId > 0).Select(Function(r) r.FacturaId) _
                                .Where(Function(id) WhatsappService.NumeroCliente(FacturasRepo.Obtener(id)).Trim() <> "").ToList
                If conNumero.Count = 0 Then
                    Ui.Info("Ninguno de los clientes facturados tiene WhatsApp cargado.")
                Else
                    Using f As New FrmWhatsapp(conNumero)
                        f.ShowDialog(Me)
                    End Using
                End If
            Catch ex As Exception
                Ui.MostrarError(ex)
            End Try
        End If

        ' The issued-invoice list opens only when at least one invoice id came back, letting the
        ' user resend what was just issued.
        If aMandar.Count > 0 Then
            Using f As New FrmFacturas(aMandar)
                f.ShowDialog(Me)
            End Using
        End If
    End Sub

End Class
