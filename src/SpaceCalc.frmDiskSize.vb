' Measures disk usage per directory and shows it as a tree of sizes beside a pie chart, keeping
' one saved scan per drive as XML under the program folder. A scan of a drive, a single folder or
' one branch fills an XmlDocument through Filesystem.DirectoryToXML. RefreshTreeDisplay then
' rebuilds the TreeView from that document using SortChildren, and DrawPieChart charts the
' directory of the selected node. Tree node Tags hold full paths, and FindNode maps a path back to
' its XML element. Slices are added in the same order as the child nodes, which lets SliceToNode
' turn a clicked slice into a tree node. _RefreshTarget decides what RefreshTreeData rescans, and
' every tree selection resets it to Directory, so the order of setting the target and changing the
' selection matters.
Imports System.IO
Imports WMPCL
Namespace SpaceCalc
Partial Public Class frmDiskSize
    ''' <summary>
    ''' Chooses the branch RefreshTreeData takes: Drive rescans and saves the whole drive, Directory
    ''' rescans one branch in place, and SingleDirectory scans the folder in SelectDirectory into a
    ''' new document that is never saved.
    ''' </summary>
    Private Enum RefreshTargets
        Drive = 1
        Directory = 2
        SingleDirectory = 3
    End Enum
    ''' <summary>
    ''' Byte counts are divided by these values for display; GBytes is 1,073,741,824, which still
    ''' fits the enum's Integer base type.
    ''' </summary>
    Private Enum SizeDivisors
        Bytes = 1
        KBytes = 1024
        MBytes = 1024 * 1024
        GBytes = 1024 * 1024 * 1024
    End Enum
    Public Enum SortTypes
        AlphaAsc = 1
        AlphaDesc = 2
        NumericAsc = 3
        NumericDesc = 4
    End Enum
    ''' <summary>
    ''' One sortable entry per child directory. ArrayList.Sort calls CompareTo, and SortChildren
    ''' gives every entry the same SortType, so all comparisons in one sort follow one rule.
    ''' </summary>
    Public Structure XMLSort
        Implements System.IComparable
        Public SortType As SortTypes
        Public Text As String
        Public TotalSize As Long
        Public oXML As System.Xml.XmlNode

        ''' <summary>
        ''' The descending orders swap the operands rather than negating the result. The Select has
        ''' no Case Else, so an entry whose SortType is still zero returns 0 and compares equal to
        ''' everything.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Select Case Me.SortType
                Case SortTypes.AlphaAsc
                    Return Me.Text.CompareTo(CType(obj, XMLSort).Text)
                Case SortTypes.AlphaDesc
                    Return CType(obj, XMLSort).Text.CompareTo(Me.Text)
                Case SortTypes.NumericAsc
                    Return Me.TotalSize.CompareTo(CType(obj, XMLSort).TotalSize)
                Case SortTypes.NumericDesc
                    Return CType(obj, XMLSort).TotalSize.CompareTo(Me.TotalSize)
            End Select
        End Function
    End Structure
    ''' <summary>
    ''' Set by the scan buttons, reset to Directory by every tree selection, and read by
    ''' RefreshTreeData and StartScan.
    ''' </summary>
    Private _RefreshTarget As RefreshTargets
    Private _SizeDivisor As SizeDivisors
    Private _SortType As SortTypes
    ''' <summary>
    ''' Holds the scan as a "root" element whose single child is the scanned top directory. Each
    ''' directory element carries pathname, filesize (its own files, shown as "[Files]") and
    ''' subdirsize attributes.
    ''' </summary>
    Private _TreeXML As System.Xml.XmlDocument
    Private _PieChart As PieChart
    ''' <summary>
    ''' The tree node picked by right-clicking a pie slice. While it is set, the context-menu
    ''' actions use it instead of the tree selection; a right-click on the tree and every scan clear
    ''' it.
    ''' </summary>
    Private _PieSelectedNode As TreeNode
    ''' <summary>
    ''' The folder chosen for a SingleDirectory scan.
    ''' </summary>
    Private SelectDirectory As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitVars()
    End Sub

    Private Sub InitVars()
        ' Each failed check calls End, which stops the whole process before the form is shown.
        If Not WMPCL.DetectWindowsVersion.WindowsVersionOK() Then
            End
        End If

        Me.Text = My.Application.Info.ProductName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor

        If WMPCL.InstanceRunning.InstanceRunning() Then
            MessageBox.Show(Text & " is running!", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If

        Try
            ' DetermineRegistered returns "Registered", "Expired" or any other text, and that
            ' other text is put in the title as the days left. An exception from any of these
            ' checks is shown and then also ends the program.
            Dim sReg As String = WMPCL.MyClsDetermineRegister.DetermineRegistered
            Select Case sReg
                Case Is = "Registered"
                Case Is = "Expired"
                    End
                Case Else
                    Me.Text &= " (Unregistered - " & sReg & " days left" & ")"
            End Select
            If Not WMPCL.StartupPassword.IsDetectPasswordOK() Then
                End
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            End
        End Try

        _TreeXML = New System.Xml.XmlDocument
        _RefreshTarget = RefreshTargets.Drive
        ' The defaults are sizes in MB with the largest directories first.
        _SizeDivisor = SizeDivisors.MBytes
        _SortType = SortTypes.NumericDesc
        _PieChart = New PieChart
        ' The save folder is created here at startup and again when the saved results are removed;
        ' Save in RefreshTreeData needs it to exist.
        If Not Directory.Exists(Application.StartupPath & "\DiskAnalyzerXML") Then
            Directory.CreateDirectory(Application.StartupPath & "\DiskAnalyzerXML")
        End If
    End Sub

    Private Sub frmDiskSize_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Errors while listing drives are swallowed, which leaves the list empty.
        Try
            'load the available drives to the dropdown list
            Filesystem.GetDrives(Me.cboDrives)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmDiskSize_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        'redraw pie chart
        Try
            ' Before any node is selected, SelectedNode is Nothing, so this throws and the empty
            ' Catch skips the redraw.
            DrawPieChart(tvDirectory.SelectedNode.Tag)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' End stops the whole process, including any other open forms.
    ''' </summary>
    Private Sub frmDiskSize_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        End
    End Sub

    Private Sub cboDrives_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDrives.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        Try
            tvDirectory.Nodes.Clear()
            picChart.Image = Nothing
            ' The list holds drive roots as the system names them, e.g. "C:\".
            Dim sDrive As String = cboDrives.Text
            ' Both values come back as text, and the division turns them into a Double. A total of
            ' "100" with "25" free gives 0.25, which is shown as "25.0%".
            Dim lTotal As String = Filesystem.GetTotalSpace(sDrive)
            Dim lFree As String = Filesystem.GetFreeSpace(sDrive)
            Dim sAvailable As String = Format(lFree / lTotal, "0.0%")
            PanelEx2.Text = sDrive
            lblDriveInfo.Text = sDrive & " Total: " & lTotal & " GB; Free: " & lFree & " GB (" _
              & sAvailable & ")"
            ' Loading the saved scan rebuilds the tree, and selecting the first node fires
            ' AfterSelect, which draws its chart. When there is no saved file the tree stays
            ' empty, so Nodes(0) throws and the Catch leaves the view blank.
            LoadFromXML(DriveToFilename(cboDrives.Text))
            tvDirectory.SelectedNode = tvDirectory.Nodes(0)
        Catch ex As Exception
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The drive root without its colon and separators names the file, so "C:\" maps to "C.xml"
    ''' and each drive holds one saved scan.
    ''' </summary>
    Private Function DriveToFilename(ByVal sPath As String) As String
        Return Application.StartupPath & "\DiskAnalyzerXML\" & sPath.TrimEnd(Path.DirectorySeparatorChar, ":"c).Replace(Path.DirectorySeparatorChar, "_"c) & ".xml"
    End Function

    Private Sub LoadFromXML(ByVal sPath As String)
        If File.Exists(sPath) Then
            ' DoEvents lets the status text paint before the blocking load.
            DotNetBarManager1.Bars("statusBar1").Items("LIStatus").Text = "Receiving saved disk data..."
            Application.DoEvents()
            ' With no resolver, DTDs or external entities named in the saved file are not fetched.
            ' Load replaces the whole document, and a malformed file throws to the caller's Catch.
            _TreeXML.XmlResolver = Nothing
            _TreeXML.Load(sPath)
            RefreshTreeDisplay()
            DotNetBarManager1.Bars("statusBar1").Items("LIStatus").Text = "Saved disk data received completely."
            Application.DoEvents()
        Else
            DotNetBarManager1.Bars("statusBar1").Items("LIStatus").Text = "Not found saved disk data, please click Analyze button to analyze disk."
            ' The previous drive's scan is dropped, so it is neither shown nor saved for this drive.
            _TreeXML = New System.Xml.XmlDocument
            Application.DoEvents()
        End If
    End Sub

    Private Sub btnRescan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRescan.Click
        ' Picking a drive leaves a tree node selected, which would make this a branch rescan, so
        ' StartScan clears the selection before scanning.
        _RefreshTarget = RefreshTargets.Drive
        StartScan()
    End Sub

    Private Sub StartScan()
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Mono's TreeView selects each next node while it clears, and AfterSelect would turn the
            ' target into Directory, so the target is kept across the clear. It also keeps a selected
            ' child node after the clear, which RefreshTreeData would take for a branch rescan.
            Dim target As RefreshTargets = _RefreshTarget
            tvDirectory.Nodes.Clear()
            tvDirectory.SelectedNode = Nothing
            _RefreshTarget = target
            picChart.Image = Nothing
            ' The chart stays disabled while the scan runs and is enabled again only if the scan
            ' finishes without an exception.
            picChart.Enabled = False
            ' Cleared so that RefreshTreeData does not take its path from a node of the tree that
            ' was just removed.
            _PieSelectedNode = Nothing
            RefreshTreeData()
            ' Only a drive scan is saved, so only it reports a saved result. This is read before the
            ' selection below, whose AfterSelect sets the target to Directory.
            If _RefreshTarget = RefreshTargets.Drive Then
                DotNetBarManager1.Bars("statusBar1").Items("LIStatus").Text = cboDrives.Text & " analyzed completely and the result saved!"

            End If
            ' Selecting the first node fires AfterSelect, which draws the chart and sets the
            ' target back to Directory.
            tvDirectory.SelectedNode = tvDirectory.Nodes(0)
            picChart.Enabled = True
        Catch ex As Exception
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub llAnalyzeDir_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llAnalyzeDir.LinkClicked
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                SelectDirectory = FolderBrowserDialog1.SelectedPath
                ' StartScan clears the tree selection, so RefreshTreeData keeps this target and
                ' scans SelectDirectory into a new, unsaved document.
                _RefreshTarget = RefreshTargets.SingleDirectory
                StartScan()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub tvDirectory_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvDirectory.AfterSelect
        _RefreshTarget = RefreshTargets.Directory
        ' A "[Files]" node carries the path of its own directory, so selecting it charts that
        ' directory.
        PanelEx2.Text = tvDirectory.SelectedNode.Tag
        DrawPieChart(tvDirectory.SelectedNode.Tag)
    End Sub

    Private Sub DrawPieChart(ByVal sPath As String)
        ' The values are cleared before each draw, so repeated redraws from resize or the splitter
        ' do not stack up slices.
        _PieChart.ClearValues()
        SetPiechartValues(sPath)
        _PieChart.DrawChart(picChart)
    End Sub

    Private Sub SetPiechartValues(ByVal sPath As String)
        ' FindNode("") returns the "root" element, so for the top level the node and its child
        ' list are swapped for those of the scanned top directory.
        Dim xmlNode As System.Xml.XmlNode = FindNode(sPath)
        Dim childXMLList As ArrayList = SortChildren(xmlNode)
        Dim lngDirLen As Long = 0
        lngDirLen = 0

        If sPath = "" Then
            xmlNode = xmlNode.ChildNodes(0) 'get the content, root node is useless
            childXMLList = SortChildren(xmlNode)
        End If

        ' Slice 0 is the directory's own files, followed by one slice per subdirectory in
        ' SortChildren order. This is the same order the tree uses, and SliceToNode depends on the
        ' two matching.
        lngDirLen = Convert.ToInt64(xmlNode.Attributes("filesize").Value)
        ' For the scanned top directory "[Files]" is always added, even at zero, because the tree
        ' always shows that node at the top level.
        If lngDirLen > 0 Or xmlNode.ParentNode.Name = "root" Then
            _PieChart.AddValue("[Files]", lngDirLen)
        End If

        Dim childXMLSort As XMLSort
        For Each clsChildXML As Object In childXMLList
            childXMLSort = clsChildXML
            _PieChart.AddValue(childXMLSort.Text, childXMLSort.TotalSize)
        Next
    End Sub

    Private Sub tvDirectory_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvDirectory.MouseDown
        If e.Button = MouseButtons.Right Then
            Dim oNode As TreeNode
            ' GetNodeAt returns Nothing over empty space, which clears the selection and shows no
            ' menu.
            oNode = tvDirectory.GetNodeAt(e.X, e.Y)
            tvDirectory.SelectedNode = oNode
            If Not (oNode Is Nothing) Then
                ' Cleared so the menu acts on the tree node just clicked and not on an earlier pie
                ' slice.
                _PieSelectedNode = Nothing
                CMSTreeviewPopup.Show(tvDirectory, New Point(e.X, e.Y))
            End If
        End If
    End Sub

    Private Sub RefreshTreeData()
        Dim strDrive As String = cboDrives.Text
        ' Any selected node forces a branch rescan, whatever target was set, so StartScan clears
        ' the selection when a full or folder scan is wanted.
        If Not (tvDirectory.SelectedNode Is Nothing) Then
            _RefreshTarget = RefreshTargets.Directory
        End If
        If _RefreshTarget = RefreshTargets.Directory Then
            Dim oXMLNode As System.Xml.XmlNode
            Dim oXMLParent As System.Xml.XmlNode
            Dim strPath As String
            If Not (_PieSelectedNode Is Nothing) Then
                strPath = _PieSelectedNode.Tag
            Else
                strPath = tvDirectory.SelectedNode.Tag
            End If

            oXMLNode = FindNode(strPath)
            oXMLParent = oXMLNode.ParentNode
            ' The old element is removed, and DirectoryToXML scans the path again under the same
            ' parent. Its new place among the siblings does not matter, because SortChildren
            ' reorders them for display.
            oXMLParent.RemoveChild(oXMLNode)
            Filesystem.DirectoryToXML(strPath, oXMLParent, DotNetBarManager1.Bars("statusBar1").Items("LIStatus"))
            ' Only the drive's own scan is saved; a single-folder scan stays in memory, as below.
            If _TreeXML.DocumentElement.FirstChild.Attributes("pathname").Value = strDrive Then _TreeXML.Save(DriveToFilename(strDrive))
            ' Passing the path makes AddTreeViewChildNodes expand and reselect the rescanned node.
            RefreshTreeDisplay(strPath)
        ElseIf _RefreshTarget = RefreshTargets.Drive Then
            Dim oXML As System.Xml.XmlDocument
            Dim oXMLNode As System.Xml.XmlNode
            oXML = New System.Xml.XmlDocument
            oXMLNode = oXML.CreateElement("root")
            Filesystem.DirectoryToXML(strDrive, oXMLNode, DotNetBarManager1.Bars("statusBar1").Items("LIStatus"))
            oXML.AppendChild(oXMLNode)
            _TreeXML = oXML
            ' Saving right away lets LoadFromXML bring this scan back the next time the drive is
            ' picked.
            _TreeXML.Save(DriveToFilename(strDrive))
            RefreshTreeDisplay()
        Else
            Dim oXML As System.Xml.XmlDocument
            Dim oXMLNode As System.Xml.XmlNode
            oXML = New System.Xml.XmlDocument
            oXMLNode = oXML.CreateElement("root")
            Filesystem.DirectoryToXML(SelectDirectory, oXMLNode, DotNetBarManager1.Bars("statusBar1").Items("LIStatus"))
            oXML.AppendChild(oXMLNode)
            _TreeXML = oXML
            RefreshTreeDisplay()
        End If
        ' Clears the status item that was handed to DirectoryToXML.
        DotNetBarManager1.Bars("statusBar1").Items("LIStatus").Text = ""
    End Sub

    ''' <summary>
    ''' Walks down from the "root" element by path prefixes. "C:\Windows\System32" splits into "C:",
    ''' "Windows" and "System32", and these give the prefixes "C:\", "C:\Windows" and
    ''' "C:\Windows\System32". At each prefix it moves into the child whose pathname equals it; when
    ''' none matches it stays where it is, so a folder scan of "D:\Data" matches only at its last
    ''' prefix. An unmatched path returns the deepest element reached.
    ''' </summary>
    Private Function FindNode(ByVal sPath As String) As System.Xml.XmlNode
        Dim oReturn As System.Xml.XmlNode
        Dim i As Short
        Dim strPathParts As System.Array = sPath.Split(System.IO.Path.DirectorySeparatorChar)
        Dim strCurrent As String = ""
        ' An empty path yields only the prefix "\". When no top directory has that pathname, the
        ' "root" element itself is returned.
        oReturn = _TreeXML.ChildNodes(0)
        For i = 0 To strPathParts.Length - 1
            ' The first part gets a trailing separator, turning "C:" into the root form "C:\". The
            ' second part is appended without another separator, and each later part with one.
            If strCurrent = "" Then
                strCurrent = strPathParts(i) & System.IO.Path.DirectorySeparatorChar
            ElseIf i > 1 Then
                strCurrent = strCurrent & System.IO.Path.DirectorySeparatorChar & strPathParts(i)
            Else
                strCurrent = strCurrent & strPathParts(i)
            End If
            For Each oChildNode As System.Xml.XmlNode In oReturn.ChildNodes
                If oChildNode.Attributes("pathname").Value = strCurrent Then
                    oReturn = oChildNode
                    Exit For
                End If
            Next
        Next
        Return oReturn
    End Function

    ''' <summary>
    ''' Each child's total is filesize plus subdirsize, and its name is the text after the last
    ''' separator, so "C:\Windows" becomes "Windows". The list holds boxed XMLSort copies, so
    ''' callers cast each item back.
    ''' </summary>
    Private Function SortChildren(ByVal oXMLNode As System.Xml.XmlNode) As ArrayList
        Dim childXMLList As ArrayList = New ArrayList
        Dim lngTheseFiles As Long = 0
        lngTheseFiles = 0
        Dim lngChildDirLen As Long
        Dim childXMLSort As XMLSort
        Dim astrPath As System.Array
        For Each oChildXML As System.Xml.XmlNode In oXMLNode.ChildNodes
            astrPath = oChildXML.Attributes("pathname").Value.Split(System.IO.Path.DirectorySeparatorChar)
            lngTheseFiles = Convert.ToInt64(oChildXML.Attributes("filesize").Value)
            lngChildDirLen = Convert.ToInt64(oChildXML.Attributes("subdirsize").Value) + lngTheseFiles
            childXMLSort.SortType = _SortType
            childXMLSort.TotalSize = lngChildDirLen
            childXMLSort.Text = astrPath(astrPath.Length - 1)
            childXMLSort.oXML = oChildXML
            childXMLList.Add(childXMLSort)
        Next
        ' The sort uses the current _SortType, so a change of sort only shows after the tree is
        ' rebuilt.
        childXMLList.Sort()
        Return childXMLList
    End Function

    Private Sub AddTreeViewChildNodes(ByVal parent_nodes As TreeNodeCollection, ByVal xml_node As System.Xml.XmlNode, ByVal ExpandedPath As String)
        Dim sSizeFormat As String = ""
        Dim strSize As String = "0.00"
        ' Bytes are shown as whole numbers and the other units with two decimals.
        Select Case _SizeDivisor
            Case SizeDivisors.Bytes
                sSizeFormat = "Byte"
                strSize = "0"
            Case SizeDivisors.KBytes
                sSizeFormat = "KB"
            Case SizeDivisors.MBytes
                sSizeFormat = "MB"
            Case SizeDivisors.GBytes
                sSizeFormat = "GB"
        End Select
        ' The "root" element gets no node of its own. The Else branch passes its single child with
        ' the same collection, so the top directory's "[Files]" node and its subdirectories appear
        ' at the top level.
        If Not xml_node.Name = "root" Then
            Dim lngTheseFiles As Long = 0
            Dim lngChildDirLen As Double = 0
            lngTheseFiles = Convert.ToInt64(xml_node.Attributes("filesize").Value)
            ' "/" yields a Double, so 1,572,864 bytes in MB gives 1.5. That is formatted as "1.50"
            ' and padded to 8 characters so the sizes line up.
            lngChildDirLen = lngTheseFiles / _SizeDivisor
            Dim nodTreeNode As TreeNode
            Dim sDirLen As String
            ' This is the same rule SetPiechartValues uses, which keeps each child node's index
            ' equal to its pie slice index.
            If lngChildDirLen > 0 Or xml_node.ParentNode.Name = "root" Then
                sDirLen = lngChildDirLen.ToString(strSize).PadLeft(8, " ")
                sDirLen = sDirLen & " " & sSizeFormat & " [Files]"
                nodTreeNode = parent_nodes.Add(sDirLen)
                nodTreeNode.ImageIndex = 0
                nodTreeNode.SelectedImageIndex = 0
                nodTreeNode.Tag = xml_node.Attributes("pathname").Value
            End If

            Dim childXMLList As ArrayList = SortChildren(xml_node)
            Dim childXMLSort As XMLSort
            Dim oXML As System.Xml.XmlNode
            For Each clsChildXML As Object In childXMLList
                childXMLSort = clsChildXML
                oXML = childXMLSort.oXML
                lngChildDirLen = childXMLSort.TotalSize / _SizeDivisor
                sDirLen = lngChildDirLen.ToString(strSize).PadLeft(8, " ")
                sDirLen = sDirLen & " " & sSizeFormat & " " & childXMLSort.Text
                nodTreeNode = parent_nodes.Add(sDirLen)
                nodTreeNode.ImageIndex = 1
                nodTreeNode.SelectedImageIndex = 2
                nodTreeNode.Tag = oXML.Attributes("pathname").Value
                ' Only directory nodes are compared against ExpandedPath, not "[Files]" nodes.
                ' Selecting the match fires AfterSelect.
                If nodTreeNode.Tag = ExpandedPath Then
                    nodTreeNode.EnsureVisible()
                    nodTreeNode.Expand()
                    tvDirectory.SelectedNode = nodTreeNode
                End If
                ' Recurses into every directory, so the whole scan becomes nodes in one pass.
                AddTreeViewChildNodes(nodTreeNode.Nodes, oXML, ExpandedPath)
            Next
        Else
            AddTreeViewChildNodes(parent_nodes, xml_node.ChildNodes(0), ExpandedPath)
        End If
    End Sub

    Private Sub mnuRescanBranch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRescanBranch.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            ' With a node selected this is a branch rescan of that node, or of the pie-chosen node
            ' when one is set. An exception, such as from a path that no longer exists, is
            ' reported instead of passed on.
            RefreshTreeData()
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show("Maybe the file or directory changed, please rescan this branch or partition!", "Information", _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    Private Sub mnuExplore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExplore.Click
        Try
            Dim strPath As String
            If Not (_PieSelectedNode Is Nothing) Then
                strPath = _PieSelectedNode.Tag
            Else
                strPath = tvDirectory.SelectedNode.Tag
            End If
            ' Explorer's /select switch opens the parent folder with this item highlighted, while
            ' mnuOpen opens the folder itself.
            System.Diagnostics.Process.Start("explorer", "/e, /select, " & strPath)
        Catch ex As Exception
            MessageBox.Show("Maybe the file or directory changed, please rescan this branch or partition!", "Information", _
                  MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        Try
            Dim strPath As String
            If Not (_PieSelectedNode Is Nothing) Then
                strPath = _PieSelectedNode.Tag
            Else
                strPath = tvDirectory.SelectedNode.Tag
            End If
            System.Diagnostics.Process.Start("explorer", "/e, " & strPath)
        Catch ex As Exception
            MessageBox.Show("Maybe the file or directory changed, please rescan this branch or partition!", "Information", _
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub
    ''' <summary>
    ''' The last tooltip text shown. The tooltip is reset only when the pointer reaches another
    ''' slice, not on every mouse move.
    ''' </summary>
    Private TipCurrentItem As String

    Private Sub picChart_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChart.MouseMove
        If Not picChart.Image Is Nothing Then
            ' SelectSlice returns -1 when the point is on no slice.
            Dim oSlice As Integer = _PieChart.SelectSlice(e.X, e.Y, picChart)
            Try
                If oSlice > -1 Then
                    Dim oNode As TreeNode = SliceToNode(oSlice)
                    ' The tooltip shows the node's label, which holds both the size with its unit
                    ' and the name.
                    If TipCurrentItem <> oNode.Text.Trim() Then
                        TipCurrentItem = oNode.Text.Trim()
                        ttGraph.SetToolTip(picChart, TipCurrentItem)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub picChart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChart.MouseDown
        If Not picChart.Image Is Nothing Then
            Dim oSlice As Integer = _PieChart.SelectSlice(e.X, e.Y, picChart)
            Try
                If e.Button = MouseButtons.Left Then
                    If oSlice = -1 Then
                        Exit Sub
                    End If
                    ' Selecting the node fires AfterSelect, which redraws the chart for that
                    ' directory, so a left click drills down one level.
                    Dim oNode As TreeNode = SliceToNode(oSlice)
                    PanelEx2.Text = oNode.Tag
                    tvDirectory.Focus()
                    tvDirectory.SelectedNode = oNode
                    oNode.Expand()
                    oNode.EnsureVisible()
                ElseIf e.Button = MouseButtons.Right AndAlso oSlice <> -1 Then
                    If oSlice = -1 Then
                        _PieSelectedNode = Nothing
                    Else
                        ' The menu handlers then act on this node instead of on the tree
                        ' selection.
                        _PieSelectedNode = SliceToNode(oSlice)
                        CMSTreeviewPopup.Show(picChart, New Point(e.X, e.Y))
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Maps a slice index to the tree node shown for it. With no selection it starts at the first
    ''' top-level node, which is the top directory's "[Files]" node. From a "[Files]" node, slice 0
    ''' is that node and slice n is its nth following sibling. From a directory node, slice n is
    ''' child n, because a "[Files]" child, when present, is both child 0 and slice 0. Any failure
    ''' is swallowed, and the node reached so far, possibly Nothing, is returned.
    ''' </summary>
    Private Function SliceToNode(ByVal SliceNumber As Integer) As TreeNode
        Dim oNode As TreeNode = Nothing
        Dim sub_count As Short
        If tvDirectory.SelectedNode Is Nothing Then
            Try
                oNode = tvDirectory.Nodes(0)
            Catch ex As Exception
            End Try
        Else
            oNode = tvDirectory.SelectedNode
        End If
        Try
            If oNode.Text.IndexOf("[Files]") > -1 Then
                For sub_count = 1 To SliceNumber
                    oNode = oNode.NextNode
                Next
            Else
                oNode = oNode.Nodes(SliceNumber)
            End If
        Catch ex As Exception
        End Try
        Return oNode
    End Function

    Private Sub DotNetBarManager1_ItemClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DotNetBarManager1.ItemClick
        Dim oitemClicked As DevComponents.DotNetBar.BaseItem = sender
        ' Design-time system items and unnamed items are ignored.
        If oitemClicked Is Nothing Or oitemClicked.Name = "" Or oitemClicked.SystemItem = True Then
            Exit Sub
        End If
        Dim sName As String = sender.Name.ToString
        If sName = "BIByte" Then
            UncheckUnitItems()
            CType(DotNetBarManager1.GetItem("BIByte"), DevComponents.DotNetBar.ButtonItem).Checked = True
            CType(DotNetBarManager1.GetItem("BIShowType"), DevComponents.DotNetBar.ButtonItem).Text = "Display in Bytes"
            _SizeDivisor = SizeDivisors.Bytes
        ElseIf sName = "BIKB" Then
            UncheckUnitItems()
            CType(DotNetBarManager1.GetItem("BIKB"), DevComponents.DotNetBar.ButtonItem).Checked = True
            CType(DotNetBarManager1.GetItem("BIShowType"), DevComponents.DotNetBar.ButtonItem).Text = "Display in K Bytes"
            _SizeDivisor = SizeDivisors.KBytes
        ElseIf sName = "BIMB" Then
            UncheckUnitItems()
            CType(DotNetBarManager1.GetItem("BIMB"), DevComponents.DotNetBar.ButtonItem).Checked = True
            CType(DotNetBarManager1.GetItem("BIShowType"), DevComponents.DotNetBar.ButtonItem).Text = "Display in M Bytes"
            _SizeDivisor = SizeDivisors.MBytes
        ElseIf sName = "BIGB" Then
            UncheckUnitItems()
            CType(DotNetBarManager1.GetItem("BIGB"), DevComponents.DotNetBar.ButtonItem).Checked = True
            CType(DotNetBarManager1.GetItem("BIShowType"), DevComponents.DotNetBar.ButtonItem).Text = "Display in G Bytes"
            _SizeDivisor = SizeDivisors.GBytes
        ElseIf sName = "BIAZ" Then
            ' The sort items act as one group: clicking the one already checked changes nothing
            ' but still leads to the rebuild below.
            If CType(DotNetBarManager1.GetItem("BIAZ"), DevComponents.DotNetBar.ButtonItem).Checked = False Then
                CType(DotNetBarManager1.GetItem("BIAZ"), DevComponents.DotNetBar.ButtonItem).Checked = True
                CType(DotNetBarManager1.GetItem("BIZA"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BI09"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BI90"), DevComponents.DotNetBar.ButtonItem).Checked = False
                _SortType = SortTypes.AlphaAsc
            End If
        ElseIf sName = "BIZA" Then
            If CType(DotNetBarManager1.GetItem("BIZA"), DevComponents.DotNetBar.ButtonItem).Checked = False Then
                CType(DotNetBarManager1.GetItem("BIZA"), DevComponents.DotNetBar.ButtonItem).Checked = True
                CType(DotNetBarManager1.GetItem("BIAZ"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BI09"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BI90"), DevComponents.DotNetBar.ButtonItem).Checked = False
                _SortType = SortTypes.AlphaDesc
            End If
        ElseIf sName = "BI09" Then
            If CType(DotNetBarManager1.GetItem("BI09"), DevComponents.DotNetBar.ButtonItem).Checked = False Then
                CType(DotNetBarManager1.GetItem("BI09"), DevComponents.DotNetBar.ButtonItem).Checked = True
                CType(DotNetBarManager1.GetItem("BIAZ"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BIZA"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BI90"), DevComponents.DotNetBar.ButtonItem).Checked = False
                _SortType = SortTypes.NumericAsc
            End If
        ElseIf sName = "BI90" Then
            If CType(DotNetBarManager1.GetItem("BI90"), DevComponents.DotNetBar.ButtonItem).Checked = False Then
                CType(DotNetBarManager1.GetItem("BI90"), DevComponents.DotNetBar.ButtonItem).Checked = True
                CType(DotNetBarManager1.GetItem("BIAZ"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BIZA"), DevComponents.DotNetBar.ButtonItem).Checked = False
                CType(DotNetBarManager1.GetItem("BI09"), DevComponents.DotNetBar.ButtonItem).Checked = False
                _SortType = SortTypes.NumericDesc
            End If
        ElseIf sName = "BIRemoveXML" Then
            If MessageBox.Show("Are you sure to delete all the saved disk-analyze results?", "Confirm", _
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Try
                    ' Only the saved files are removed; the scan in memory and the tree stay as
                    ' they are.
                    Directory.Delete(Application.StartupPath & "\DiskAnalyzerXML", True)
                    Directory.CreateDirectory(Application.StartupPath & "\DiskAnalyzerXML")
                    Application.DoEvents()
                    MessageBox.Show("The saved data deleted!", "Finish", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try
            End If
            ' Skips the rebuild below, since no display setting changed.
            Exit Sub
        ElseIf sName = "BIExit" Then
            End
        End If
        Try
            ' A unit or sort change rebuilds the tree from _TreeXML without rescanning and then
            ' resets the selection to the first node. With no scan loaded this throws and is
            ' ignored.
            RefreshTreeDisplay()
            tvDirectory.SelectedNode = tvDirectory.Nodes(0)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The unit items form one group, and the caller checks only the clicked item afterwards.
    ''' </summary>
    Private Sub UncheckUnitItems()
        CType(DotNetBarManager1.GetItem("BIByte"), DevComponents.DotNetBar.ButtonItem).Checked = False
        CType(DotNetBarManager1.GetItem("BIKB"), DevComponents.DotNetBar.ButtonItem).Checked = False
        CType(DotNetBarManager1.GetItem("BIMB"), DevComponents.DotNetBar.ButtonItem).Checked = False
        CType(DotNetBarManager1.GetItem("BIGB"), DevComponents.DotNetBar.ButtonItem).Checked = False
    End Sub
    Private Sub ExpandableSplitter1_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles ExpandableSplitter1.SplitterMoved
        'redraw pie chart
        Try
            ' As on resize, having no selection makes this throw and the redraw is skipped.
            DrawPieChart(tvDirectory.SelectedNode.Tag)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RefreshTreeDisplay()
        ' An empty path means the top directory, so nothing is expanded and the chart shows the
        ' whole scan.
        RefreshTreeDisplay("")
    End Sub

    Private Sub RefreshTreeDisplay(ByVal sPath As String)
        ' An empty document leaves the current tree untouched, and DrawPieChart then throws to the
        ' caller.
        If _TreeXML.ChildNodes.Count > 0 Then
            tvDirectory.Nodes.Clear()
            AddTreeViewChildNodes(tvDirectory.Nodes, _TreeXML.ChildNodes(0), sPath)
        End If
        ' Covers rebuilds where no node matched sPath and therefore nothing was selected to
        ' trigger AfterSelect.
        DrawPieChart(sPath)
    End Sub
End Class
End Namespace
