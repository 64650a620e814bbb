Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
''' <summary>
''' Shared helpers for the app's Windows Forms screens, gathered in one module. They cover app
''' identity and embedded images, es-AR money formatting, message boxes, and builders for grids,
''' buttons, panels, two-column form tables and option combos. Grids set up by ConfigurarGrilla
''' re-run FormatearColumnas after each data binding, which hides the Id column while leaving it
''' readable by IdSeleccionado and SeleccionarId. Button clicks route any exception to MostrarError.
''' Combo, SeleccionarCombo and ValorCombo all work on Opcion items through their Valor.
''' </summary>
Public Module Ui

    Public Const NombreApp As String = "PelbeNia"
    Public Const Subtitulo As String = "Software para facturación electrónica"
    Public Const Autor As String = "Autor Ejemplo"
    Public Const SitioAutor As String = "https://www.sitio-autor.example"

    Public ReadOnly Property Version As String
        Get
            Return "01112026"
        End Get
    End Property

    ' Ícono del ejecutable (PelbeNia.ico), sacado de los recursos incrustados.
    Private _icono As Icon
    Public ReadOnly Property IconoApp As Icon
        Get
            ' The icon is read from the embedded resource only on first access and cached in
            ' _icono, so every later call returns the same Icon instance.
            If _icono Is Nothing Then
                Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream("Recursos.PelbeNia.ico")
                    _icono = New Icon(s)
                End Using
            End If
            Return _icono
        End Get
    End Property

    ' Carga el logo PNG de los recursos incrustados.
    Public Function LogoApp() As Image
        Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream("Recursos.logo.png")
            ' Image.FromStream needs its stream open for the image's lifetime, so the image is
            ' copied into a new Bitmap before both Usings dispose. Each call returns a fresh
            ' Bitmap owned by the caller.
            Using img = Image.FromStream(s)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The es-AR culture uses a dot for thousands and a comma for decimals.
    ''' </summary>
    Private ReadOnly AR As CultureInfo = New CultureInfo("es-AR")

    Public ReadOnly FuenteBase As Font = New Font("Segoe UI", 9.5F)
    Public ReadOnly ColorAcento As Color = Color.FromArgb(0, 92, 151)

    ' Formato moneda al modo argentino ($ 1.234,56)
    Public Function Moneda(v As Decimal) As String
        ' For example, 1234.5 gives "$ 1.234,50", and -3 gives "$ -3,00".
        Return "$ " & v.ToString("N2", AR)
    End Function

    Public Sub MostrarError(ex As Exception)
        Dim msg As String = ex.Message
        Dim inner As Exception = ex.InnerException
        ' Walks the whole InnerException chain. Each message goes on a new line after an arrow,
        ' unless its text already appears in what has been gathered, so repeated wrapper messages
        ' show once.
        While inner IsNot Nothing
            If Not msg.Contains(inner.Message) Then msg &= vbCrLf & "→ " & inner.Message
            inner = inner.InnerException
        End While
        MessageBox.Show(msg, "Error", MessageBoxButtons.OK, MessageBoxIcon.[Error])
    End Sub

    Public Function Confirmar(texto As String, Optional titulo As String = "Confirmar") As Boolean
        ' Returns True only for Yes; closing the box any other way counts as No.
        Return MessageBox.Show(texto, titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    Public Sub Info(texto As String)
        MessageBox.Show(texto, NombreApp, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' ---------- Helpers de grillas ----------
    Public Sub ConfigurarGrilla(dgv As DataGridView, Optional soloLectura As Boolean = True)
        dgv.ReadOnly = soloLectura
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.Dock = DockStyle.Fill
        ' Encabezado y filas
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(232, 238, 245)
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        dgv.ColumnHeadersHeight = 30
        dgv.RowTemplate.Height = 26
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(246, 249, 252)
        ' Generated columns exist only after binding, so formatting is re-applied on every
        ' DataBindingComplete. Each call to ConfigurarGrilla on the same grid adds one more
        ' handler.
        AddHandler dgv.DataBindingComplete, Sub(s As Object, e As DataGridViewBindingCompleteEventArgs) FormatearColumnas(dgv)
    End Sub

    ' Ocultar IDs y darles formato a moneda/fecha
    Public Sub FormatearColumnas(dgv As DataGridView)
        For Each c As DataGridViewColumn In dgv.Columns
            ' The match is by exact column name. Hidden columns stay in the grid, so their cell
            ' values remain readable.
            If c.Name = "Id" OrElse c.Name = "ClienteId" Then c.Visible = False
            ' The choice depends only on the column's ValueType; columns of any other type keep
            ' their default style.
            If c.ValueType Is GetType(Decimal) Then
                c.DefaultCellStyle.Format = "N2"
                c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            ElseIf c.ValueType Is GetType(DateTime) Then
                c.DefaultCellStyle.Format = "dd/MM/yyyy"
            End If
        Next
    End Sub

    Public Function IdSeleccionado(dgv As DataGridView) As Integer
        ' 0 means "no row selected". Otherwise the row's Id cell is converted with CInt.
        If dgv.CurrentRow Is Nothing Then Return 0
        Return CInt(dgv.CurrentRow.Cells("Id").Value)
    End Function

    Public Sub SeleccionarId(dgv As DataGridView, id As Integer)
        For Each r As DataGridViewRow In dgv.Rows
            If CInt(r.Cells("Id").Value) = id Then
                ' A DataGridView refuses a hidden cell as CurrentCell, so the first visible cell
                ' is used instead of the hidden Id. If no row matches, the selection is left as it
                ' was.
                dgv.CurrentCell = r.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                Exit Sub
            End If
        Next
    End Sub

    ' ---------- Helpers de controles ----------
    Public Function Boton(texto As String, accion As Action, Optional ancho As Integer = 0) As Button
        ' With ancho 0 the button sizes itself to its text; any positive ancho fixes the width
        ' instead.
        Dim b As New Button() With {
            .Text = texto,
            .Height = 32,
            .AutoSize = (ancho = 0),
            .Margin = New Padding(4)
        }
        If ancho > 0 Then b.Width = ancho
        ' Exceptions from the action are caught here and shown through MostrarError, so they don't
        ' escape the Click event.
        AddHandler b.Click, Sub(s As Object, e As EventArgs)
                                Try
                                    accion()
                                Catch ex As Exception
                                    MostrarError(ex)
                                End Try
                            End Sub
        Return b
    End Function

    Public Function BarraHerramientas() As FlowLayoutPanel
        ' Returns an empty top strip that doesn't wrap; callers add their own controls.
        Dim p As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 44,
            .Padding = New Padding(4),
            .WrapContents = False
        }
        Return p
    End Function

    Public Function PanelBotones(ParamArray botones() As Control) As FlowLayoutPanel
        ' RightToLeft flow puts the first control passed at the far right.
        Dim p As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 50,
            .Padding = New Padding(8)
        }
        p.Controls.AddRange(botones)
        Return p
    End Function

    Public Function Etiqueta(texto As String) As Label
        Return New Label() With {
            .Text = texto,
            .AutoSize = True,
            .Margin = New Padding(6, 10, 3, 3)
        }
    End Function

    ' ---- Grilla para formularios: 2 columnas (etiqueta | control) ----
    Public Function NuevaTabla() As TableLayoutPanel
        Dim t As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(12),
            .AutoScroll = True
        }
        ' Column 0 fits its widest label, and column 1 takes all remaining width.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Return t
    End Function

    ' Agrega una fila etiqueta + control y devuelve el control.
    Public Function Fila(tlp As TableLayoutPanel, etiquetaTexto As String, ctl As Control) As Control
        ' The new row's index is RowCount before the increment. Each call appends exactly one
        ' auto-sized row, with the label in column 0 and ctl in column 1.
        Dim r As Integer = tlp.RowCount
        tlp.RowCount += 1
        tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim lbl As New Label() With {
            .Text = etiquetaTexto,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(3, 7, 12, 3)
        }
        tlp.Controls.Add(lbl, 0, r)
        ' Anchoring both left and right stretches the control across the whole second column.
        ctl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ctl.Margin = New Padding(3, 4, 3, 4)
        tlp.Controls.Add(ctl, 1, r)
        Return ctl
    End Function

    Public Function Combo(opciones As IEnumerable(Of Opcion)) As ComboBox
        Dim cb As New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        For Each o In opciones
            cb.Items.Add(o)
        Next
        ' The first option is preselected whenever there is one, so a filled list never starts
        ' unselected.
        If cb.Items.Count > 0 Then cb.SelectedIndex = 0
        Return cb
    End Function

    Public Sub SeleccionarCombo(cb As ComboBox, valor As Object)
        For i As Integer = 0 To cb.Items.Count - 1
            Dim o As Opcion = TryCast(cb.Items(i), Opcion)
            ' Object.Equals compares boxed values by value. Items that aren't Opcion are skipped,
            ' and with no match the selection stays as it was.
            If o IsNot Nothing AndAlso Object.Equals(o.Valor, valor) Then
                cb.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    Public Function ValorCombo(cb As ComboBox) As Object
        Dim o As Opcion = TryCast(cb.SelectedItem, Opcion)
        ' Gives Nothing when nothing is selected or the selected item isn't an Opcion.
        Return If(o IsNot Nothing, o.Valor, Nothing)
    End Function

End Module
