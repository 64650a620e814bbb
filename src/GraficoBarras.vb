' A Windows Forms control that draws a vertical bar chart of money amounts, optionally pairing
' each bar with a comparison bar, and shows a tooltip when the pointer is over a bar. Data arrives
' through Cargar or the properties. OnPaint works out a rounded scale, then draws the title,
' legend, gridlines with short currency labels, bars and category labels. It also records a hover
' rectangle for each bar in _zonas, which the mouse handlers read, so tooltips always match the
' last paint. Etiquetas needs at least as many entries as Valores, because each bar indexes it.
Imports System.Drawing.Drawing2D

Public Class GraficoBarras
    Inherits Control

    ''' <summary>
    ''' Fixed Argentine Spanish culture, so every number label uses the same separators whatever the
    ''' machine's culture is.
    ''' </summary>
    Private Shared ReadOnly AR As Globalization.CultureInfo = New Globalization.CultureInfo("es-AR")
    Private Shared ReadOnly ColBarra As Color = Color.FromArgb(21, 101, 216)
    Private Shared ReadOnly ColBarraSuave As Color = Color.FromArgb(120, 165, 232)
    Private Shared ReadOnly ColComp As Color = Color.FromArgb(214, 222, 233)
    Private Shared ReadOnly ColTexto As Color = Color.FromArgb(70, 80, 95)
    Private Shared ReadOnly ColGrilla As Color = Color.FromArgb(234, 238, 244)

    Public Property Titulo As String = ""
    Public Property Etiquetas() As String() = {}
    Public Property Valores() As Decimal() = {}
    Public Property Comparacion() As Decimal() = Nothing
    Public Property NombreSerie As String = ""
    Public Property NombreComparacion As String = ""
    ''' <summary>
    ''' Index of the bar drawn in full colour while the other bars use the paler shade; any negative
    ''' value draws every bar in full colour, and an index past the last bar leaves all bars pale.
    ''' </summary>
    Public Property Resaltado As Integer = -1

    ''' <summary>
    ''' Hover rectangles paired with tooltip text. They are rebuilt on each paint and span the full
    ''' plot height, so short bars still trigger a tooltip.
    ''' </summary>
    Private ReadOnly _zonas As New List(Of Tuple(Of RectangleF, String))
    Private ReadOnly _tip As New ToolTip With {.InitialDelay = 100, .ReshowDelay = 50}
    ''' <summary>
    ''' Text of the tooltip currently shown, kept so mouse moves inside the same bar do not show it
    ''' again.
    ''' </summary>
    Private _tipActual As String = ""

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.0!)
    End Sub

    ''' <summary>
    ''' The arrays are assigned by reference. Omitting comparacion clears any earlier comparison
    ''' series.
    ''' </summary>
    Public Sub Cargar(etiquetas() As String, valores() As Decimal, Optional comparacion() As Decimal = Nothing)
        Me.Etiquetas = etiquetas
        Me.Valores = valores
        Me.Comparacion = comparacion
        Invalidate()
    End Sub

    ''' <summary>
    ''' Abbreviates an amount with a currency prefix. For example, 1,340,000 gives "$ 1,3 M",
    ''' 15,000,000 gives "$ 15 M" and 4,700 gives "$ 5 mil"; negative amounts keep their sign.
    ''' </summary>
    Public Shared Function Corto(v As Decimal) As String
        Dim a As Decimal = Math.Abs(v)
        Dim t As String
        If a >= 1000000D Then
            t = (v / 1000000D).ToString(If(a >= 10000000D, "N0", "N1"), AR) & " M"
        ElseIf a >= 1000D Then
            t = (v / 1000D).ToString("N0", AR) & " mil"
        Else
            t = v.ToString("N0", AR)
        End If
        Return "$ " & t
    End Function

    ''' <summary>
    ''' Rounds max up to 1, 2, 2.5, 5 or 10 times its power of ten. For example, 3,700 has orden
    ''' 1000 and first fits at 5, so it gives 5000. A non-positive max gives 1, which keeps the
    ''' later divisions by escala away from zero.
    ''' </summary>
    Private Shared Function EscalaLinda(max As Decimal) As Decimal
        If max <= 0 Then Return 1D
        Dim orden As Double = Math.Pow(10, Math.Floor(Math.Log10(CDbl(max))))
        For Each f As Double In {1, 2, 2.5, 5, 10}
            If f * orden >= CDbl(max) Then Return CDec(f * orden)
        Next
        Return CDec(10 * orden)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' Cleared first so rectangles from an earlier layout cannot match the pointer.
        _zonas.Clear()

        Dim top As Single = 8

        '--- leyenda / título ---
        If Titulo <> "" Then
            Using fT As New Font("Segoe UI", 11.0!, FontStyle.Bold), b As New SolidBrush(Color.FromArgb(11, 42, 91))
                g.DrawString(Titulo, fT, b, 4, 4)
            End Using
            ' The title pushes the plot area down.
            top = 34
        End If
        If Comparacion IsNot Nothing AndAlso NombreComparacion <> "" Then
            ' The legend is laid out right to left from the right edge: text, then a swatch 16 px
            ' to its left, then a 14 px gap, so the main series ends up left of the comparison.
            Dim x As Single = Width - 12
            Using b As New SolidBrush(ColTexto)
                For Each it In {Tuple.Create(NombreComparacion, ColComp), Tuple.Create(NombreSerie, ColBarra)}
                    Dim ancho As Single = g.MeasureString(it.Item1, Font).Width
                    x -= ancho
                    g.DrawString(it.Item1, Font, b, x, 8)
                    x -= 16
                    Using sw As New SolidBrush(it.Item2)
                        g.FillRectangle(sw, x, 11, 11, 11)
                    End Using
                    x -= 14
                Next
            End Using
        End If

        ' With no values only the title and legend are drawn, and _zonas stays empty, so no
        ' tooltip appears.
        If Valores Is Nothing OrElse Valores.Length = 0 Then Exit Sub
        Dim n As Integer = Valores.Length
        Dim escala As Decimal = EscalaLinda(Math.Max(Valores.Max(), If(Comparacion Is Nothing OrElse Comparacion.Length = 0, 0D, Comparacion.Max())))

        Const margIzq As Single = 78
        Const margDer As Single = 10
        Const margInf As Single = 26

        Dim area As New RectangleF(margIzq, top + 8, Width - margIzq - margDer, Height - top - 8 - margInf)
        ' Too small a control leaves the chart without axes or bars.
        If area.Width < 50 OrElse area.Height < 40 Then Exit Sub

        '--- grilla y ejes ---
        Using pen As New Pen(ColGrilla)
            Using fN As New Font("Segoe UI", 8.0!), b As New SolidBrush(Color.Gray)
                Dim sf As New StringFormat() With {.Alignment = StringAlignment.Far,
                    .LineAlignment = StringAlignment.Center}
                Using sf
                    For i As Integer = 0 To 4
                        ' i = 0 is the bottom line and i = 4 the top, labelled at quarter steps of
                        ' the scale, for example 0 up to 5.000 when escala is 5000.
                        Dim y As Single = area.Bottom - area.Height * i / 4
                        g.DrawLine(pen, area.Left, y, area.Right, y)
                        g.DrawString(Corto(escala * i / 4D), fN, b, New RectangleF(0, y - 10, margIzq - 8, 20), sf)
                    Next
                End Using
            End Using
        End Using

        '--- barras ---
        Dim dx As Single = area.Width / n
        ' A comparison whose length differs from Valores is ignored, and single bars are centred
        ' instead.
        Dim conComp As Boolean = (Comparacion IsNot Nothing AndAlso Comparacion.Length = n)
        ' Bar width is capped at 46 px. Paired bars each take 36% of the slot, a lone bar 60%.
        Dim anchoBar As Single = Math.Min(46.0!, dx * If(conComp, 0.36!, 0.6!))
        Dim sfC As New StringFormat() With {.Alignment = StringAlignment.Center}
        Using sfC
        Using b As New SolidBrush(ColTexto)
            For i As Integer = 0 To n - 1
                Dim cx As Single = area.Left + dx * (i + 0.5!)
                If conComp Then
                    ' Negative amounts are clamped to zero height.
                    Dim altC As Single = CSng(Math.Max(0D, Comparacion(i)) / escala) * area.Height
                    Dim rC As New RectangleF(cx - anchoBar - 1, area.Bottom - altC, anchoBar, altC)
                    Using sw As New SolidBrush(ColComp) : g.FillRectangle(sw, rC) : End Using
                    _zonas.Add(Tuple.Create(New RectangleF(rC.X, area.Top, rC.Width, area.Height),
                        Etiquetas(i) & " " & NombreComparacion & ": " & Ui.Moneda(Comparacion(i))))
                End If
                Dim alt As Single = CSng(Math.Max(0D, Valores(i)) / escala) * area.Height
                ' Paired bars sit on either side of the slot centre with a 2 px gap.
                Dim x0 As Single = If(conComp, cx + 1, cx - anchoBar / 2)
                Dim r As New RectangleF(x0, area.Bottom - alt, anchoBar, alt)
                Using sw As New SolidBrush(If(Resaltado < 0 OrElse i = Resaltado, ColBarra, ColBarraSuave))
                    g.FillRectangle(sw, r)
                End Using
                _zonas.Add(Tuple.Create(New RectangleF(r.X, area.Top, r.Width, area.Height),
                    Etiquetas(i) & If(NombreSerie <> "", " " & NombreSerie, "") & ": " & Ui.Moneda(Valores(i))))
                ' Value labels appear only on positive bars and when slots are wider than 52 px.
                If Valores(i) > 0 AndAlso dx > 52 Then
                    Using fV As New Font("Segoe UI", 7.5!)
                        g.DrawString(Corto(Valores(i)), fV, b, New RectangleF(cx - dx / 2, area.Bottom - alt - 16, dx, 14), sfC)
                    End Using
                End If
                g.DrawString(Etiquetas(i), Font, b, New RectangleF(cx - dx / 2, area.Bottom + 5, dx, 18), sfC)
            Next
        End Using
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim txt As String = ""
        ' The first match wins, and each comparison zone is added before its main bar.
        For Each z In _zonas
            If z.Item1.Contains(e.Location) Then txt = z.Item2 : Exit For
        Next
        If txt <> _tipActual Then
            _tipActual = txt
            ' The tooltip is shown or hidden only when the text changes, which avoids flicker.
            If txt = "" Then _tip.Hide(Me) Else _tip.Show(txt, Me, e.X + 14, e.Y + 14)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Reset so the tooltip shows again when the pointer comes back over the same bar.
        _tipActual = ""
        _tip.Hide(Me)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
