' Stand-in for the DotNetBar control suite (DevComponents.AdvTree): the tree control and its nodes,
' shown through a Windows Forms TreeView. Each Node keeps a TreeNode whose Tag points back to it.
Imports System.ComponentModel
Imports DevComponents.DotNetBar

Namespace DevComponents.AdvTree

    Public Enum eExpandButtonType
        Rectangle
        Triangle
    End Enum

    Public Class AdvTreeNodeEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As Node
        Public Sub New(node As Node)
            Me.Node = node
        End Sub
    End Class

    Public Class AdvTreeNodeCancelEventArgs
        Inherits AdvTreeNodeEventArgs
        Public Property Cancel As Boolean
        Public Sub New(node As Node)
            MyBase.New(node)
        End Sub
    End Class

    Public Class TreeNodeMouseEventArgs
        Inherits EventArgs
        Public ReadOnly Property Node As Node
        Public ReadOnly Property Button As MouseButtons
        Public Sub New(node As Node, button As MouseButtons)
            Me.Node = node
            Me.Button = button
        End Sub
    End Class

    Public Class NodeConnector
        Public Property DashStyle As Drawing2D.DashStyle
        Public Property LineColor As Color
        Public Property LineWidth As Integer
    End Class

    Public Class Cell
        Private ReadOnly _node As Node
        Friend Sub New(node As Node)
            _node = node
        End Sub
        ''' <summary>The rectangle of the node's text in the tree's client coordinates.</summary>
        Public ReadOnly Property TextBounds As Rectangle
            Get
                Return If(_node.TreeControl Is Nothing, Rectangle.Empty, _node.TreeNode.Bounds)
            End Get
        End Property
    End Class

    Public Class Node
        Private _image As Image
        Friend ReadOnly TreeNode As TreeNode
        Public ReadOnly Property Nodes As NodeCollection
        Public Property Tag As Object
        Public Property DataKey As Object
        Public Property ContextMenu As Object
        ''' <summary>
        ''' Visible is only stored in this stub and a node set to False still shows, whereas
        ''' DotNetBar's AdvTree hides such a node.
        ''' </summary>
        Public Property Visible As Boolean = True
        ''' <summary>
        ''' Style and StyleSelected are kept but never applied when the node is drawn here, unlike
        ''' DotNetBar, which paints the node with these styles.
        ''' </summary>
        Public Property Style As ElementStyle
        Public Property StyleSelected As ElementStyle
        ''' <summary>
        ''' The key and index image properties are stored but never read in this stub; only
        ''' Node.Image reaches the tree. DotNetBar uses them to pick images from the tree's
        ''' ImageList.
        ''' </summary>
        Public Property ImageKey As String
        Public Property ImageExpandedKey As String
        Public Property ImageMouseOverKey As String
        Public Property ImageIndex As Integer = -1
        Public Property ImageExpandedIndex As Integer = -1
        Public Property ImageMouseOverIndex As Integer = -1
        Private _enabled As Boolean = True

        Public Sub New()
            Me.New("")
        End Sub
        Public Sub New(text As String)
            TreeNode = New TreeNode(text) With {.Tag = Me}
            Nodes = New NodeCollection(TreeNode.Nodes, Function() TreeControl)
        End Sub

        Public Property Text As String
            Get
                Return TreeNode.Text
            End Get
            Set(value As String)
                TreeNode.Text = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                TreeNode.ForeColor = If(value, Color.Empty, SystemColors.GrayText)
            End Set
        End Property

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                TreeControl?.BindImage(Me)
            End Set
        End Property

        ''' <summary>Setting it expands or collapses the node, raising the tree's events.</summary>
        Public Property Expanded As Boolean
            Get
                Return TreeNode.IsExpanded
            End Get
            Set(value As Boolean)
                If value Then TreeNode.Expand() Else TreeNode.Collapse()
            End Set
        End Property

        Public ReadOnly Property Parent As Node
            Get
                Return TryCast(TreeNode.Parent?.Tag, Node)
            End Get
        End Property

        Public ReadOnly Property NextNode As Node
            Get
                Return TryCast(TreeNode.NextNode?.Tag, Node)
            End Get
        End Property

        ''' <summary>The tree that shows this node; Nothing once the node is detached.</summary>
        Public ReadOnly Property TreeControl As AdvTree
            Get
                Return TryCast(TreeNode.TreeView, AdvTree)
            End Get
        End Property

        ''' <summary>The node's whole row in the tree's client coordinates.</summary>
        Public ReadOnly Property Bounds As Rectangle
            Get
                Dim tree = TreeControl
                If tree Is Nothing Then Return Rectangle.Empty
                Dim b = TreeNode.Bounds
                Return New Rectangle(0, b.Y, tree.ClientSize.Width, b.Height)
            End Get
        End Property

        ''' <summary>
        ''' Each read builds a new one-cell list, so cells added to it are lost; in DotNetBar, Cells
        ''' is the node's own collection and keeps added cells.
        ''' </summary>
        Public ReadOnly Property Cells As List(Of Cell)
            Get
                Return New List(Of Cell) From {New Cell(Me)}
            End Get
        End Property

        Public Sub EnsureVisible()
            TreeNode.EnsureVisible()
        End Sub
    End Class

    Public Class NodeCollection
        Implements IEnumerable(Of Node)
        Private ReadOnly _items As TreeNodeCollection
        Private ReadOnly _tree As Func(Of AdvTree)
        Private ReadOnly _isTreeRoot As Boolean

        Friend Sub New(items As TreeNodeCollection, tree As Func(Of AdvTree), Optional isTreeRoot As Boolean = False)
            _items = items
            _tree = tree
            _isTreeRoot = isTreeRoot
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Node
            Get
                Return DirectCast(_items(index).Tag, Node)
            End Get
        End Property

        ''' <summary>Adds a node; the first node added to an empty tree becomes its selection.</summary>
        Public Sub Add(node As Node)
            _items.Add(node.TreeNode)
            Dim tree = _tree()
            tree?.BindImages(node)
            If _isTreeRoot AndAlso tree.SelectedNode Is Nothing Then tree.SelectedNode = node
        End Sub

        Public Sub AddRange(nodes As Node())
            For Each n In nodes
                Add(n)
            Next
        End Sub

        Public Sub Remove(node As Node)
            _items.Remove(node.TreeNode)
        End Sub

        Public Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Clearing the selected node, or a node above it, leaves the tree with no selection. Mono's
        ''' TreeView would keep it or move it to a sibling.
        ''' </summary>
        Public Sub Clear()
            Dim tree = _tree()
            Dim selected = tree?.SelectedNode?.TreeNode
            While selected IsNot Nothing AndAlso Not _items.Contains(selected)
                selected = selected.Parent
            End While
            If selected IsNot Nothing Then tree.SelectedNode = Nothing
            _items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
            Return _items.Cast(Of TreeNode)().Select(Function(t) DirectCast(t.Tag, Node)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A tree of Nodes. Its events are raised whether the user or the code acts; Paint comes after
    ''' the rows are drawn.
    ''' </summary>
    Public Class AdvTree
        Inherits TreeView
        Implements ISupportInitialize

        Private ReadOnly _images As New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New Size(20, 20)}
        Public Shadows ReadOnly Property Nodes As NodeCollection
        ''' <summary>
        ''' Styles, BackgroundStyle, NodeStyle, NodesConnector, the spacing settings and the
        ''' expand-button settings are only stored here and do not change how the tree is drawn, as
        ''' they do in DotNetBar.
        ''' </summary>
        Public ReadOnly Property Styles As New List(Of ElementStyle)
        Public ReadOnly Property BackgroundStyle As New ElementStyle()
        ''' <summary>
        ''' This shadowing ImageList is never shown in this stub. Node images come only from the
        ''' private _images list, filled from each Node.Image.
        ''' </summary>
        Public Shadows Property ImageList As ImageList
        Public Property ExpandButtonSize As Size
        Public Property ExpandButtonType As eExpandButtonType
        Public Property LicenseKey As String
        Public Property NodeHorizontalSpacing As Integer
        Public Property NodeSpacing As Integer
        Public Property NodesConnector As NodeConnector
        Public Property NodeStyle As ElementStyle
        Public Property NodeStyleSelected As ElementStyle

        Public Shadows Event BeforeExpand(sender As Object, e As AdvTreeNodeCancelEventArgs)
        Public Shadows Event AfterExpand(sender As Object, e As AdvTreeNodeEventArgs)
        Public Shadows Event AfterCollapse(sender As Object, e As AdvTreeNodeEventArgs)
        Public Event AfterNodeSelect(sender As Object, e As AdvTreeNodeEventArgs)
        Public Event NodeClick(sender As Object, e As TreeNodeMouseEventArgs)

        Public Sub New()
            Nodes = New NodeCollection(MyBase.Nodes, Function() Me, True)
            MyBase.ImageList = _images
            HideSelection = False
        End Sub

        Public Shadows Property SelectedNode As Node
            Get
                Return TryCast(MyBase.SelectedNode?.Tag, Node)
            End Get
            Set(value As Node)
                MyBase.SelectedNode = value?.TreeNode
            End Set
        End Property

        ''' <summary>Setting it to True repaints the tree.</summary>
        Public Property RefreshRequested As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
                If value Then Invalidate()
            End Set
        End Property

        Friend Sub BindImages(node As Node)
            BindImage(node)
            For Each child In node.Nodes
                BindImages(child)
            Next
        End Sub

        Friend Sub BindImage(node As Node)
            Dim img = node.Image
            ' Images are keyed by object identity, so the same Image object assigned to many nodes
            ' is added to _images once.
            Dim key = If(img Is Nothing, "", Runtime.CompilerServices.RuntimeHelpers.GetHashCode(img).ToString())
            If img IsNot Nothing AndAlso Not _images.Images.ContainsKey(key) Then _images.Images.Add(key, img)
            node.TreeNode.ImageKey = key
            node.TreeNode.SelectedImageKey = key
        End Sub

        Private Shared Function NodeOf(tn As TreeNode) As Node
            Return TryCast(tn?.Tag, Node)
        End Function

        Protected Overrides Sub OnBeforeExpand(e As TreeViewCancelEventArgs)
            MyBase.OnBeforeExpand(e)
            Dim args As New AdvTreeNodeCancelEventArgs(NodeOf(e.Node))
            RaiseEvent BeforeExpand(Me, args)
            e.Cancel = args.Cancel
        End Sub

        Protected Overrides Sub OnAfterExpand(e As TreeViewEventArgs)
            MyBase.OnAfterExpand(e)
            RaiseEvent AfterExpand(Me, New AdvTreeNodeEventArgs(NodeOf(e.Node)))
        End Sub

        Protected Overrides Sub OnAfterCollapse(e As TreeViewEventArgs)
            MyBase.OnAfterCollapse(e)
            RaiseEvent AfterCollapse(Me, New AdvTreeNodeEventArgs(NodeOf(e.Node)))
        End Sub

        Protected Overrides Sub OnAfterSelect(e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            RaiseEvent AfterNodeSelect(Me, New AdvTreeNodeEventArgs(NodeOf(e.Node)))
        End Sub

        Protected Overrides Sub OnNodeMouseClick(e As TreeNodeMouseClickEventArgs)
            MyBase.OnNodeMouseClick(e)
            RaiseEvent NodeClick(Me, New TreeNodeMouseEventArgs(NodeOf(e.Node), e.Button))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
