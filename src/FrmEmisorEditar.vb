' Dialog that creates or edits one issuer (emisor) and its trade names. The constructor loads the
' record by id, or starts a new one for id 0. It builds a field grid on the left and an editable
' trade-name grid on the right, then copies the record into the controls. BuscarPadron can fill
' the name, address and VAT condition from a registry query. Guardar writes the controls back into
' the same object and saves it, then saves the trade-name rows, stamping each with the issuer's Id
' as it stands after that save.
Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmEmisorEditar

    ''' <summary>
    ''' The single record shown by the form; the constructor reads from it and Guardar mutates it in
    ''' place before saving.
    ''' </summary>
    Private ReadOnly _e As Emisor
    ''' <summary>
    ''' Backs the trade-name grid; Guardar relies on its row states to decide which rows to save.
    ''' </summary>
    Private _tablaFantasia As DataTable

    Public Sub New(emisorId As Integer)
        ' emisorId = 0 crea un CUIT nuevo.
        _e = If(emisorId > 0, EmisoresRepo.Obtener(emisorId), New Emisor)
        ' Only the lookup path can yield Nothing; an unknown id aborts construction.
        If _e Is Nothing Then Throw New Exception("No se encontró el emisor.")

        ' Id = 0 is how the form tells a new issuer from an existing one.
        Text = If(_e.Id = 0, "Agregar CUIT", "Emisor " & Catalogos.FormatearCuit(_e.Cuit))
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(1100, 560)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim grid = Ui.NuevaTabla()
        grid.Dock = DockStyle.Fill
        grid.Padding = New Padding(16, 12, 12, 6)

        Dim filaCuit As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        txtCuit.Width = 150
        filaCuit.Controls.Add(txtCuit)
        filaCuit.Controls.Add(Ui.Boton("Buscar en ARCA", AddressOf BuscarPadron, 0))
        Ui.Fila(grid, "CUIT", filaCuit)
        Ui.Fila(grid, "Razón social", txtRazon)
        Ui.Fila(grid, "Domicilio comercial", txtDom)
        Ui.Fila(grid, "Condición IVA", cboCond)
        Ui.Fila(grid, "Ingresos Brutos", txtIibb)
        Ui.Fila(grid, "Inicio de actividades", txtInicio)
        Ui.Fila(grid, "Logo (opcional)", FilaArchivo(txtLogo, "Imágenes|*.png;*.jpg;*.jpeg;*.bmp"))
        Ui.Fila(grid, "Punto de venta (WS)", numPv)
        Ui.Fila(grid, "Certificado ARCA", rbCertPrincipal)
        Ui.Fila(grid, "", rbCertPropio)
        Ui.Fila(grid, "Archivo .pfx", FilaArchivo(txtCert, "Certificado PFX|*.pfx;*.p12"))
        Ui.Fila(grid, "Contraseña del .pfx", txtClave)
        Dim hintCert As New Label With {
            .AutoSize = True, .MaximumSize = New Size(480, 0),
            .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8.5!),
            .Text = "Para generar el certificado de este CUIT, guardá y usá ""Asistente ARCA para este CUIT"". " &
            "Si usás el certificado del principal, en ARCA el titular de este CUIT tiene que delegar los servicios " &
            "de Facturación Electrónica y Constancia de Inscripción al alias del principal."}
        Ui.Fila(grid, "", hintCert)
        ' One handler covers both radio buttons because it runs whenever rbCertPropio changes in
        ' either direction.
        AddHandler rbCertPropio.CheckedChanged, Sub() HabilitarCert()

        ' Nombres de fantasia (grilla editable a la derecha)
        Dim panelFantasia As New Panel With {.Dock = DockStyle.Right, .Width = 470,
            .Padding = New Padding(10, 12, 16, 6)}
        Dim titFantasia As New Label With {.Dock = DockStyle.Top, .Height = 26,
            .Text = "Nombres de fantasía", .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold),
            .ForeColor = Ui.ColorAcento}
        Dim hintFantasia As New Label With {.Dock = DockStyle.Top, .Height = 64,
            .ForeColor = Color.DimGray,
            .Text = "Si con este CUIT tenés varias actividades, cargá un " &
                "nombre por cada una. Es el nombre que aparece arriba en la " &
                "factura y como remitente del mail. Opcional: un email para " &
                "las respuestas y un logo propio."}
        Ui.ConfigurarGrilla(dgvFantasia, False)
        dgvFantasia.AllowUserToAddRows = True
        dgvFantasia.SelectionMode = DataGridViewSelectionMode.CellSelect
        panelFantasia.Controls.Add(dgvFantasia)
        panelFantasia.Controls.Add(hintFantasia)
        panelFantasia.Controls.Add(titFantasia)

        Dim btnGuardar = Ui.Boton("Guardar", AddressOf Guardar, 120)
        btnGuardar.BackColor = Ui.ColorAcento
        btnGuardar.ForeColor = Color.White
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Width = 110, .Height = 32,
            .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        CancelButton = btnCancelar

        Controls.Add(grid)
        Controls.Add(panelFantasia)
        Controls.Add(Ui.PanelBotones(btnCancelar, btnGuardar))

        ' A stored CUIT of 0 (new issuer) shows as an empty box rather than "0".
        txtCuit.Text = If(_e.Cuit = 0, "", _e.Cuit.ToString())
        txtRazon.Text = _e.RazonSocial
        txtDom.Text = _e.Domicilio
        Ui.SeleccionarCombo(cboCond, _e.CondicionIva)
        txtIibb.Text = _e.IngresosBrutos
        txtInicio.Text = _e.InicioActividades
        txtLogo.Text = _e.LogoPath
        ' The stored point of sale is clamped into 1..99998, so a new record with 0 shows 1.
        numPv.Value = Math.Max(1, Math.Min(99998, _e.PuntoVenta))
        ' El principal usa SOLO su certificado propio: no aplica a el lo de
        ' "delegaron los servicios al alias del principal".
        Dim principal = EmisoresRepo.Principal()
        ' The issuer counts as principal if it is flagged so, if no principal exists yet, or if it
        ' is the principal itself.
        Dim esPrincipal As Boolean = (_e.Principal OrElse principal Is Nothing OrElse principal.Id = _e.Id)
        ' A saved certificate path always selects the own-certificate option; with no path, only
        ' the principal defaults to it. A non-principal with an empty path opens on the
        ' principal's certificate.
        rbCertPropio.Checked = If(_e.CertificadoPath <> "", True, esPrincipal)
        rbCertPrincipal.Checked = Not rbCertPropio.Checked
        ' The principal cannot choose to use the principal's certificate.
        rbCertPrincipal.Enabled = Not esPrincipal
        txtCert.Text = _e.CertificadoPath
        txtClave.Text = _e.CertificadoPassword
        ' Called directly because CheckedChanged does not fire when the value set equals the
        ' current one.
        HabilitarCert()
        CargarFantasias()
    End Sub

    Private Function FilaArchivo(tb As TextBox, filtro As String) As Control
        Dim fila As New Panel With {.Height = 26}
        Dim btn As New Button With {.Text = "...", .Width = 34, .Dock = DockStyle.Right}
        tb.Dock = DockStyle.Fill
        fila.Controls.Add(tb)
        fila.Controls.Add(btn)
        AddHandler btn.Click, Sub()
                                  Using ofd As New OpenFileDialog With {.Filter = filtro & "|Todos|*.*"}
                                      If ofd.ShowDialog(Me) = DialogResult.OK Then tb.Text = ofd.FileName
                                  End Using
                              End Sub
        Return fila
    End Function

    Private Sub HabilitarCert()
        ' txtCert's parent is the row panel from FilaArchivo, so this enables or disables the
        ' browse button together with the box.
        txtCert.Parent.Enabled = rbCertPropio.Checked
        txtClave.Enabled = rbCertPropio.Checked
    End Sub

    Private Sub CargarFantasias()
        _tablaFantasia = New DataTable
        _tablaFantasia.Columns.Add("Id", GetType(Integer))
        _tablaFantasia.Columns.Add("Nombre de fantasía", GetType(String))
        _tablaFantasia.Columns.Add("Email para respuestas", GetType(String))
        _tablaFantasia.Columns.Add("Logo (ruta)", GetType(String))
        _tablaFantasia.Columns.Add("Activo", GetType(Boolean))
        ' Rows the user adds in the grid start out active.
        _tablaFantasia.Columns("Activo").DefaultValue = True
        If _e.Id > 0 Then
            For Each nf In EmisoresRepo.Fantasias(_e.Id, False)
                _tablaFantasia.Rows.Add(nf.Id, nf.Nombre, nf.EmailRespuesta, nf.LogoPath, nf.Activo)
            Next
        End If
        ' Marks loaded rows Unchanged, so Guardar sees only user edits as Modified and new rows as
        ' Added.
        _tablaFantasia.AcceptChanges()
        dgvFantasia.DataSource = _tablaFantasia
        dgvFantasia.Columns("Id").Visible = False
        dgvFantasia.Columns("Nombre de fantasía").FillWeight = 150
        dgvFantasia.Columns("Activo").FillWeight = 45
    End Sub

    Private Sub BuscarPadron()
        Dim cuit As Long
        ' Dashes are stripped before parsing, so the formatted form is accepted. Bad input throws
        ' instead of showing a message.
        If Not Long.TryParse(txtCuit.Text.Replace("-", "").Trim(), cuit) OrElse Not Catalogos.CuitValido(cuit) Then
            Throw New Exception("Ingresá un CUIT válido.")
        End If
        Cursor = Cursors.WaitCursor
        Try
            Dim dp = New Padron(Configuracion.Cargar()).Consultar(cuit)
            txtRazon.Text = dp.RazonSocial
            txtDom.Text = dp.Domicilio & If(dp.Localidad <> "", " - " & dp.Localidad, "")
            ' Only these three codes are mapped; any other value leaves the combo as it was.
            Select Case dp.CondicionIva
                Case 1 : Ui.SeleccionarCombo(cboCond, "RI")
                Case 4 : Ui.SeleccionarCombo(cboCond, "EXENTO")
                Case 6 : Ui.SeleccionarCombo(cboCond, "MONO")
            End Select
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Guardar()
        ' Commits the cell being edited and its row, so its value reaches the bound table before rows
        ' are read.
        dgvFantasia.EndEdit()
        dgvFantasia.BindingContext(_tablaFantasia).EndCurrentEdit()
        Dim cuit As Long
        ' If parsing fails, cuit stays 0 and that value is assigned.
        Long.TryParse(txtCuit.Text.Replace("-", "").Trim(), cuit)
        _e.Cuit = cuit
        _e.RazonSocial = txtRazon.Text.Trim()
        _e.Domicilio = txtDom.Text.Trim()
        _e.CondicionIva = CStr(Ui.ValorCombo(cboCond))
        _e.IngresosBrutos = txtIibb.Text.Trim()
        _e.InicioActividades = txtInicio.Text.Trim()
        _e.LogoPath = txtLogo.Text.Trim()
        _e.PuntoVenta = CInt(numPv.Value)
        ' Saving from this dialog always marks the issuer active.
        _e.Activo = True
        If rbCertPropio.Checked Then
            _e.CertificadoPath = txtCert.Text.Trim()
            _e.CertificadoPassword = txtClave.Text
        Else
            _e.CertificadoPath = ""
            _e.CertificadoPassword = ""
        End If
        EmisoresRepo.Guardar(_e)
        ' Unchanged and Deleted rows are skipped, so removing a row in the grid deletes nothing in
        ' storage.
        For Each dr As DataRow In _tablaFantasia.Rows
            If dr.RowState = DataRowState.Added OrElse dr.RowState = DataRowState.Modified Then
                Dim nom As String = If(IsDBNull(dr("Nombre de fantasía")), "", CStr(dr("Nombre de fantasía"))).Trim()
                ' Rows whose name is blank are not saved, even if their other cells were edited.
                If nom = "" Then Continue For
                EmisoresRepo.GuardarFantasia(New NombreFantasia With {
                    .Id = If(IsDBNull(dr("Id")), 0, CInt(dr("Id"))),
                    .EmisorId = _e.Id, .Nombre = nom,
                    .EmailRespuesta = If(IsDBNull(dr("Email para respuestas")), "", CStr(dr("Email para respuestas"))).Trim(),
                    .LogoPath = If(IsDBNull(dr("Logo (ruta)")), "", CStr(dr("Logo (ruta)"))).Trim(),
                    .Activo = If(IsDBNull(dr("Activo")), True, CBool(dr("Activo")))})
            End If
        Next
        ' Setting OK before Close lets the caller tell a save apart from Cancel.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
