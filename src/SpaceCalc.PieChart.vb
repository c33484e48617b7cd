Namespace SpaceCalc
    ''' <summary>
    ''' The pie chart that frmDiskSize draws into its PictureBox: slices in the order their values
    ''' were added, clockwise from the top, each labelled with its text.
    ''' </summary>
    Public Class PieChart
        ''' <summary>
        ''' _labels and _values are parallel lists: index i of one belongs to index i of the other.
        ''' That index is also the slice number that SelectSlice returns and the color slot that
        ''' DrawChart uses.
        ''' </summary>
        Private ReadOnly _labels As New List(Of String)
        Private ReadOnly _values As New List(Of Long)
        ''' <summary>
        ''' Slice i takes color i Mod 12, so with more than twelve values the thirteenth slice
        ''' reuses the first color.
        ''' </summary>
        Private Shared ReadOnly _colors As Color() = {Color.SteelBlue, Color.Orange, Color.SeaGreen, Color.IndianRed, Color.MediumPurple,
            Color.Goldenrod, Color.CadetBlue, Color.Sienna, Color.OliveDrab, Color.HotPink, Color.SlateGray, Color.Teal}

        Public Sub ClearValues()
            _labels.Clear()
            _values.Clear()
        End Sub

        Public Sub AddValue(label As String, value As Long)
            _labels.Add(label)
            _values.Add(value)
        End Sub

        ''' <summary>The circle the slices are drawn in, for a picture box of this size.</summary>
        Private Shared Function PieBounds(pic As PictureBox) As Rectangle
            ' The diameter is the smaller client side less 20, which leaves a 10-pixel margin; a
            ' 300×200 box gives d = 180 and the rectangle (60, 10, 180, 180). A side of 20 pixels
            ' or less makes d zero or negative, and both callers then treat the chart as empty.
            Dim d = Math.Min(pic.ClientSize.Width, pic.ClientSize.Height) - 20
            Return New Rectangle((pic.ClientSize.Width - d) \ 2, (pic.ClientSize.Height - d) \ 2, d, d)
        End Function

        ''' <summary>Start angle and sweep of each slice, in degrees clockwise from the top.</summary>
        Private Function Sweeps() As List(Of (Start As Single, Sweep As Single))
            ' Only positive values count toward the total. Zero or negative values still get an
            ' entry with sweep 0, so each entry keeps the index its value had in AddValue order.
            Dim total As Double = _values.Where(Function(v) v > 0).Sum(Function(v) CDbl(v))
            Dim result As New List(Of (Single, Single))
            ' In GDI+ angles grow clockwise from the positive x axis, so -90 is the top of the
            ' circle.
            Dim angle As Single = -90
            For Each v In _values
                ' For values 30 and 10 the total is 40: the first slice starts at -90 and sweeps
                ' 270, and the second starts at 180 and sweeps 90.
                Dim sweep = If(total > 0 AndAlso v > 0, CSng(360 * v / total), 0F)
                result.Add((angle, sweep))
                angle += sweep
            Next
            Return result
        End Function

        Public Sub DrawChart(pic As PictureBox)
            Dim r = PieBounds(pic)
            If r.Width <= 0 Then
                pic.Image = Nothing
                Return
            End If
            Dim bmp As New Bitmap(pic.ClientSize.Width, pic.ClientSize.Height)
            Dim slices = Sweeps()
            Using g = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.Clear(pic.BackColor)
                For i = 0 To slices.Count - 1
                    ' Empty slices are skipped, but i keeps counting, so each slice's color
                    ' depends on its AddValue index and not on how many slices are drawn.
                    If slices(i).Sweep <= 0 Then Continue For
                    Using b As New SolidBrush(_colors(i Mod _colors.Length))
                        g.FillPie(b, r, slices(i).Start, slices(i).Sweep)
                    End Using
                    g.DrawPie(Pens.White, r, slices(i).Start, slices(i).Sweep)
                Next
                For i = 0 To slices.Count - 1
                    ' Slices narrower than 8 degrees get no label.
                    If slices(i).Sweep < 8 Then Continue For
                    ' The label is centred on the slice's bisector, at r.Width / 3 from the
                    ' centre, which is two thirds of the radius.
                    Dim mid = (slices(i).Start + slices(i).Sweep / 2) * Math.PI / 180
                    Dim size = g.MeasureString(_labels(i), pic.Font)
                    Dim x = r.X + r.Width / 2 + Math.Cos(mid) * r.Width / 3 - size.Width / 2
                    Dim y = r.Y + r.Height / 2 + Math.Sin(mid) * r.Height / 3 - size.Height / 2
                    g.DrawString(_labels(i), pic.Font, Brushes.Black, CSng(x), CSng(y))
                Next
            End Using
            pic.Image = bmp
        End Sub

        ''' <summary>The index of the slice under the point (x, y) of the picture box, or -1.</summary>
        Public Function SelectSlice(x As Integer, y As Integer, pic As PictureBox) As Integer
            Dim r = PieBounds(pic)
            If r.Width <= 0 Then Return -1
            ' dx and dy are measured from the circle's centre; a point farther away than the
            ' radius misses every slice.
            Dim dx = x - (r.X + r.Width / 2.0), dy = y - (r.Y + r.Height / 2.0)
            If Math.Sqrt(dx * dx + dy * dy) > r.Width / 2.0 Then Return -1
            ' Screen y grows downward, so Atan2 gives the angle clockwise from the positive x axis
            ' in the range -180..180, which is the same convention as the slice start angles.
            Dim a = Math.Atan2(dy, dx) * 180 / Math.PI
            Dim slices = Sweeps()
            For i = 0 To slices.Count - 1
                ' VB's Mod keeps the dividend's sign, so 360 is added before a second Mod to land
                ' in 0..360. For a = -170 and start = -90: (-80 Mod 360 + 360) Mod 360 = 280.
                Dim rel = ((a - slices(i).Start) Mod 360 + 360) Mod 360
                If slices(i).Sweep > 0 AndAlso rel < slices(i).Sweep Then Return i
            Next
            Return -1
        End Function
    End Class
End Namespace
