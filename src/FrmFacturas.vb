''' <summary>
''' Shows issued invoices in a grid and runs actions on the selected rows: open, save or copy their
''' PDFs, send them by mail or WhatsApp, issue a credit note or view payments. Built with a list of
''' ids, the form shows only that batch and hides the filter bar; without one it filters by date
''' range, issuer and text. Cargar rebinds the grid from FacturasRepo using the current filters and
''' that id list, and actions that change an invoice call it again so the grid shows the new state.
''' Each PDF path comes from a new FacturacionService. FrmEnviarMail is the single-invoice mail
''' dialog: it prefills the message from the invoice's own configuration, sends it, marks the
''' invoice as mailed and closes with OK.
''' </summary>
Public Class FrmFacturas
    Inherits Form

    ''' <summary>
    ''' When not Nothing, the listing is limited to these ids. The caller's list is held by
    ''' reference, so NotaCredito's additions also change the caller's list.
    ''' </summary>
    Private ReadOnly _ids As List(Of Integer)
    Private ReadOnly dgv As New DataGridView
    ' Negrita de la columna Estado: se crea una vez, no en cada celda que se formatea.
    Private _negrita As Font
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Private ReadOnly txtBuscar As New TextBox With {.Width = 180}
    ''' <summary>
    ''' With two or fewer entries this combo is left off the bar, but Cargar still reads its value.
    ''' </summary>
    Private ReadOnly cbEmisor As ComboBox = Ui.Combo(EmisoresRepo.Opciones(True))

    Public Sub New(Optional ids As List(Of Integer) = Nothing)
        _ids = ids
        Me.Text = If(ids Is Nothing, "Comprobantes emitidos", "Facturas recién emitidas")
        Me.Font = Ui.FuenteBase
        Me.Icon = Ui.IconoApp
        Me.Size = New Size(1200, 680)
        Me.StartPosition = FormStartPosition.CenterParent
        ' The start date defaults to the first day of the month two months back, e.g. any day in
        ' May gives 1 March.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-2)

        Dim barra = Ui.BarraHerramientas()
        ' Cuando se muestran solo las facturas del lote recién emitido, el filtro sobra.
        If ids Is Nothing Then
            barra.Controls.Add(Ui.Etiqueta("Desde:"))
            barra.Controls.Add(dtpDesde)
            barra.Controls.Add(Ui.Etiqueta("Hasta:"))
            barra.Controls.Add(dtpHasta)
            If cbEmisor.Items.Count > 2 Then
                cbEmisor.Width = 260
                barra.Controls.Add(Ui.Etiqueta("CUIT:"))
                barra.Controls.Add(cbEmisor)
            End If
            barra.Controls.Add(Ui.Etiqueta("Cliente / CAE:"))
            barra.Controls.Add(txtBuscar)
            barra.Controls.Add(Ui.Boton("Buscar", AddressOf Cargar, 0))
        Else
            barra.Controls.Add(Ui.Etiqueta("Estas son las facturas recién emitidas. Podés abrirlas, guardarlas o enviarlas por mail o WhatsApp (seleccioná varias con Ctrl/Shift)."))
        End If

        Dim acciones = Ui.BarraHerramientas()
        acciones.Dock = DockStyle.Bottom
        acciones.Height = 50
        acciones.Controls.Add(Ui.Boton("Ver PDF", AddressOf VerPdf, 0))
        acciones.Controls.Add(Ui.Boton("Guardar PDF como...", AddressOf GuardarPdf, 0))
        acciones.Controls.Add(Ui.Boton("Enviar por mail...", AddressOf EnviarUno, 0))
        acciones.Controls.Add(Ui.Boton("Enviar seleccionadas por mail", AddressOf EnviarSeleccionadas, 0))
        Dim btnWsp = Ui.Boton("WhatsApp...", AddressOf EnviarWhatsapp, 0)
        btnWsp.BackColor = Color.FromArgb(37, 211, 102)
        btnWsp.ForeColor = Color.White
        acciones.Controls.Add(btnWsp)
        acciones.Controls.Add(Ui.Boton("Nota de crédito...", AddressOf NotaCredito, 0))
        If Configuracion.Cargar.UsarCobranzas Then acciones.Controls.Add(Ui.Boton("Cobros y recibos...", AddressOf VerCobros, 0))
        acciones.Controls.Add(Ui.Boton("Copiar seleccionadas a carpeta...", AddressOf CopiarACarpeta, 0))

        Ui.ConfigurarGrilla(dgv, True)
        ' Multiple selection lets IdsSeleccionados collect several rows for the batch actions.
        dgv.MultiSelect = True
        AddHandler dgv.CellDoubleClick, Sub(s, e)
                                            ' A negative row index is the header row, so
                                            ' double-clicking it does nothing.
                                            If e.RowIndex >= 0 Then
                                                ' Errors are caught here so a failure to open the
                                                ' PDF is shown to the user instead of escaping the
                                                ' event handler.
                                                Try
                                                    VerPdf()
                                                Catch ex As Exception
                                                    Ui.MostrarError(ex)
                                                End Try
                                            End If
                                        End Sub
        AddHandler dgv.CellFormatting, AddressOf Formato

        Controls.Add(dgv)
        Controls.Add(acciones)
        Controls.Add(barra)
        ' BringToFront puts the grid first in z-order, which for docked controls means it is laid
        ' out after the two bars.
        dgv.BringToFront()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The first load runs here rather than in the constructor, so the grid is bound once the
        ' form is loading.
        Cargar()
    End Sub

    Private Sub Cargar()
        ' A combo with no value selected is sent as issuer 0.
        dgv.DataSource = FacturasRepo.ListarTabla(dtpDesde.Value, dtpHasta.Value, txtBuscar.Text, _ids, CInt(If(Ui.ValorCombo(cbEmisor), 0)))
        ' Column weights are set after binding because the columns come from the returned table.
        ' The Contains checks cover tables that lack a column.
        If dgv.Columns.Contains("Mensaje") Then dgv.Columns("Mensaje").FillWeight = 200
        If dgv.Columns.Contains("Cliente") Then dgv.Columns("Cliente").FillWeight = 160
        If dgv.Columns.Contains("Comprobante") Then dgv.Columns("Comprobante").FillWeight = 140
    End Sub

    Private Sub Formato(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex >= 0 AndAlso dgv.Columns(e.ColumnIndex).Name = "Estado" Then
            ' Any text other than "Aprobada" or "Pendiente", including an empty value, is shown in
            ' red.
            Select Case CStr(e.Value)
                Case "Aprobada" : e.CellStyle.ForeColor = Color.DarkGreen
                Case "Pendiente" : e.CellStyle.ForeColor = Color.DarkOrange
                Case Else : e.CellStyle.ForeColor = Color.DarkRed
            End Select
            ' The bold font is built lazily from the grid's font the first time an Estado cell is
            ' formatted.
            If _negrita Is Nothing Then _negrita = New Font(dgv.Font, FontStyle.Bold)
            e.CellStyle.Font = _negrita
        End If
    End Sub

    ' Ids de las filas seleccionadas.
    Private Function IdsSeleccionados() As List(Of Integer)
        Dim ids = dgv.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(r.Cells("Id").Value)).ToList()
        ' With no full rows selected, the current row is used, so a single clicked cell still
        ' counts as a selection.
        If ids.Count = 0 AndAlso dgv.CurrentRow IsNot Nothing Then ids.Add(CInt(dgv.CurrentRow.Cells("Id").Value))
        ' Callers iterate in this reversed order, so it sets the order in which PDFs are copied
        ' and mails are sent.
        ids.Reverse()
        Return ids
    End Function

    Private Function Servicio() As FacturacionService
        ' A new service is built from Configuracion.Cargar() on every call rather than kept in a
        ' field.
        Return New FacturacionService(Configuracion.Cargar())
    End Function

    Private Sub VerPdf()
        Dim id = Ui.IdSeleccionado(dgv)
        ' An id of 0 means no row is selected.
        If id = 0 Then Exit Sub
        Process.Start(Servicio().ObtenerPdf(id))
    End Sub

    Private Sub GuardarPdf()
        Dim id = Ui.IdSeleccionado(dgv)
        If id = 0 Then Exit Sub
        Dim rutaPdf = Servicio().ObtenerPdf(id)
        ' The suggested name is the stored PDF's own file name.
        Using dlg As New SaveFileDialog With {.Filter = "PDF|*.pdf", .FileName = IO.Path.GetFileName(rutaPdf)}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Overwrite is allowed because SaveFileDialog already asks before replacing an
                ' existing file.
                IO.File.Copy(rutaPdf, dlg.FileName, True)
                Ui.Info("Guardado en " & dlg.FileName)
            End If
        End Using
    End Sub

    ' Copia a una carpeta elegida los PDF de las filas seleccionadas.
    Private Sub CopiarACarpeta()
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then Exit Sub
        Using dlg As New FolderBrowserDialog With {.Description = "Carpeta destino de los PDF"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim srv = Servicio()
            Dim copiados = 0
            For Each id In ids
                Try
                    Dim rutaPdf = srv.ObtenerPdf(id)
                    ' PDFs with the same file name overwrite each other in the target folder.
                    IO.File.Copy(rutaPdf, IO.Path.Combine(dlg.SelectedPath, IO.Path.GetFileName(rutaPdf)), True)
                    copiados += 1
                Catch
                    ' seguir con el resto
                End Try
            Next
            Ui.Info(copiados & " PDF copiados.")
        End Using
    End Sub

    Private Sub NotaCredito()
        Dim id = Ui.IdSeleccionado(dgv)
        If id = 0 Then Exit Sub
        Using frm As New FrmNotaCredito(id)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' La nota de crédito queda listada junto con las facturas recién emitidas
            If _ids IsNot Nothing AndAlso Not _ids.Contains(frm.NotaCreditoId) Then _ids.Add(frm.NotaCreditoId)
            Cargar()
            Ui.SeleccionarId(dgv, frm.NotaCreditoId)
            If Ui.Confirmar("¿Enviar la nota de crédito por mail al cliente?", "Confirmar") Then
                Dim rutaPdf = Servicio().ObtenerPdf(frm.NotaCreditoId)
                Using m As New FrmEnviarMail(FacturasRepo.Obtener(frm.NotaCreditoId), rutaPdf)
                    m.ShowDialog(Me)
                End Using
                ' The grid is reloaded again after the mail dialog so the sent state is refreshed.
                Cargar()
            End If
        End Using
    End Sub

    Private Sub VerCobros()
        Dim id = Ui.IdSeleccionado(dgv)
        If id = 0 Then Exit Sub
        Using frm As New FrmCobrosFactura(id)
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub EnviarUno()
        Dim id = Ui.IdSeleccionado(dgv)
        If id = 0 Then Exit Sub
        Dim rutaPdf = Servicio().ObtenerPdf(id)
        Using frm As New FrmEnviarMail(FacturasRepo.Obtener(id), rutaPdf)
            ' FrmEnviarMail returns OK only after sending and marking the invoice, so a cancelled
            ' dialog skips the reload.
            If frm.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    Private Sub EnviarWhatsapp()
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then Exit Sub
        Using frm As New FrmWhatsapp(ids)
            frm.ShowDialog(Me)
        End Using
        ' The grid is reloaded whatever the WhatsApp dialog returned.
        Cargar()
    End Sub

    Private Sub EnviarSeleccionadas()
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then Exit Sub
        If Not Ui.Confirmar("¿Enviar " & ids.Count & " factura(s) por mail a cada cliente, usando el asunto y texto de la configuración?", "Confirmar") Then Exit Sub
        Dim cfg = Configuracion.Cargar
        Dim srv As New FacturacionService(cfg)
        Dim enviados = 0
        Dim fallidos As New List(Of String)
        Me.Cursor = Cursors.WaitCursor
        Try
            For Each id In ids
                ' Obtener sits outside the inner Try, so if it throws, the loop stops, the Finally
                ' restores the cursor and no summary is shown.
                Dim factura = FacturasRepo.Obtener(id)
                Try
                    Dim rutaPdf = srv.ObtenerPdf(id)
                    ' Each invoice uses its own configuration for the SMTP settings and for the
                    ' subject and body templates, and goes to the invoice's stored email.
                    Dim cfgF = Configuracion.ParaFactura(factura)
                    MailService.EnviarFactura(cfgF, factura.Email,
                                              MailService.AplicarPlantilla(cfgF.Obtener("MailAsunto", ""), factura, cfgF),
                                              MailService.AplicarPlantilla(cfgF.Obtener("MailCuerpo", ""), factura, cfgF), rutaPdf)
                    ' An invoice is marked as mailed only after its send succeeds.
                    FacturasRepo.MarcarEmailEnviado(id)
                    enviados += 1
                Catch ex As Exception
                    ' A failure is recorded with the client's name and the loop goes on to the
                    ' next invoice.
                    fallidos.Add(factura.RazonSocial & ": " & ex.Message)
                End Try
            Next
        Finally
            Me.Cursor = Cursors.Default
        End Try
        Cargar()
        Dim resumen = "Mails enviados: " & enviados
        ' For example, 3 sent and 1 failed gives "Mails enviados: 3" followed by the failed client
        ' and its error message, shown with a warning icon.
        If fallidos.Count > 0 Then resumen &= vbCrLf & vbCrLf & "No enviados:" & vbCrLf & String.Join(vbCrLf, fallidos)
        MessageBox.Show(resumen, "Envío de mails", MessageBoxButtons.OK, If(fallidos.Count = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

End Class


Public Class FrmEnviarMail
    Inherits Form

    Private ReadOnly _f As Factura
    Private ReadOnly _ruta As String
    Private ReadOnly _cfg As Configuracion
    Private ReadOnly txtPara As New TextBox
    Private ReadOnly txtAsunto As New TextBox
    Private ReadOnly txtCuerpo As New TextBox With {.Multiline = True, .Height = 200, .ScrollBars = ScrollBars.Vertical}

    Public Sub New(f As Factura, rutaPdf As String)
        _f = f
        _ruta = rutaPdf
        ' The per-invoice configuration is used both to build the prefilled text and to send the
        ' mail.
        _cfg = Configuracion.ParaFactura(f)
        Me.Text = "Enviar " & Catalogos.NombreComprobante(f.TipoCbte) & " " & f.NumeroFormateado
        Me.Font = Ui.FuenteBase
        Me.Icon = Ui.IconoApp
        Me.ClientSize = New Size(620, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Dim tabla = Ui.NuevaTabla()
        Ui.Fila(tabla, "Para", txtPara)
        Ui.Fila(tabla, "Asunto", txtAsunto)
        Ui.Fila(tabla, "Mensaje", txtCuerpo)
        Ui.Fila(tabla, "Adjunto", New Label With {.Text = IO.Path.GetFileName(rutaPdf), .AutoSize = True})

        Dim btnEnviar = Ui.Boton("Enviar", AddressOf Enviar, 110)
        ' This button's DialogResult closes the dialog without sending, and CancelButton maps Esc
        ' to it.
        Dim btnCan As New Button With {.Text = "Cancelar", .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel}
        Controls.Add(tabla)
        Controls.Add(Ui.PanelBotones(btnCan, btnEnviar))
        CancelButton = btnCan

        Dim cli = ClientesRepo.Obtener(f.ClienteId)
        ' The client's current email is preferred, and the invoice's stored email is used when the
        ' client is missing or has none.
        txtPara.Text = If(cli IsNot Nothing AndAlso cli.Email <> "", cli.Email, f.Email)
        ' Subject and body are prefilled from the templates and can be edited before sending.
        txtAsunto.Text = MailService.AplicarPlantilla(_cfg.Obtener("MailAsunto", ""), f, _cfg)
        txtCuerpo.Text = MailService.AplicarPlantilla(_cfg.Obtener("MailCuerpo", ""), f, _cfg)
    End Sub

    Private Sub Enviar()
        Me.Cursor = Cursors.WaitCursor
        Try
            ' If sending throws, the cursor is restored and the exception leaves Enviar before the
            ' invoice is marked, so the dialog stays open.
            MailService.EnviarFactura(_cfg, txtPara.Text, txtAsunto.Text, txtCuerpo.Text, _ruta)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        FacturasRepo.MarcarEmailEnviado(_f.Id)
        Ui.Info("Mail enviado a " & txtPara.Text)
        ' Setting OK tells FrmFacturas.EnviarUno to reload the grid.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
