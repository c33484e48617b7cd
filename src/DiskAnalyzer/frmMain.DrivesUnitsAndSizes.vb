Imports DevComponents.AdvTree
Imports DevComponents.Charts
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports WMPCL.VolumeFilesystemScanner
Imports WMPCL.MyClsIcon
Imports WMPCL

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits Form

#Region "Change Node Based Size"

    ''' <summary>
    ''' Enable the folder-up and rescan actions only when the current selection allows them.
    ''' </summary>
    Private Sub SetControlStatus()
        If atDirectory.Nodes.Count = 0 OrElse atDirectory.SelectedNode Is Nothing Then
            btnxFolderUp.Enabled = False
            biRescanBranch.Enabled = False
        Else
            ' Folder-up is enabled only when a parent path can be resolved for the selection.
            btnxFolderUp.Enabled = Not String.IsNullOrEmpty(GetFolderUpPath(atDirectory.SelectedNode, Nothing))
            biRescanBranch.Enabled = CanRescanSelectedBranch()
        End If
    End Sub

    ''' <summary>
    ''' Can the given node be rescanned as a sub-branch (rescan only that folder, tag = folder path).
    ''' </summary>
    Private Function CanRescanBranch(node As Node) As Boolean
        If node Is Nothing Then Return False
        ' Without a scan root there is nothing to rescan against.
        If String.IsNullOrEmpty(_currentRootPath) Then Return False
        Dim nodeTag = TryCast(node.Tag, String)
        If String.IsNullOrWhiteSpace(nodeTag) Then Return False

        ' A [Files] node is rescanned through its parent folder, so it needs the parent's tag to
        ' be a rooted path.
        If IsFilesNode(node) Then
            Dim parentPath = TryCast(node.Parent?.Tag, String)
            Return Not String.IsNullOrWhiteSpace(parentPath) AndAlso Path.IsPathRooted(parentPath)
        End If

        Return Path.IsPathRooted(nodeTag)
    End Function

    ''' <summary>
    ''' Can the currently selected tree node be rescanned as a sub-branch (used for button/menu state).
    ''' </summary>
    Private Function CanRescanSelectedBranch() As Boolean
        Return CanRescanBranch(atDirectory.SelectedNode)
    End Function

    ''' <summary>
    ''' Can the pie slice menu rescan the given slice path (folder under current root).
    ''' </summary>
    Private Function CanRescanPieSlice(tag As String) As Boolean
        If String.IsNullOrEmpty(tag) Then Return False
        ' Tags containing "|ext:" and tags ending in [Files] are not folder paths, so they cannot
        ' be rescanned.
        If tag.IndexOf("|ext:", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
        If tag.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not Path.IsPathRooted(tag) Then Return False
        If String.IsNullOrEmpty(_currentRootPath) Then Return False

        Dim slicePath As String
        Dim rootPath As String
        Try
            ' GetFullPath normalises both sides and TrimEnd strips the trailing separator from
            ' both, so C:\ and C: compare equal; an invalid path throws and counts as not
            ' rescannable.
            slicePath = Path.GetFullPath(tag).TrimEnd("\"c)
            rootPath = Path.GetFullPath(_currentRootPath).TrimEnd("\"c)
        Catch
            Return False
        End Try
        ' The scan root itself is never offered as a slice rescan.
        If String.Equals(slicePath, rootPath, StringComparison.OrdinalIgnoreCase) Then Return False
        ' The second test accepts any path that starts with the root text, so it also covers
        ' everything the separator-based test accepts.
        Return slicePath.StartsWith(rootPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) OrElse _
               slicePath.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Ensure tree has a node for the given slice path; lazy-expand parent if needed.</summary>
    Private Function EnsureTreeNodeForSlice(slicePath As String) As Node
        If String.IsNullOrEmpty(slicePath) Then Return Nothing
        Dim n = FindNodeByPath(atDirectory.Nodes, slicePath)
        If n IsNot Nothing Then Return n

        Dim selected = atDirectory.SelectedNode
        If selected Is Nothing Then Return Nothing

        ' A lazy node holds exactly one placeholder child whose text is strLoading and keeps its
        ' data in DataKey. Only the selected node is expanded, so a slice deeper than its direct
        ' children is still not found.
        If selected.Nodes.Count = 1 AndAlso selected.Nodes(0).Text = strLoading _
            AndAlso TypeOf selected.DataKey Is LazyTreeData Then

            Dim data = DirectCast(selected.DataKey, LazyTreeData)
            ' Without a token source the build cannot be cancelled; on cancellation the
            ' placeholder stays and the lookup below returns Nothing.
            Dim ct = If(cancellationTokenSource IsNot Nothing, cancellationTokenSource.Token, CancellationToken.None)
            Try
                Dim children = BuildChildrenNodes(data.AllNodes, data.FolderSizes, data.Path, data.Depth + 1, ct)
                atDirectory.BeginUpdate()
                ' Percent registrations of the placeholder are dropped before the children are
                ' cleared.
                UnregisterSubtreePercent(selected)
                selected.Nodes.Clear()
                For Each node In children
                    selected.Nodes.Add(node)
                Next
                ApplyIconsRecursive(selected)
                atDirectory.EndUpdate()
                ' Clearing DataKey marks the node as expanded so the placeholder test fails next
                ' time.
                selected.DataKey = Nothing
            Catch ex As OperationCanceledException
            End Try
        End If

        Return FindNodeByPath(atDirectory.Nodes, slicePath)
    End Function

    ''' <summary>
    ''' Update node's display text with new size (part before " - " is updated; name part unchanged).
    ''' </summary>
    Private Sub UpdateNodeSizeLabel(n As Node, sizeBytes As Long)
        If n Is Nothing Then Return
        If Not n.Text.Contains(" - ") Then Return

        Dim nodePath = TryCast(n.Tag, String)
        If String.IsNullOrEmpty(nodePath) Then Return

        Dim nodeName As String
        If nodePath.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
            nodeName = FilesLabel()
        Else
            nodeName = Path.GetFileName(nodePath.TrimEnd(Path.DirectorySeparatorChar))
            ' A path with no file name part, such as a bare drive root, is left unchanged.
            If String.IsNullOrEmpty(nodeName) Then Return
        End If

        ' The label format "size - name" is what GetSizeFromText and the name sort split on "-".
        n.Text = String.Format("{0} - {1}", FormatSize(sizeBytes), nodeName)
    End Sub

    ''' <summary>
    ''' After branch rescan delta, add delta to every ancestor folder size in _currentFolderSizes
    ''' (upward to root inclusive) and update each ancestor node's display text. Root is included
    ''' when it is an ancestor of the branch (e.g. sub-branch or [Files] rescan).
    ''' </summary>
    Private Sub PropagateBranchDeltaToAncestors(branchNode As Node, delta As Long)
        If delta = 0 Then Return
        If _currentFolderSizes Is Nothing Then Return

        Dim branchPath = TryCast(branchNode.Tag, String)
        If String.IsNullOrEmpty(branchPath) Then Return

        Dim rootNorm = If(_currentRootPath, "").TrimEnd("\"c)

        ' The walk starts at the parent directory, so the branch's own entry is never changed
        ' here. Example: branch C:\A\B\C, root C:\A, delta -100: C:\A\B and C:\A each drop by 100,
        ' then the walk stops at the root.
        Dim current = Path.GetDirectoryName(branchPath)
        While Not String.IsNullOrEmpty(current)
            Dim existing As Long = 0
            If _currentFolderSizes.TryGetValue(current, existing) Then
                _currentFolderSizes(current) = existing + delta
            End If

            If String.Equals(current.TrimEnd("\"c), rootNorm, StringComparison.OrdinalIgnoreCase) Then
                Exit While
            End If

            Dim parentDir = Path.GetDirectoryName(current)
            ' GetDirectoryName returns Nothing for a drive root such as C:\, which ends the walk
            ' when the root is never matched.
            If String.IsNullOrEmpty(parentDir) OrElse String.Equals(parentDir, current, StringComparison.OrdinalIgnoreCase) Then
                Exit While
            End If
            current = parentDir
        End While

        ' Labels are refreshed by walking tree parents, not paths; the root node's text has no " -
        ' ", so UpdateNodeSizeLabel leaves it unchanged and it is relabelled below. Each ancestor's
        ' cached pie points hold the branch's old size, so they are dropped too.
        Dim n = branchNode.Parent
        While n IsNot Nothing
            Dim nodePath = TryCast(n.Tag, String)
            If Not String.IsNullOrEmpty(nodePath) Then
                Dim sizeBytes As Long = 0
                If _currentFolderSizes.TryGetValue(nodePath, sizeBytes) Then
                    UpdateNodeSizeLabel(n, sizeBytes)
                End If
                SyncLock pieChartPointCache
                    pieChartPointCache.Remove(nodePath)
                End SyncLock
            End If
            n = n.Parent
        End While

        ' The root's label, "name (Total: size)", follows the new root total as well.
        Dim rootTotal As Long
        If _currentFolderSizes.TryGetValue(If(_currentRootPath, ""), rootTotal) AndAlso atDirectory.Nodes.Count > 0 Then
            _scanRootTotalBytes = rootTotal
            RelabelTreeNodeRecursive(atDirectory.Nodes(0))
        End If
    End Sub

    ''' <summary>
    ''' After a re-rescan reports fewer items/size than before (deletion case), detach the
    ''' missing branch from the tree and propagate the negative delta to keep ancestor sizes
    ''' and labels consistent.
    ''' </summary>
    Private Sub RemoveMissingBranchFromTree(branchNode As Node)
        If branchNode Is Nothing Then Return
        Dim branchPath = TryCast(branchNode.Tag, String)
        If String.IsNullOrEmpty(branchPath) Then Return

        Dim rootNorm = If(_currentRootPath, "").TrimEnd("\"c)
        ' The scan root is never removed.
        If String.Equals(branchPath.TrimEnd("\"c), rootNorm, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim parentNode = branchNode.Parent
        Dim recordedSize As Long = 0
        If _currentFolderSizes IsNot Nothing Then
            _currentFolderSizes.TryGetValue(branchPath, recordedSize)
        End If

        ' This must run while the branch is still attached, because the label refresh walks
        ' branchNode.Parent; a path with no recorded size gives delta 0 and is a no-op.
        PropagateBranchDeltaToAncestors(branchNode, -recordedSize)

        If _currentFolderSizes IsNot Nothing Then
            Dim branchPathNorm = branchPath.TrimEnd("\"c)
            ' The trailing separator keeps siblings that share a prefix, such as C:\Data2 when
            ' removing C:\Data, out of the stale set; ToList is needed because the dictionary is
            ' changed while its keys are being walked.
            Dim branchPathPrefix = branchPathNorm & Path.DirectorySeparatorChar
            Dim stalePaths = _currentFolderSizes.Keys.Where( _
                Function(p) String.Equals(p, branchPathNorm, StringComparison.OrdinalIgnoreCase) OrElse _
                            p.StartsWith(branchPathPrefix, StringComparison.OrdinalIgnoreCase)).ToList()
            For Each sp In stalePaths
                _currentFolderSizes.Remove(sp)
            Next
        End If

        UnregisterSubtreePercent(branchNode)

        If parentNode IsNot Nothing Then
            Dim parentPath = TryCast(parentNode.Tag, String)
            SyncLock pieChartPointCache
                If Not String.IsNullOrEmpty(parentPath) Then
                    ' The parent's cached pie points still include the removed branch.
                    pieChartPointCache.Remove(parentPath)
                End If
            End SyncLock
        End If

        atDirectory.BeginUpdate()
        Try
            If parentNode IsNot Nothing Then
                parentNode.Nodes.Remove(branchNode)
            Else
                atDirectory.Nodes.Remove(branchNode)
            End If
        Finally
            atDirectory.EndUpdate()
        End Try
        ' sizeCache is keyed by Node and holds sizes parsed from labels that have just changed.
        sizeCache.Clear()

        ' TreeControl is Nothing once the parent itself has left the tree, so selection is only
        ' moved to an attached node.
        If parentNode IsNot Nothing AndAlso parentNode.TreeControl IsNot Nothing Then
            atDirectory.SelectedNode = parentNode
            parentNode.EnsureVisible()
        End If

        RelabelStatusBar()
        UpdateExportButtonState()
        SetControlStatus()
    End Sub

#End Region

#Region "Initializing Form Management"

    ''' <summary>
    ''' Show the initializing form
    ''' </summary>
    Private Sub ShowInitializingForm()
        ' Any earlier instance is closed first so repeated calls never leave two forms open.
        Me.HideInitializingForm()
        Me._initializingForm = New WMPCL.frmInitializing()
        Me._initializingForm.Show(Me)
        ' DoEvents lets the form paint before the caller continues on the UI thread.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Close and release the initializing form if it exists
    ''' </summary>
    Private Sub HideInitializingForm()
        If Me._initializingForm Is Nothing Then Return
        ' Close and Dispose failures are ignored so the field is always reset.
        Try
            If Not Me._initializingForm.IsDisposed Then
                Me._initializingForm.Close()
            End If
        Catch
        End Try
        Try
            Me._initializingForm.Dispose()
        Catch
        End Try
        Me._initializingForm = Nothing
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' This runs before the base call, so the form is gone even if a handler cancels the close.
        Me.HideInitializingForm()
        MyBase.OnFormClosing(e)
    End Sub

#End Region

#Region "Partition Selection UI"

    ''' <summary>
    ''' Populate drive ButtonItems under biAnalyzeDrives. Called at startup and after a scan finishes.
    ''' </summary>
    Private Sub LoadDriveButtons()
        biAnalyzeDrives.SubItems.Clear()
        _driveButtonsByRoot.Clear()
        ' Only ready drives are listed; size and label properties throw on drives that are not
        ' ready.
        Dim drives = DriveInfo.GetDrives().Where(Function(d) d.IsReady).OrderBy(Function(d) d.Name).ToList()
        For Each drv As DriveInfo In drives
            Dim btn As New DevComponents.DotNetBar.ButtonItem()
            btn.Text = BuildPartitionDisplayText(drv)
            btn.Tag = drv
            btn.Name = "drv_" & drv.Name.TrimEnd("\"c)
            btn.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
            btn.ImagePosition = DevComponents.DotNetBar.eImagePosition.Left
            btn.AutoCollapseOnClick = True
            ' Image fallback order: the drive's own icon, then an imageres image, then a Material
            ' symbol.
            Dim iconImg = GetDriveIconImage(drv.Name, NodeIconBaseSize)
            If iconImg IsNot Nothing Then
                btn.Image = iconImg
            Else
                Dim wmpImg As Image = Nothing
                Try
                    wmpImg = WMPCL.MyClsIcon.GetSystemImageresDLLImageByDPI(27, NodeIconBaseSize)
                Catch
                End Try
                If wmpImg IsNot Nothing Then
                    btn.Image = wmpImg
                Else
                    btn.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
                    btn.Symbol = DriveSymbolDefault
                End If
            End If
            AddHandler btn.Click, AddressOf biDrive_Click
            biAnalyzeDrives.SubItems.Add(btn)
            ' The key is the drive name as reported, for example C:\.
            _driveButtonsByRoot(drv.Name) = btn
            ' Drives already scanned get a different image. Symbol is cleared so only the image
            ' shows, and the symbol is used only when no image could be loaded.
            If _scannedDriveRoots.Contains(drv.Name) Then
                Dim scanImg As Image = Nothing
                Try
                    Dim ico = WMPCL.MyClsIcon.GetSystemImageresDLLIconByDPI(227, NodeIconBaseSize)
                    If ico IsNot Nothing Then scanImg = ico.ToBitmap()
                Catch
                End Try
                If scanImg IsNot Nothing Then
                    btn.Image = scanImg
                    btn.Symbol = ""
                ElseIf iconImg Is Nothing AndAlso btn.Image Is Nothing Then
                    btn.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
                    btn.Symbol = ScannedDriveSymbol
                End If
            End If
        Next
    End Sub

    Private Function BuildPartitionDisplayText(d As DriveInfo) As String
        Dim nameAndLabel = d.Name.Trim()
        Dim label = If(String.IsNullOrWhiteSpace(d.VolumeLabel), "", d.VolumeLabel.Trim())
        Dim labelPart = If(label.Length > 0, String.Format(" ({0})", label), "")
        Dim total = d.TotalSize
        ' A drive reporting no capacity shows dashes instead of used/total.
        If total <= 0 Then
            Return String.Format("{0}{1} || {2}: —/—", nameAndLabel, labelPart, strUsed)
        End If
        Dim used = total - d.TotalFreeSpace
        Return String.Format("{0}{1} || {2}: {3}/{4}", nameAndLabel, labelPart, strUsed, FormatSize(used), FormatSize(total))
    End Function

    ''' <summary>
    ''' Update control status or disk info display if needed.
    ''' </summary>
    Private Sub UpdateDriveInfo()
        Dim d = _selectedDrive
        If d Is Nothing OrElse Not d.IsReady Then
            SetControlStatus()
            Return
        End If
        SetControlStatus()
    End Sub

    ''' <summary>
    ''' Format a byte size value according to the current display unit preference.
    ''' </summary>
    Private Function FormatSize(sizeInBytes As Long) As String
        Select Case _displayUnitCache
            Case SizeDisplayUnit.GB
                ' The decimal mark follows the current culture, which is why parsing tries the
                ' current culture first.
                Return String.Format("{0:0.00} GB", sizeInBytes / 1073741824.0)
            Case SizeDisplayUnit.MB
                Return String.Format("{0:0.00} MB", sizeInBytes / 1048576.0)
            Case SizeDisplayUnit.KB
                Return String.Format("{0:0.00} KB", sizeInBytes / 1024.0)
            Case SizeDisplayUnit.Bytes
                Return String.Format("{0} bytes", sizeInBytes)
            Case Else
                ' Auto picks the largest unit that keeps the value at or above 1: 1536 gives "1.50
                ' KB", and 1073741824 gives "1.00 GB". Negative values fall through to bytes.
                If sizeInBytes >= 1073741824 Then
                    Return String.Format("{0:0.00} GB", sizeInBytes / 1073741824.0)
                ElseIf sizeInBytes >= 1048576 Then
                    Return String.Format("{0:0.00} MB", sizeInBytes / 1048576.0)
                ElseIf sizeInBytes >= 1024 Then
                    Return String.Format("{0:0.00} KB", sizeInBytes / 1024.0)
                Else
                    Return String.Format("{0} bytes", sizeInBytes)
                End If
        End Select
    End Function

#End Region

#Region "Unit Selector Menu"

    ''' <summary>
    ''' Read or write the user's preferred display unit from the registry.
    ''' </summary>
    Public Property DisplayUnit As SizeDisplayUnit
        Get
            ' The unit is stored as the enum's integer written as a string; "0" is used when no
            ' value exists.
            Return CType(CInt(OperateRegistry.REG_SZ_GetValue(Registry.CurrentUser, configKeyName, "DisplayUnit", CStr(0))), SizeDisplayUnit)
        End Get
        Set(value As SizeDisplayUnit)
            OperateRegistry.REG_SZ_SetValue(Registry.CurrentUser, configKeyName, "DisplayUnit", CStr(CInt(value)), False)
        End Set
    End Property

    ''' <summary>
    ''' Set the display unit, update the menu checkmark, refresh all node labels,
    ''' and clear the pie chart cache so legend colors are redrawn.
    ''' </summary>
    Private Sub SetDisplayUnit(unit As SizeDisplayUnit)
        DisplayUnit = unit
        ' FormatSize reads only this cache, so formatting never touches the registry.
        _displayUnitCache = unit

        biUnitAuto.Checked = (unit = SizeDisplayUnit.Auto)
        biUnitGB.Checked = (unit = SizeDisplayUnit.GB)
        biUnitMB.Checked = (unit = SizeDisplayUnit.MB)
        biUnitKB.Checked = (unit = SizeDisplayUnit.KB)
        biUnitBytes.Checked = (unit = SizeDisplayUnit.Bytes)

        ApplySizeUnitLabels()
    End Sub

    ''' <summary>
    ''' Refresh all tree node labels, drive toolbar buttons, and the pie chart
    ''' using the current <see cref="_displayUnitCache"/> setting.
    ''' </summary>
    Private Sub ApplySizeUnitLabels()
        If atDirectory IsNot Nothing Then
            atDirectory.BeginUpdate()
            Try
                For Each n As Node In atDirectory.Nodes
                    RelabelTreeNodeRecursive(n)
                Next
            Finally
                atDirectory.EndUpdate()
            End Try
        End If

        ' The drive buttons are rebuilt because their text contains formatted sizes.
        LoadDriveButtons()

        SyncLock pieChartPointCache
            ' Cached pie points hold labels in the old unit.
            pieChartPointCache.Clear()
        End SyncLock
        If pieChart IsNot Nothing AndAlso atDirectory IsNot Nothing AndAlso atDirectory.SelectedNode IsNot Nothing Then
            AddSeriesToPieChart(pieChart, atDirectory.SelectedNode)
        End If

        RelabelStatusBar()
    End Sub

    ''' <summary>
    ''' Walk a tree node and all its descendants, updating each node's Text to use
    ''' the current display unit. Size info is read from <see cref="_currentFolderSizes"/>
    ''' or from <see cref="_filesByParent"/> for ([Files]) nodes.
    ''' </summary>
    Private Sub RelabelTreeNodeRecursive(n As Node)
        If n Is Nothing Then Return

        ' The root is the attached node with no parent; its text comes from ComposeRootNodeText
        ' instead of the "size - name" form.
        If n.Parent Is Nothing AndAlso n.TreeControl IsNot Nothing Then
            Dim rootPath = If(_currentRootPath, "")
            ' A drive root such as C:\ (length 3) keeps the full path as its name, because
            ' GetFileName would return an empty string.
            Dim isDriveRoot = rootPath.Length = 3 AndAlso rootPath.EndsWith(":\")
            Dim rootName As String
            If isDriveRoot Then
                rootName = rootPath
            Else
                rootName = Path.GetFileName(rootPath.TrimEnd("\"c))
                If String.IsNullOrEmpty(rootName) Then rootName = rootPath
            End If
            n.Text = ComposeRootNodeText(rootName, _scanRootTotalBytes)
        Else
            Dim nodePath = TryCast(n.Tag, String)
            ' Nodes without " - " in their text, such as the loading placeholder, are left
            ' unchanged.
            If Not String.IsNullOrEmpty(nodePath) AndAlso n.Text.Contains(" - ") Then
                Dim sizeBytes As Long = 0
                Dim folderName As String = Nothing
                Dim hasSize = False

                If nodePath.EndsWith("[Files]") Then
                    ' The tag minus the [Files] suffix is the key into _filesByParent, so both
                    ' must be built from the same parent string.
                    Dim parentPath = nodePath.Substring(0, nodePath.Length - "[Files]".Length)
                    Dim fileCount As Integer = 0
                    If _filesByParent IsNot Nothing Then
                        Dim fileNodes As List(Of VolumeFilesystemScanner.VolumeNode) = Nothing
                        If _filesByParent.TryGetValue(parentPath, fileNodes) AndAlso fileNodes IsNot Nothing Then
                            fileCount = fileNodes.Count
                            sizeBytes = SumVolumeFileSizes(fileNodes)
                            hasSize = True
                        End If
                    End If
                    folderName = FilesLabelWithCount(fileCount)
                Else
                    folderName = Path.GetFileName(nodePath.TrimEnd(Path.DirectorySeparatorChar))
                    If _currentFolderSizes IsNot Nothing Then
                        hasSize = _currentFolderSizes.TryGetValue(nodePath, sizeBytes)
                    End If
                End If

                ' When no size is known, the old text, still in the previous unit, is kept.
                If hasSize Then
                    n.Text = String.Format("{0} - {1}", FormatSize(sizeBytes), folderName)
                End If
            End If
        End If

        For Each child As Node In n.Nodes
            RelabelTreeNodeRecursive(child)
        Next
    End Sub

    ''' <summary>
    ''' Build the root node display text (Name (total: size)).
    ''' </summary>
    Private Function ComposeRootNodeText(displayName As String, totalBytes As Long) As String
        ' A total of zero or less shows only the name.
        If totalBytes <= 0 Then Return displayName
        Return String.Format("{0} ({1}: {2})", displayName, strTotal, FormatSize(totalBytes))
    End Function

    ''' <summary>
    ''' Refresh the status bar text to use the current display unit.
    ''' </summary>
    Private Sub RelabelStatusBar()
        If String.IsNullOrEmpty(_currentRootPath) OrElse _currentFolderSizes Is Nothing Then Return
        Dim rootPath = _currentRootPath
        Dim isDriveRoot = rootPath.Length = 3 AndAlso rootPath.EndsWith(":\")
        If isDriveRoot Then
            Try
                Dim d = New DriveInfo(rootPath)
                liStatus.Text = (strCompleted & " " & strTarget & ": " & BuildPartitionDisplayText(d))
            Catch
            End Try
        Else
            Dim sizeBytes As Long = 0
            ' A root missing from the dictionary is shown as size 0.
            _currentFolderSizes.TryGetValue(rootPath, sizeBytes)
            liStatus.Text = (strCompleted & " " & strTarget & ": " & rootPath & " (" & strTotal & ": " & FormatSize(sizeBytes) & ")")
        End If
    End Sub

#Region "Button Click Actions"

    Private Sub biUnitAuto_Click(sender As Object, e As EventArgs) Handles biUnitAuto.Click
        SetDisplayUnit(SizeDisplayUnit.Auto)
    End Sub

    Private Sub biUnitGB_Click(sender As Object, e As EventArgs) Handles biUnitGB.Click
        SetDisplayUnit(SizeDisplayUnit.GB)
    End Sub

    Private Sub biUnitMB_Click(sender As Object, e As EventArgs) Handles biUnitMB.Click
        SetDisplayUnit(SizeDisplayUnit.MB)
    End Sub

    Private Sub biUnitKB_Click(sender As Object, e As EventArgs) Handles biUnitKB.Click
        SetDisplayUnit(SizeDisplayUnit.KB)
    End Sub

    Private Sub biUnitBytes_Click(sender As Object, e As EventArgs) Handles biUnitBytes.Click
        SetDisplayUnit(SizeDisplayUnit.Bytes)
    End Sub

#End Region

#End Region

#Region "Tree Sort Button Actions"

    ''' <summary>
    ''' Sort the tree using the default order (Size, largest first).
    ''' </summary>
    Private Sub ApplyDefaultSort()
        ' Direction: True = ascending, False = descending
        For Each treeNode As Node In atDirectory.Nodes
            SortTreeNodes(treeNode, "Size", False)
        Next
    End Sub

    ''' <summary>
    ''' Sort a subtree iteratively according to the specified sort criterion.
    ''' Supported sort keys: "Name", "Size".
    ''' </summary>
    ''' <param name="rootNode">Root node of the subtree to sort.</param>
    ''' <param name="sortBy">Sort key selected from the menu.</param>
    ''' <param name="ascending">True = ascending (A→Z / small→large), False = descending (Z→A / large→small).</param>
    Private Sub SortTreeNodes(rootNode As Node, sortBy As String, Optional ascending As Boolean = True)
        Dim queue As New Queue(Of Node)()
        queue.Enqueue(rootNode)

        While queue.Count > 0
            Dim currentNode As Node = queue.Dequeue()
            Dim children As List(Of Node) = currentNode.Nodes.OfType(Of Node)().ToList()

            Dim sortedChildren As IEnumerable(Of Node)

            If sortBy = "Name" Then
                ' Sort by name (based on text after the first "-", so names may hold a "-")
                sortedChildren = If(ascending, _
                    children.OrderBy(Function(n) n.Text.Split({"-"c}, 2).Last().Trim()), _
                    children.OrderByDescending(Function(n) n.Text.Split({"-"c}, 2).Last().Trim()))

            ElseIf sortBy = "Size" Then
                For Each child As Node In children
                    If Not sizeCache.ContainsKey(child) Then
                        ' The size is parsed back from the rounded label text, so nodes with equal
                        ' labels tie, and OrderBy keeps their current order. Cached entries are
                        ' reused until sizeCache is cleared, so it must be cleared whenever labels
                        ' change.
                        sizeCache(child) = GetSizeFromText(child.Text)
                    End If
                Next
                sortedChildren = If(ascending, _
                    children.OrderBy(Function(n) sizeCache(n)), _
                    children.OrderByDescending(Function(n) sizeCache(n)))
            Else
                sortedChildren = children
            End If

            ' Children are detached and re-added in sorted order; only nodes that have children
            ' are queued, giving a breadth-first pass.
            currentNode.Nodes.Clear()
            For Each sortedChild As Node In sortedChildren
                currentNode.Nodes.Add(sortedChild)
                If sortedChild.Nodes.Count > 0 Then
                    queue.Enqueue(sortedChild)
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Extract the size value from node text that is in the format <c>"123 GB - Folder"</c>.
    ''' Returns 0 when the unit suffix is not recognised.
    ''' </summary>
    Private Function GetSizeFromText(text As String) As Long
        Dim sizeText As String = text.Split("-"c)(0).Trim()

        If sizeText.EndsWith("GB", StringComparison.OrdinalIgnoreCase) Then
            ' Example: "1.50 GB - Data" gives "1.50 GB", then "1.50" multiplied by the GB
            ' multiplier; the size part is the text before the first "-".
            Return MultiplyParsedNumberTextToLongCapped(sizeText.Substring(0, sizeText.Length - 2).Trim(), HumanSizeMultiplierGb)
        ElseIf sizeText.EndsWith("MB", StringComparison.OrdinalIgnoreCase) Then
            Return MultiplyParsedNumberTextToLongCapped(sizeText.Substring(0, sizeText.Length - 2).Trim(), HumanSizeMultiplierMb)
        ElseIf sizeText.EndsWith("KB", StringComparison.OrdinalIgnoreCase) Then
            Return MultiplyParsedNumberTextToLongCapped(sizeText.Substring(0, sizeText.Length - 2).Trim(), HumanSizeMultiplierKb)
        ElseIf sizeText.EndsWith("bytes", StringComparison.OrdinalIgnoreCase) Then
            ' 5 is the length of "bytes".
            Return ParseBytesSuffixToLongCapped(sizeText.Substring(0, sizeText.Length - 5).Trim())
        End If

        Return 0
    End Function

#End Region

#Region "Size Helpers"

    ''' <summary>
    ''' True for NTFS metadata files ($MFT, $LogFile, ...) located directly in the volume root.
    ''' </summary>
    Private Shared Function IsNtfsMetadataFile(node As VolumeFilesystemScanner.VolumeNode) As Boolean
        If node Is Nothing Then Return False
        If node.Attributes.HasFlag(FileAttributes.Directory) Then Return False
        Dim fileName = Path.GetFileName(node.FullName)
        If String.IsNullOrEmpty(fileName) Then Return False
        ' Only names beginning with "$" whose directory equals the path root match: C:\$MFT
        ' matches, but C:\Dir\$x does not.
        If Not fileName.StartsWith("$", StringComparison.Ordinal) Then Return False
        Dim directoryName = Path.GetDirectoryName(node.FullName)
        Dim rootName = Path.GetPathRoot(node.FullName)
        Return String.Equals(directoryName, rootName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Convert an unsigned file size to Long, capped at Long.MaxValue.
    ''' </summary>
    Private Shared Function FileSizeToLong(size As ULong) As Long
        ' Sizes above Long.MaxValue are capped instead of overflowing.
        If size > CULng(Long.MaxValue) Then Return Long.MaxValue
        Return CLng(size)
    End Function

    ''' <summary>
    ''' Convert a Decimal to Long, capped to the Long range.
    ''' </summary>
    Private Shared Function ParseDecimalToLongCapped(value As Decimal) As Long
        ' Out-of-range values are capped because Convert.ToInt64 would throw OverflowException.
        ' In-range values are rounded to the nearest integer, with halves going to even.
        If value > CDec(Long.MaxValue) Then
            Return Long.MaxValue
        ElseIf value < CDec(Long.MinValue) Then
            Return Long.MinValue
        End If
        Return Convert.ToInt64(value)
    End Function

    ''' <summary>
    ''' Parse a number (current culture first, then invariant) and multiply it by the unit multiplier.
    ''' Returns 0 when the text cannot be parsed.
    ''' </summary>
    Private Shared Function MultiplyParsedNumberTextToLongCapped(numberText As String, multiplier As Decimal) As Long
        Dim trimmed = If(numberText, String.Empty).Trim()
        If trimmed.Length = 0 Then Return 0
        Dim parsed As Decimal
        ' Current culture is tried first, so "1,50" parses as one and a half where comma is the
        ' decimal mark. The invariant fallback would read it as 150 because NumberStyles.Number
        ' allows thousands separators.
        If Not Decimal.TryParse(trimmed, NumberStyles.Number, CultureInfo.CurrentCulture, parsed) AndAlso _
           Not Decimal.TryParse(trimmed, NumberStyles.Number, CultureInfo.InvariantCulture, parsed) Then
            Return 0
        End If
        Return ParseDecimalToLongCapped(parsed * multiplier)
    End Function

    ''' <summary>
    ''' Parse the number in front of a "bytes" suffix; integers first, then general numbers.
    ''' Returns 0 when the text cannot be parsed.
    ''' </summary>
    Private Shared Function ParseBytesSuffixToLongCapped(digitsText As String) As Long
        Dim trimmed = If(digitsText, String.Empty).Trim()
        If trimmed.Length = 0 Then Return 0
        Dim parsed As Decimal
        ' NumberStyles.Integer rejects separators, so text such as "1,024" falls through to the
        ' Number style below.
        If Decimal.TryParse(trimmed, NumberStyles.Integer, CultureInfo.CurrentCulture, parsed) OrElse _
           Decimal.TryParse(trimmed, NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Return ParseDecimalToLongCapped(parsed)
        End If
        If Decimal.TryParse(trimmed, NumberStyles.Number, CultureInfo.CurrentCulture, parsed) OrElse _
           Decimal.TryParse(trimmed, NumberStyles.Number, CultureInfo.InvariantCulture, parsed) Then
            Return ParseDecimalToLongCapped(parsed)
        End If
        Return 0
    End Function

#End Region

End Class
End Namespace
