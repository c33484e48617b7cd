' Stand-in for the DotNetBar control suite (DevComponents.DotNetBar): tool bars, status bars,
' the bar manager that loads bar definitions, dock sites and toast messages, built on Windows Forms.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml

Namespace DevComponents.DotNetBar

    ''' <summary>A tool bar or status bar that shows its Items.</summary>
    Public Class Bar
        Inherits ToolStrip
        Implements ISupportInitialize

        Public Shadows ReadOnly Property Items As New SubItemsCollection()
        Public Property BarType As eBarType
        Public Property IsMaximized As Boolean
        Public Property Stretch As Boolean
        Public Property Style As eDotNetBarStyle

        Public Sub New()
            MyBase.New(New ToolStripItem() {})
            GripStyle = ToolStripGripStyle.Hidden
            Items.Changed = AddressOf RefreshItems
        End Sub

        Private Sub RefreshItems()
            BaseItem.FillViews(MyBase.Items, Items, False)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Holds items that are shown only as pop-up menus; the bar itself stays hidden.</summary>
    Public Class ContextMenuBar
        Inherits Bar
        Public Sub New()
            Visible = False
        End Sub
    End Class

    Public Class DockSite
        Inherits Panel
        Public Property BackgroundImageAlpha As Byte
    End Class

    ''' <summary>
    ''' Loads the bars named in the XML file DefinitionName (looked up beside the program and beside
    ''' the parent form's assembly) onto the dock sites, and raises ItemClick for their buttons.
    ''' File layout: &lt;dotnetbar&gt;&lt;bar name dock="top|bottom"&gt; with nested &lt;button name text
    ''' checked&gt; and &lt;label name text&gt; elements.
    ''' </summary>
    Public Class DotNetBarManager
        Inherits Component

        Private _parentForm As Form
        Private _bars As Dictionary(Of String, Bar)
        Private ReadOnly _allItems As New Dictionary(Of String, BaseItem)
        ''' <summary>
        ''' The shortcuts listed here are only stored in this stub and none are dispatched to items,
        ''' whereas DotNetBar's manager routes listed shortcuts to its items.
        ''' </summary>
        Public ReadOnly Property AutoDispatchShortcuts As New List(Of eShortcut)
        Public Property DefinitionName As String
        Public Property Style As eDotNetBarStyle
        Public Property TopDockSite As DockSite
        Public Property BottomDockSite As DockSite
        ''' <summary>
        ''' LeftDockSite and RightDockSite are never used here: EnsureLoaded puts every bar whose
        ''' dock attribute is not "bottom" on the top site.
        ''' </summary>
        Public Property LeftDockSite As DockSite
        Public Property RightDockSite As DockSite
        Public Event ItemClick As EventHandler

        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub

        Public Property ParentForm As Form
            Get
                Return _parentForm
            End Get
            Set(value As Form)
                _parentForm = value
                If value IsNot Nothing Then AddHandler value.Load, Sub() EnsureLoaded()
            End Set
        End Property

        Public ReadOnly Property Bars(name As String) As Bar
            Get
                EnsureLoaded()
                Dim b As Bar = Nothing
                _bars.TryGetValue(name, b)
                Return b
            End Get
        End Property

        Public Function GetItem(name As String) As BaseItem
            EnsureLoaded()
            Dim it As BaseItem = Nothing
            _allItems.TryGetValue(name, it)
            Return it
        End Function

        Private Sub EnsureLoaded()
            If _bars IsNot Nothing Then Return
            _bars = New Dictionary(Of String, Bar)
            Dim file = FindDefinition()
            If file Is Nothing Then Return
            Dim doc As New XmlDocument()
            doc.Load(file)
            For Each barEl As XmlElement In doc.DocumentElement.SelectNodes("bar")
                Dim bar As New Bar() With {.Name = barEl.GetAttribute("name"), .Dock = DockStyle.Fill}
                bar.Items.AddRange(ReadItems(barEl))
                _bars(bar.Name) = bar
                Dim site = If(barEl.GetAttribute("dock") = "bottom", BottomDockSite, TopDockSite)
                If site IsNot Nothing Then
                    site.Height = Math.Max(site.Height, bar.PreferredSize.Height)
                    site.Controls.Add(bar)
                End If
            Next
        End Sub

        Private Function FindDefinition() As String
            If String.IsNullOrEmpty(DefinitionName) Then Return Nothing
            Dim dirs As New List(Of String) From {AppDomain.CurrentDomain.BaseDirectory}
            If _parentForm IsNot Nothing Then dirs.Add(Path.GetDirectoryName(_parentForm.GetType().Assembly.Location))
            Return dirs.Select(Function(d) Path.Combine(d, DefinitionName)).FirstOrDefault(AddressOf File.Exists)
        End Function

        Private Function ReadItems(parent As XmlElement) As BaseItem()
            Dim list As New List(Of BaseItem)
            For Each el As XmlElement In parent.ChildNodes.OfType(Of XmlElement)()
                Dim it As BaseItem
                If el.Name = "label" Then
                    it = New LabelItem() With {.Stretch = True}
                Else
                    Dim b As New ButtonItem() With {.Checked = el.GetAttribute("checked") = "true"}
                    b.SubItems.AddRange(ReadItems(el))
                    AddHandler b.Click, Sub(s, e) RaiseEvent ItemClick(s, e)
                    it = b
                End If
                it.Name = el.GetAttribute("name")
                it.Text = el.GetAttribute("text")
                it.BeginGroup = el.GetAttribute("group") = "true"
                _allItems(it.Name) = it
                list.Add(it)
            Next
            Return list.ToArray()
        End Function
    End Class

    ''' <summary>A passing message shown over the middle of a form.</summary>
    Public Class ToastNotification
        Private Const ToastName As String = "ToastNotification"

        ''' <summary>
        ''' The position argument is ignored in this stub and the toast is always centred on parent,
        ''' while DotNetBar places it according to eToastPosition.
        ''' </summary>
        Public Shared Sub Show(parent As Control, message As String, timeoutInterval As Integer, position As eToastPosition)
            Close(parent)
            Dim toast As New Label() With {.Name = ToastName, .Text = message, .AutoSize = True, .Padding = New Padding(12),
                .BackColor = Color.FromArgb(64, 64, 64), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
            parent.Controls.Add(toast)
            toast.Location = New Point(Math.Max(0, (parent.ClientSize.Width - toast.Width) \ 2), Math.Max(0, (parent.ClientSize.Height - toast.Height) \ 2))
            toast.BringToFront()
            Dim timer As New Timer() With {.Interval = Math.Max(1, timeoutInterval)}
            AddHandler timer.Tick, Sub()
                                       timer.Dispose()
                                       If Not toast.IsDisposed Then toast.Dispose()
                                   End Sub
            timer.Start()
        End Sub

        Public Shared Sub Close(parent As Control)
            For Each c In parent.Controls.Find(ToastName, False)
                c.Dispose()
            Next
        End Sub
    End Class

End Namespace
