' Stand-in for the maker's common library WMPCL: icons, the working window, the shell context-menu
' entry, toast messages and the tree's click and context-menu helpers.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports Microsoft.Win32

Namespace WMPCL

    ''' <summary>No imageres.dll or shell icons here: every image is a blank placeholder of the asked size.</summary>
    Public Class MyClsIcon
        Public Enum IconSize
            Small = 16
            Large = 32
        End Enum

        Private Shared Function Blank(size As Integer) As Bitmap
            Dim px = Math.Max(1, CInt(size * FormSetting.GetScalingFactor()))
            Return New Bitmap(px, px)
        End Function

        Public Shared Function GetFileFolderDefaultImage(path As String, size As IconSize) As Image
            Return Blank(size)
        End Function

        Public Shared Function GetSystemImageresDLLImageByDPI(index As Integer, size As Integer) As Image
            Return Blank(size)
        End Function

        Public Shared Function GetSystemImageresDLLIconByDPI(index As Integer, size As Integer) As Icon
            Using bmp = Blank(size)
                Return Icon.FromHandle(bmp.GetHicon())
            End Using
        End Function

        Public Shared Function GetSystemCloseFolderImageByDPI(size As Integer) As Image
            Return Blank(size)
        End Function

        Public Shared Function GetSystemOpenFolderImageByDPI(size As Integer) As Image
            Return Blank(size)
        End Function

        ''' <summary>The image redrawn at width x height scaled by the screen's DPI.</summary>
        Public Shared Function ResizeImageByDPI(image As Image, width As Integer, height As Integer) As Image
            Dim scale = FormSetting.GetScalingFactor()
            Dim result As New Bitmap(Math.Max(1, CInt(width * scale)), Math.Max(1, CInt(height * scale)))
            Using g = Graphics.FromImage(result)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(image, 0, 0, result.Width, result.Height)
            End Using
            Return result
        End Function
    End Class

    ''' <summary>A small window that says the program is working.</summary>
    Public Class frmInitializing
        Inherits Form
        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            StartPosition = FormStartPosition.CenterParent
            ShowInTaskbar = False
            ClientSize = New Size(240, 60)
            Text = "Disk Analyzer"
            Controls.Add(New Label() With {.Text = "Working, please wait...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        End Sub
    End Class

    Public Class ShellContextMenu
        Public Enum EnumItemPosition
            Top
            Bottom
        End Enum

        ''' <summary>
        ''' Get: whether HKCR\fileClass\shell\menuName exists. Set True: writes it with the friendly
        ''' name, icon, position and the command that starts exePath with argumentName and the item
        ''' ("%1" when passItemPath). Set False: removes it.
        ''' </summary>
        Public Shared Property CreateReceiveFileCM(fileClass As String, menuName As String, friendlyName As String, exePath As String,
                                                   argumentName As String, passItemPath As Boolean, position As EnumItemPosition,
                                                   iconPath As String, iconIndex As String, sortOrder As String,
                                                   elevate As Boolean, notifyShell As Boolean) As Boolean
            Get
                Using key = Registry.ClassesRoot.OpenSubKey(fileClass & "\shell\" & menuName)
                    Return key IsNot Nothing
                End Using
            End Get
            Set(value As Boolean)
                Dim keyPath = fileClass & "\shell\" & menuName
                If Not value Then
                    Registry.ClassesRoot.DeleteSubKeyTree(keyPath, False)
                    Return
                End If
                Using key = Registry.ClassesRoot.CreateSubKey(keyPath)
                    key.SetValue("", friendlyName)
                    key.SetValue("Icon", iconPath & "," & iconIndex)
                    key.SetValue("Position", position.ToString())
                    key.SetValue("SortOrder", sortOrder)
                    Using cmd = key.CreateSubKey("command")
                        cmd.SetValue("", $"""{exePath}"" {argumentName}" & If(passItemPath, " ""%1""", ""))
                    End Using
                End Using
            End Set
        End Property
    End Class

    Public Class ShowHelpTip
        ''' <summary>Shows a passing message over the form; disableOwner keeps the form disabled until it is re-enabled.</summary>
        Public Shared Sub ShowToastNotification(owner As Form, message As String, timeout As Integer, position As eToastPosition, disableOwner As Boolean, playSound As Boolean)
            ToastNotification.Show(owner, message, timeout, position)
            If disableOwner Then owner.Enabled = False
        End Sub
    End Class

    Public Class SetAdvTree
        ''' <summary>A left click on a folder node expands it.</summary>
        Public Shared Sub Event_Advtree_NodeClick_ExpandChildNodes(sender As Object, e As TreeNodeMouseEventArgs)
            If e.Button = MouseButtons.Left AndAlso e.Node IsNot Nothing AndAlso e.Node.Nodes.Count > 0 AndAlso Not e.Node.Expanded Then e.Node.Expanded = True
        End Sub
    End Class

    Public Class SetDotNetBar
        ''' <summary>The stand-in bars draw no symbol glyphs, so there is no colour to set.</summary>
        Public Shared Sub SetSymbolIconColor(form As Form)
        End Sub
    End Class

    ''' <summary>A right-click on a tree node selects it and pops up copies of the given buttons.</summary>
    Public Class CreateDevContextMenu
        Private ReadOnly _tree As AdvTree
        Private ReadOnly _buttons As ButtonItem()

        Public Sub New(tree As AdvTree, bar As Bar, contextMenuBar As ContextMenuBar, buttons As ButtonItem())
            _tree = tree
            _buttons = buttons
        End Sub

        Public Sub ContextMenuForAdvTreeNode()
            AddHandler _tree.NodeClick, AddressOf OnNodeClick
        End Sub

        Private Sub OnNodeClick(sender As Object, e As TreeNodeMouseEventArgs)
            If e.Button <> MouseButtons.Right OrElse e.Node Is Nothing Then Return
            _tree.SelectedNode = e.Node
            Dim root As New ButtonItem()
            For Each b In _buttons.Where(Function(x) x.Visible)
                root.SubItems.Add(b.Copy())
            Next
            root.PopupMenu(Control.MousePosition)
        End Sub
    End Class

End Namespace
