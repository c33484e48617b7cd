' Stand-in for the DotNetBar control suite (DevComponents.DotNetBar): button, panel, splitter and
' style objects built on Windows Forms controls. Style objects hold the values they are given.

Namespace DevComponents.DotNetBar

    Public Enum eCornerType
        Square
    End Enum
    Public Enum eColorSchemePart
        None
        BarBackground
        ItemPressedBackground
        ItemPressedBackground2
        ItemText
        PanelBackground
        PanelBackground2
        PanelBorder
        PanelText
    End Enum
    Public Enum eBorderType
        None
        SingleLine
    End Enum
    Public Enum eSplitterStyle
        Office2007
    End Enum
    Public Enum eButtonColor
        OrangeWithBackground
    End Enum

    Public Class ElementStyle
        Public Property Name As String
        Public Property [Class] As String
        Public Property CornerType As eCornerType
        Public Property TextColor As Color
        Public Property BackColor As Color
        Public Property BackColor2 As Color
    End Class

    Public Class ColorEx
        Public Property Color As Color
        ''' <summary>
        ''' Only held here: PanelEx paints from Color alone, so a scheme part set without a Color
        ''' paints nothing, whereas DotNetBar takes the colour of a scheme part from its current
        ''' colour scheme.
        ''' </summary>
        Public Property ColorSchemePart As eColorSchemePart
    End Class

    Public Class ItemStyle
        Public Property Alignment As StringAlignment
        Public ReadOnly Property BackColor1 As New ColorEx()
        Public ReadOnly Property BackColor2 As New ColorEx()
        Public ReadOnly Property BorderColor As New ColorEx()
        Public ReadOnly Property ForeColor As New ColorEx()
        Public Property Border As eBorderType
        Public Property GradientAngle As Integer
    End Class

    ''' <summary>A panel that shows its Text, centred, in its Style's colours.</summary>
    Public Class PanelEx
        Inherits Panel
        Public ReadOnly Property Style As New ItemStyle()
        Public Property CanvasColor As Color
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public Property DisabledBackColor As Color
        Public Property AntiAlias As Boolean

        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        <System.ComponentModel.Browsable(True)>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Not Style.BackColor1.Color.IsEmpty Then
                Using b As New Drawing2D.LinearGradientBrush(ClientRectangle, Style.BackColor1.Color, If(Style.BackColor2.Color.IsEmpty, Style.BackColor1.Color, Style.BackColor2.Color), Style.GradientAngle)
                    e.Graphics.FillRectangle(b, ClientRectangle)
                End Using
            End If
            ' Style.ForeColor, Alignment and BorderColor are ignored in this stub, which always
            ' centres the text and draws it white over any set BackColor1, while DotNetBar's
            ' PanelEx draws its text in Style.ForeColor at Style.Alignment.
            Dim fore = If(Style.BackColor1.Color.IsEmpty, ForeColor, Color.White)
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, fore, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            If Style.Border = eBorderType.SingleLine Then ControlPaint.DrawBorder(e.Graphics, ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid)
        End Sub
    End Class

    Public Class ButtonX
        Inherits Button
        Public Property ColorTable As eButtonColor
        Public Property Style As eDotNetBarStyle
        ''' <summary>
        ''' Symbol and SymbolSet are only held in this stub; DotNetBar's ButtonX draws the symbol as
        ''' a glyph on the button.
        ''' </summary>
        Public Property Symbol As String = ""
        Public Property SymbolSet As eSymbolSet

        Public Sub New()
            Text = "↑"
        End Sub
    End Class

    ''' <summary>A splitter; the colour properties are held only.</summary>
    Public Class ExpandableSplitter
        Inherits Splitter
        Public Property BackColor2 As Color
        Public Property BackColor2SchemePart As eColorSchemePart
        Public Property BackColorSchemePart As eColorSchemePart
        Public Property ExpandFillColor As Color
        Public Property ExpandFillColorSchemePart As eColorSchemePart
        Public Property ExpandLineColor As Color
        Public Property ExpandLineColorSchemePart As eColorSchemePart
        Public Property GripDarkColor As Color
        Public Property GripDarkColorSchemePart As eColorSchemePart
        Public Property GripLightColor As Color
        Public Property GripLightColorSchemePart As eColorSchemePart
        Public Property HotBackColor As Color
        Public Property HotBackColor2 As Color
        Public Property HotBackColor2SchemePart As eColorSchemePart
        Public Property HotBackColorSchemePart As eColorSchemePart
        Public Property HotExpandFillColor As Color
        Public Property HotExpandFillColorSchemePart As eColorSchemePart
        Public Property HotExpandLineColor As Color
        Public Property HotExpandLineColorSchemePart As eColorSchemePart
        Public Property HotGripDarkColor As Color
        Public Property HotGripDarkColorSchemePart As eColorSchemePart
        Public Property HotGripLightColor As Color
        Public Property HotGripLightColorSchemePart As eColorSchemePart
        Public Property Style As eSplitterStyle
    End Class

End Namespace
