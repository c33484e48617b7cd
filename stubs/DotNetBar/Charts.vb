' Stand-in for the DotNetBar control suite (DevComponents.DotNetBar.Charts): a chart control that
' draws its pie chart (slices in proportion, labels, legend) and lets a click select a slice.
Imports System.Collections.ObjectModel
Imports DevComponents.DotNetBar.Charts.Style

Namespace DevComponents.DotNetBar.Charts.Style

    Public Class Background
        Public ReadOnly Property Color As Color
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

    Public Enum LinePattern
        NotSet
        Solid
    End Enum

    Public Class Padding
        Public ReadOnly Property All As Integer
        Public Sub New(all As Integer)
            Me.All = all
        End Sub
    End Class

    Public Class BorderPattern
        Public Property LineWidth As Integer
        Public Property LinePattern As LinePattern
        Public Property LineColor As Color
    End Class

    Public Class SliceLabelVisualStyle
        Public Property TextColor As Color
        Public Property Background As Background
    End Class

    Public Class SliceOuterLabelVisualStyle
        Inherits SliceLabelVisualStyle
        Public ReadOnly Property Border As New BorderPattern()
        Public Property Padding As Padding
    End Class

    Public Class SliceVisualStyle
        Public Property Background As Background
        Public ReadOnly Property SliceInnerLabelStyle As New SliceLabelVisualStyle()
        ''' <summary>
        ''' The outer label style is never drawn in this stub; only inner labels appear, placed at
        ''' two thirds of the radius.
        ''' </summary>
        Public ReadOnly Property SliceOuterLabelStyle As New SliceOuterLabelVisualStyle()
    End Class

    Public Class SliceVisualStyles
        Public ReadOnly Property [Default] As New SliceVisualStyle()
        ''' <summary>
        ''' The MouseOver styles of slices, and those of legend items, are stored but unused here,
        ''' so hovering changes nothing. DotNetBar applies them under the mouse.
        ''' </summary>
        Public ReadOnly Property MouseOver As New SliceVisualStyle()
    End Class

    Public Class ChartLegendItemVisualStyle
        Public Property TextColor As Color
    End Class

    Public Class ChartLegendItemVisualStyles
        Public ReadOnly Property [Default] As New ChartLegendItemVisualStyle()
        Public ReadOnly Property MouseOver As New ChartLegendItemVisualStyle()
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Charts

    Public Enum SeriesType
        Pie
    End Enum

    Public Enum MouseClickSliceAction
        None
        [Select]
    End Enum

    Public Class ChartLegend
        Public ReadOnly Property ChartLegendItemVisualStyles As New ChartLegendItemVisualStyles()
    End Class

    Public Class PieSeriesPoint
        Public Property ValueX As String
        Public Property Value As Double
        Public Property Tag As Object
        Public Property IsSelected As Boolean
        Public ReadOnly Property SliceVisualStyles As New SliceVisualStyles()
        Public ReadOnly Property LegendItem As New ChartLegend()
        Public Sub New(label As String, value As Double)
            ValueX = label
            Me.Value = value
        End Sub
    End Class

    Public Class ChartSeries
        Public Property Name As String
        Public Property SeriesType As SeriesType
        Public Sub New()
        End Sub
        Public Sub New(name As String, seriesType As SeriesType)
            Me.Name = name
            Me.SeriesType = seriesType
        End Sub
    End Class

    Public Class PieSeries
        Inherits ChartSeries
        Public ReadOnly Property SeriesPoints As New List(Of PieSeriesPoint)
    End Class

    Public Class PieSelectionChangedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>A pie of the points of its series, laid out in the left part of its chart control with a legend on the right.</summary>
    Public Class PieChart
        Private Shared ReadOnly Palette As Color() = {
            Color.FromArgb(68, 114, 196), Color.FromArgb(237, 125, 49), Color.FromArgb(165, 165, 165),
            Color.FromArgb(255, 192, 0), Color.FromArgb(91, 155, 213), Color.FromArgb(112, 173, 71),
            Color.FromArgb(38, 68, 120), Color.FromArgb(158, 72, 14), Color.FromArgb(99, 99, 99),
            Color.FromArgb(153, 115, 0), Color.FromArgb(37, 94, 145), Color.FromArgb(67, 104, 43)}
        Friend Host As ChartControl
        Public Property Name As String
        Public Property MouseClickSliceAction As MouseClickSliceAction
        ''' <summary>
        ''' Legend is never read here: the legend is always drawn to the right of the pie, starting
        ''' 20 pixels from the top, with one 18-pixel row per slice.
        ''' </summary>
        Public ReadOnly Property Legend As New ChartLegend()
        Public ReadOnly Property ChartSeries As New NotifyingCollection(Of PieSeries)()

        Public Sub New()
            ChartSeries.Changed = Sub() Update()
        End Sub

        Public Function GetPaletteColor(index As Integer) As Color
            Return Palette(Math.Abs(index) Mod Palette.Length)
        End Function

        Friend ReadOnly Property Points As List(Of PieSeriesPoint)
            Get
                ' Points with Value 0 or less are dropped here. They get no slice, no legend row
                ' and cannot be selected, and a new list is built on each read.
                Return ChartSeries.SelectMany(Function(s) s.SeriesPoints).Where(Function(p) p.Value > 0).ToList()
            End Get
        End Property

        Public Function GetSelectedPoints() As List(Of PieSeriesPoint)
            Return Points.Where(Function(p) p.IsSelected).ToList()
        End Function

        Friend Function PieBounds() As Rectangle
            If Host Is Nothing Then Return Rectangle.Empty
            Dim area = Host.ClientRectangle
            ' The pie fits within the left three fifths of the control with a 20-pixel margin; a
            ' control 500 wide and 300 high gives d = 260 at (20, 20).
            Dim d = Math.Max(0, Math.Min(area.Width * 3 \ 5, area.Height) - 40)
            Return New Rectangle(20, (area.Height - d) \ 2, d, d)
        End Function

        ''' <summary>The slices as (point, start angle, sweep), clockwise from the top.</summary>
        Friend Function Slices() As List(Of (Point As PieSeriesPoint, Start As Single, Sweep As Single))
            Dim pts = Points
            Dim total = pts.Sum(Function(p) p.Value)
            Dim result As New List(Of (PieSeriesPoint, Single, Single))
            Dim angle As Single = -90
            For Each p In pts
                Dim sweep = CSng(360.0 * p.Value / total)
                result.Add((p, angle, sweep))
                angle += sweep
            Next
            Return result
        End Function

        ''' <summary>The point whose slice lies under a location in the chart control, or Nothing.</summary>
        Public Function GetPspFromPoint(location As Point) As PieSeriesPoint
            Dim r = PieBounds()
            If r.Width <= 0 Then Return Nothing
            Dim dx = location.X - (r.X + r.Width / 2.0), dy = location.Y - (r.Y + r.Height / 2.0)
            If Math.Sqrt(dx * dx + dy * dy) > r.Width / 2.0 Then Return Nothing
            Dim a = Math.Atan2(dy, dx) * 180 / Math.PI
            For Each s In Slices()
                Dim rel = ((a - s.Start) Mod 360 + 360) Mod 360
                If rel < s.Sweep Then Return s.Point
            Next
            Return Nothing
        End Function

        Public Sub Update()
            Dim h = Host
            If h Is Nothing OrElse h.IsDisposed Then Return
            If h.InvokeRequired Then h.BeginInvoke(New Action(AddressOf h.Invalidate)) Else h.Invalidate()
        End Sub

        Friend Sub Draw(g As Graphics, font As Font)
            Dim r = PieBounds()
            If r.Width <= 0 Then Return
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim i = 0
            Dim legendY = 20
            For Each s In Slices()
                Dim style = s.Point.SliceVisualStyles.Default
                Dim fill = If(style.Background?.Color, GetPaletteColor(i))
                Using b As New SolidBrush(fill)
                    g.FillPie(b, r, s.Start, Math.Max(s.Sweep, 0.1F))
                End Using
                If s.Point.IsSelected Then g.DrawPie(New Pen(Color.Black, 3), r, s.Start, s.Sweep)
                If s.Sweep >= 12 Then
                    Dim mid = (s.Start + s.Sweep / 2) * Math.PI / 180
                    Dim c As New PointF(CSng(r.X + r.Width / 2 + Math.Cos(mid) * r.Width / 3), CSng(r.Y + r.Height / 2 + Math.Sin(mid) * r.Height / 3))
                    Dim text = s.Point.ValueX
                    Dim size = g.MeasureString(text, font)
                    Using tb As New SolidBrush(If(style.SliceInnerLabelStyle.TextColor.IsEmpty, Color.Black, style.SliceInnerLabelStyle.TextColor))
                        g.DrawString(text, font, tb, c.X - size.Width / 2, c.Y - size.Height / 2)
                    End Using
                End If
                Using lb As New SolidBrush(fill)
                    g.FillRectangle(lb, r.Right + 20, legendY, 12, 12)
                End Using
                Dim legendColor = s.Point.LegendItem.ChartLegendItemVisualStyles.Default.TextColor
                Using tb As New SolidBrush(If(legendColor.IsEmpty, SystemColors.ControlText, legendColor))
                    g.DrawString(s.Point.ValueX, font, tb, r.Right + 38, legendY - 2)
                End Using
                legendY += 18
                i += 1
            Next
        End Sub
    End Class

    Public Class ChartPanel
        Public ReadOnly Property ChartContainers As New PieChartCollection()
        Friend Sub New(host As ChartControl)
            ChartContainers.Host = host
        End Sub
    End Class

    Public Class PieChartCollection
        Inherits Collection(Of PieChart)
        Friend Host As ChartControl
        Protected Overrides Sub InsertItem(index As Integer, item As PieChart)
            item.Host = Host
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    ''' <summary>Draws its panel's pie chart; a left click on a slice selects it and raises PieSelectionChanged.</summary>
    Public Class ChartControl
        Inherits Control
        Public ReadOnly Property ChartPanel As ChartPanel
        Public Property LicenseKey As String
        Public Event PieSelectionChanged(sender As Object, e As PieSelectionChangedEventArgs)

        Public Sub New()
            ChartPanel = New ChartPanel(Me)
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            BackColor = Color.White
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each chart In ChartPanel.ChartContainers
                chart.Draw(e.Graphics, Font)
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                For Each chart In ChartPanel.ChartContainers.Where(Function(c) c.MouseClickSliceAction = MouseClickSliceAction.Select)
                    Dim hit = chart.GetPspFromPoint(e.Location)
                    If hit Is Nothing Then Continue For
                    For Each p In chart.Points
                        p.IsSelected = p Is hit
                    Next
                    Invalidate()
                    RaiseEvent PieSelectionChanged(Me, New PieSelectionChangedEventArgs())
                Next
            End If
            MyBase.OnMouseClick(e)
        End Sub
    End Class

End Namespace
