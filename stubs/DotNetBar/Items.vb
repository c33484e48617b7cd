' Stand-in for the DotNetBar control suite (DevComponents.DotNetBar): bar items shown through
' Windows Forms tool strip items. Only the members that Disk Analyzer calls are here.
Imports System.Collections.ObjectModel

Namespace DevComponents.DotNetBar

    Public Enum eButtonStyle
        [Default]
        ImageAndText
    End Enum
    Public Enum eImagePosition
        Left
        Top
    End Enum
    Public Enum eSymbolSet
        Awesome
        Material
    End Enum
    Public Enum eDotNetBarStyle
        Office2003
        Office2007
        OfficeMobile2014
        StyleManagerControlled
    End Enum
    Public Enum eBarType
        Toolbar
        StatusBar
    End Enum
    ''' <summary>
    ''' These enumerations carry only a few of DotNetBar's members; its eShortcut, for one, names
    ''' many more keys.
    ''' </summary>
    Public Enum eShortcut
        None
        F1
        CtrlA
        CtrlC
        CtrlV
        CtrlX
        CtrlZ
        Del
        Ins
    End Enum
    Public Enum eToastPosition
        MiddleCenter
    End Enum

    ''' <summary>A collection that calls Changed after every change, so the control showing it can redraw.</summary>
    Public Class NotifyingCollection(Of T)
        Inherits Collection(Of T)
        Friend Changed As Action

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Changed?.Invoke()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Changed?.Invoke()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Changed?.Invoke()
        End Sub
    End Class

    ''' <summary>Items of a bar or of a drop-down.</summary>
    Public Class SubItemsCollection
        Inherits NotifyingCollection(Of BaseItem)

        Public Sub AddRange(items As BaseItem())
            For Each it In items
                Add(it)
            Next
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As BaseItem
            Get
                Return Me.FirstOrDefault(Function(i) i.Name = name)
            End Get
        End Property
    End Class

    Public MustInherit Class BaseItem
        Private _text As String = ""
        Private _enabled As Boolean = True
        Private _visible As Boolean = True
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property SystemItem As Boolean
        Public Property BeginGroup As Boolean
        Public Property Stretch As Boolean
        Public Property Tooltip As String = ""
        ''' <summary>The tool strip items that show this item now (a bar and any open menu).</summary>
        Protected ReadOnly Views As New List(Of ToolStripItem)

        Public Event Click As EventHandler

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                UpdateViews()
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                UpdateViews()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                UpdateViews()
            End Set
        End Property

        Friend Overridable Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Builds a new tool strip item for this item, on a bar or inside a menu.</summary>
        Friend Function CreateView(inMenu As Boolean) As ToolStripItem
            Dim v = NewView(inMenu)
            Views.Add(v)
            AddHandler v.Disposed, Sub() Views.Remove(v)
            UpdateView(v)
            Return v
        End Function

        Protected MustOverride Function NewView(inMenu As Boolean) As ToolStripItem

        Protected Overridable Sub UpdateView(v As ToolStripItem)
            v.Text = _text
            v.Enabled = _enabled
            v.Visible = _visible
            v.ToolTipText = Tooltip
        End Sub

        Protected Sub UpdateViews()
            For Each v In Views.ToArray()
                Dim owner = v.Owner
                If owner IsNot Nothing AndAlso owner.InvokeRequired Then
                    owner.BeginInvoke(New Action(Sub() UpdateView(v)))
                Else
                    UpdateView(v)
                End If
            Next
        End Sub

        ''' <summary>Fills a tool strip item collection with views of the given items.</summary>
        Friend Shared Sub FillViews(target As ToolStripItemCollection, items As IEnumerable(Of BaseItem), inMenu As Boolean)
            For Each old As ToolStripItem In target.Cast(Of ToolStripItem)().ToArray()
                old.Dispose()
            Next
            target.Clear()
            For Each it In items
                If it.BeginGroup AndAlso target.Count > 0 Then target.Add(New ToolStripSeparator())
                target.Add(it.CreateView(inMenu))
            Next
        End Sub
    End Class

    Public Class LabelItem
        Inherits BaseItem
        Protected Overrides Function NewView(inMenu As Boolean) As ToolStripItem
            Return New ToolStripStatusLabel() With {.Spring = Stretch, .TextAlign = ContentAlignment.MiddleLeft}
        End Function
    End Class

    Public Class CheckBoxChangeEventArgs
        Inherits EventArgs
    End Class

    Public Class CheckBoxItem
        Inherits BaseItem
        Private _checked As Boolean
        Public Event CheckedChanged(sender As Object, e As CheckBoxChangeEventArgs)

        ''' <summary>Raises CheckedChanged whenever the value changes, by a click or by code.</summary>
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If value = _checked Then Return
                _checked = value
                UpdateViews()
                RaiseEvent CheckedChanged(Me, New CheckBoxChangeEventArgs())
            End Set
        End Property

        Protected Overrides Function NewView(inMenu As Boolean) As ToolStripItem
            Dim cb As New CheckBox() With {.AutoSize = True}
            AddHandler cb.CheckedChanged, Sub() Checked = cb.Checked
            Return New ToolStripControlHost(cb)
        End Function

        Protected Overrides Sub UpdateView(v As ToolStripItem)
            MyBase.UpdateView(v)
            Dim cb = DirectCast(DirectCast(v, ToolStripControlHost).Control, CheckBox)
            cb.Text = Text
            cb.Checked = _checked
            v.Size = cb.PreferredSize
        End Sub
    End Class

    Public Class ButtonItem
        Inherits BaseItem
        Private _checked As Boolean
        Private _image As Image
        Private _copyOf As ButtonItem
        Private _autoExpandOnClick As Boolean
        Public ReadOnly Property SubItems As New SubItemsCollection()
        Public Property AutoCollapseOnClick As Boolean = True
        Public Property ButtonStyle As eButtonStyle
        Public Property ImagePosition As eImagePosition
        ''' <summary>
        ''' Symbol, SymbolSet and ButtonStyle are only held, and UpdateView never shows them,
        ''' whereas DotNetBar lays out a button by its ButtonStyle and draws a set Symbol as a font
        ''' glyph.
        ''' </summary>
        Public Property Symbol As String = ""
        Public Property SymbolSet As eSymbolSet
        ''' <summary>
        ''' Only held: checking one button here leaves the others with the same OptionGroup as they
        ''' were, unlike DotNetBar, where the buttons of one option group act as radio buttons.
        ''' </summary>
        Public Property OptionGroup As String = ""

        Public Sub New()
            SubItems.Changed = AddressOf ReplaceBarViews
        End Sub

        Public Property AutoExpandOnClick As Boolean
            Get
                Return _autoExpandOnClick
            End Get
            Set(value As Boolean)
                _autoExpandOnClick = value
                ReplaceBarViews()
            End Set
        End Property

        ''' <summary>True when a click opens the SubItems rather than raising Click.</summary>
        Private ReadOnly Property HasDropDown As Boolean
            Get
                Return SubItems.Count > 0 OrElse _autoExpandOnClick
            End Get
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                _checked = value
                UpdateViews()
            End Set
        End Property

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                UpdateViews()
            End Set
        End Property

        Friend Overrides Sub RaiseClick()
            If _copyOf IsNot Nothing Then _copyOf.RaiseClick() Else MyBase.RaiseClick()
        End Sub

        ''' <summary>A copy that shows the same and whose click runs this item's Click handlers.</summary>
        Public Function Copy() As BaseItem
            Dim c As New ButtonItem() With {.Name = Name, .Text = Text, .Image = Image, .Symbol = Symbol,
                .SymbolSet = SymbolSet, .Enabled = Enabled, .Visible = Visible, .Checked = Checked,
                .Tag = Tag, .Tooltip = Tooltip, ._copyOf = If(_copyOf, Me)}
            c.SubItems.AddRange(SubItems.ToArray())
            Return c
        End Function

        ''' <summary>
        ''' Does nothing in this stub; DotNetBar's ButtonItem drops its fixed size here so the item
        ''' measures itself again.
        ''' </summary>
        Public Sub ResetFixedSize()
        End Sub

        ''' <summary>Shows SubItems as a context menu at a screen point.</summary>
        Public Sub PopupMenu(screenPoint As Point)
            Dim menu As New ContextMenuStrip()
            FillViews(menu.Items, SubItems, True)
            AddHandler menu.Closed, Sub() menu.BeginInvoke(New Action(AddressOf menu.Dispose))
            menu.Show(screenPoint)
        End Sub

        Protected Overrides Function NewView(inMenu As Boolean) As ToolStripItem
            Dim v As ToolStripItem
            If inMenu Then
                v = New ToolStripMenuItem()
            ElseIf HasDropDown Then
                v = New ToolStripDropDownButton()
            Else
                v = New ToolStripButton()
            End If
            If HasDropDown Then
                ' The drop-down is filled when it opens, so items added later show too.
                Dim dd = DirectCast(v, ToolStripDropDownItem)
                dd.DropDownItems.Add(New ToolStripMenuItem())
                AddHandler dd.DropDownOpening, Sub() FillViews(dd.DropDownItems, SubItems, True)
            End If
            AddHandler v.Click, Sub() If SubItems.Count = 0 Then RaiseClick()
            Return v
        End Function

        ''' <summary>
        ''' Gives a bar a new view of this item once the item has gained or lost its drop-down, as
        ''' when the designer sets SubItems after adding the item to the bar.
        ''' </summary>
        Private Sub ReplaceBarViews()
            For Each v In Views.ToArray()
                Dim bar = v.Owner
                If bar Is Nothing OrElse TypeOf bar Is ToolStripDropDown OrElse (TypeOf v Is ToolStripDropDownButton) = HasDropDown Then Continue For
                Dim index = bar.Items.IndexOf(v)
                v.Dispose()
                bar.Items.Insert(index, CreateView(False))
            Next
        End Sub

        Protected Overrides Sub UpdateView(v As ToolStripItem)
            MyBase.UpdateView(v)
            v.Image = _image
            v.TextImageRelation = If(ImagePosition = eImagePosition.Top, TextImageRelation.ImageAboveText, TextImageRelation.ImageBeforeText)
            If TypeOf v Is ToolStripMenuItem Then DirectCast(v, ToolStripMenuItem).Checked = _checked
            If TypeOf v Is ToolStripButton Then DirectCast(v, ToolStripButton).Checked = _checked
        End Sub
    End Class

End Namespace
