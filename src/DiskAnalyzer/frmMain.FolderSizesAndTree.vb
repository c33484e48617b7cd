Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports System.Threading
Imports WMPCL
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Charts
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace DiskAnalyzer
Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

	' --- Live pie data (file path → size in bytes, lock-free thread-safe) ---

	' Per–tree-node share of totalBytes: drawn as a flat percentage bar (not text).

#Region "Global Cancellation Token"

	' Directories grouped by their Parent (immediate parent only) for lazy loading

#End Region

#Region "Helper Methods"

	' Upper bound for DevComponents.DotNetBar.Charts YValue magnitudes.
	Private Const PieSliceNumericCap As Double = 2.0E+09R

	''' <summary>
	''' Saturates at Long.MaxValue instead of overflowing, and treats negative inputs as zero. For
	''' example, (Long.MaxValue - 10) + 20 returns Long.MaxValue.
	''' </summary>
	Private Shared Function AddLongCapped(ByVal a As Long, ByVal b As Long) As Long
		If a < 0 Then a = 0
		If b < 0 Then b = 0
		If a > Long.MaxValue - b Then
			Return Long.MaxValue
		End If
		Return a + b
	End Function

	Private Shared Function AddFileSizeCapped(ByVal total As Long, ByVal fileSize As ULong) As Long
		Return AddLongCapped(total, FileSizeToLong(fileSize))
	End Function

	Private Shared Function SumVolumeFileSizes(ByVal files As IList(Of VolumeFilesystemScanner.VolumeNode)) As Long
		Dim sum As Long = 0
		For i As Integer = 0 To files.Count - 1
			sum = AddFileSizeCapped(sum, files(i).Size)
		Next
		Return sum
	End Function

	''' <summary>
	''' Returns 1 when the largest positive value fits under the cap or there are no positive
	''' values. Otherwise it scales the largest value to exactly the cap, which keeps slice ratios.
	''' For example, a max of 8e9 gives 0.25, so 8e9 maps to 2e9.
	''' </summary>
	Private Shared Function ComputePieChartYScale(ByVal values As IEnumerable(Of Long)) As Double
		Dim maxPositive As Double = 0.0R
		For Each v As Long In values
			If v <= 0 Then Continue For
			Dim dv As Double = v
			If dv > maxPositive Then maxPositive = dv
		Next

		If maxPositive <= PieSliceNumericCap OrElse maxPositive <= 0.0R Then
			Return 1.0R
		End If

		Return PieSliceNumericCap / maxPositive
	End Function

	''' <summary>
	''' Non-positive bytes or scale give 0, and the result never exceeds PieSliceNumericCap.
	''' </summary>
	Private Shared Function ScalePieChartYValue(ByVal bytes As Long, ByVal scale As Double) As Double
		If bytes <= 0 OrElse scale <= 0.0R Then
			Return 0.0R
		End If
		Dim scaled As Double = bytes * scale
		If Double.IsNaN(scaled) OrElse Double.IsInfinity(scaled) Then
			Return 0.0R
		End If
		If scaled < 0.0R Then
			Return 0.0R
		End If
		If scaled > PieSliceNumericCap Then
			Return PieSliceNumericCap
		End If
		Return scaled
	End Function
	''' <summary>
	''' Returns True if the root drive is the system drive of this PC.
	''' Used to enforce a depth cap so system noise does not flood the UI.
	''' </summary>
	Private Function IsSystemDrive(ByVal root As String) As Boolean
		' Both sides drop the trailing backslash, so "C:\" matches "C:". Mono has no system
		' directory; its system drive is "/".
		Dim systemDrive As String = If(Environment.SystemDirectory = "", "/", Path.GetPathRoot(Environment.SystemDirectory)).TrimEnd("\"c)
		Return String.Equals(systemDrive, root.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
	End Function
	''' <summary>
	''' Normalize before compare
	''' </summary>
	Private Function IsRootPath(ByVal testPath As String) As Boolean
		' Both paths are made absolute and lose trailing backslashes before a case-insensitive
		' compare.
		Return String.Equals(Path.GetFullPath(testPath).TrimEnd("\"c), Path.GetFullPath(_currentRootPath).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
	End Function
#End Region

#Region "Filesystem size"

	''' <summary>
	''' Sums the files directly inside each directory, then bubbles the totals up
	''' from the deepest directories to the root.
	''' </summary>
	Private Function ComputeAllFolderSizes(ByVal allNodes As List(Of VolumeFilesystemScanner.VolumeNode), ByVal rootPath As String) As Dictionary(Of String, Long)
		Dim dirSizeMap As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
		Dim childDirsByParentDir As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

		' Seed the root so it has an entry even when it holds no files directly.
		dirSizeMap(rootPath) = 0

		Dim size As Long = 0

		For Each vn As VolumeFilesystemScanner.VolumeNode In allNodes
			If vn.Attributes.HasFlag(FileAttributes.Directory) Then Continue For
			Dim dir As String = Path.GetDirectoryName(vn.FullName)
			If dir Is Nothing Then Continue For
			If Not dirSizeMap.TryGetValue(dir, size) Then size = 0
			dirSizeMap(dir) = AddFileSizeCapped(size, vn.Size)
		Next

		Dim childDirs As List(Of String) = Nothing
		' This map holds parent path → child directory paths, which is what the bubbling pass needs.
		For Each vn As VolumeFilesystemScanner.VolumeNode In allNodes.Where(Function(n) n.Attributes.HasFlag(FileAttributes.Directory))
			Dim parentDir As String = Path.GetDirectoryName(vn.FullName)
			' A root path has no parent, or is its own parent, so it is not listed as anyone's
			' child.
			If parentDir Is Nothing OrElse parentDir.Equals(vn.FullName, StringComparison.OrdinalIgnoreCase) Then Continue For
			If Not childDirsByParentDir.TryGetValue(parentDir, childDirs) Then
				childDirs = New List(Of String)()
				childDirsByParentDir(parentDir) = childDirs
			End If
			childDirs.Add(vn.FullName)
		Next

		' Only strict descendants of rootPath are kept, sorted deepest first so each child's total
		' is final before its parent reads it. For example, "C:\a\b" (depth 2) is summed before
		' "C:\a" (depth 1).
		Dim allDescendants As List(Of String) =
		allNodes.Where(Function(n) n.Attributes.HasFlag(FileAttributes.Directory)).
				Select(Function(n) n.FullName).
				Where(Function(dir) dir.Length > rootPath.Length AndAlso dir.StartsWith(rootPath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)).
				OrderByDescending(Function(dir) PathDepth(dir)).ToList()

		Dim total As Long = 0
		Dim subDirList As List(Of String) = Nothing
		Dim descendantsTotal As Long = 0

		For Each subDirPath As String In allDescendants
			' TryGetValue resets total to 0 when the directory has no direct files, so nothing
			' carries over from the previous iteration.
			dirSizeMap.TryGetValue(subDirPath, total)
			If childDirsByParentDir.TryGetValue(subDirPath, subDirList) Then
				For Each childDir As String In subDirList
					If dirSizeMap.TryGetValue(childDir, descendantsTotal) Then
						total = AddLongCapped(total, descendantsTotal)
					End If
				Next
			End If
			dirSizeMap(subDirPath) = total
		Next
		' The root is handled separately because the descendant filter excludes rootPath itself.
		Dim rootTotal As Long = 0
		dirSizeMap.TryGetValue(rootPath, rootTotal)
		Dim rootChildren As List(Of String) = Nothing
		If childDirsByParentDir.TryGetValue(rootPath, rootChildren) Then
			For Each childDir As String In rootChildren
				Dim descendantsTotal2 As Long = 0
				If dirSizeMap.TryGetValue(childDir, descendantsTotal2) Then
					rootTotal = AddLongCapped(rootTotal, descendantsTotal2)
				End If
			Next
		End If
		dirSizeMap(rootPath) = rootTotal
		Return dirSizeMap
	End Function

	''' <summary>
	''' Counts both separator kinds. For example, "C:\a\b" has depth 2.
	''' </summary>
	Private Shared Function PathDepth(p As String) As Integer
		If String.IsNullOrEmpty(p) Then Return 0
		Dim depth As Integer = 0
		For Each ch As Char In p
			If ch = "\"c OrElse ch = "/"c Then depth += 1
		Next
		Return depth
	End Function

	''' <summary>
	''' Builds indexes: parent dir → files, parent dir → subdirs, and per–immediate-parent child flags.
	''' </summary>
	Private Sub BuildIndexes(ByVal allNodes As List(Of VolumeFilesystemScanner.VolumeNode))
		_filesByParent = New Dictionary(Of String, List(Of VolumeFilesystemScanner.VolumeNode))(StringComparer.OrdinalIgnoreCase)
		_dirsByParent = New Dictionary(Of String, List(Of VolumeFilesystemScanner.VolumeNode))(StringComparer.OrdinalIgnoreCase)
		_childFlags = New Dictionary(Of String, (HasFiles As Boolean, HasDirs As Boolean))(StringComparer.OrdinalIgnoreCase)

		For Each vn As VolumeFilesystemScanner.VolumeNode In allNodes
			' Skip pseudo NTFS entries and root-level metadata from the UI (even if the scanner still emits them)
			If IsNtfsMetadataFile(vn) Then Continue For

			Dim dir As String = Path.GetDirectoryName(vn.FullName)
			' GetDirectoryName returns Nothing for a root path. A directory without a parent is
			' skipped, while such a file is grouped under its drive root.
			If dir Is Nothing Then
				' Fallback: if has no parent, group under drive root
				If vn.Attributes.HasFlag(FileAttributes.Directory) Then
					Continue For
				End If
				dir = Path.GetPathRoot(vn.FullName)
			End If
			If String.IsNullOrEmpty(dir) Then Continue For

			If vn.Attributes.HasFlag(FileAttributes.Directory) Then
				Dim dirsList As List(Of VolumeFilesystemScanner.VolumeNode) = Nothing
				If Not _dirsByParent.TryGetValue(dir, dirsList) Then
					dirsList = New List(Of VolumeFilesystemScanner.VolumeNode)()
					_dirsByParent(dir) = dirsList
				End If
				dirsList.Add(vn)
			Else
				Dim filesList As List(Of VolumeFilesystemScanner.VolumeNode) = Nothing
				If Not _filesByParent.TryGetValue(dir, filesList) Then
					filesList = New List(Of VolumeFilesystemScanner.VolumeNode)()
					_filesByParent(dir) = filesList
				End If
				filesList.Add(vn)
			End If
		Next

		' Ensure flags exist for keys
		For Each Key As String In _dirsByParent.Keys.Concat(_filesByParent.Keys)
			' Keys come from both indexes, so every parent with any child gets flags.
			_childFlags(Key) = (_filesByParent.ContainsKey(Key), _dirsByParent.ContainsKey(Key))
		Next
	End Sub

	''' <summary>
	''' Build the root AdvTree.Node in memory, like a virtual tree.
	''' PERF: Uses precomputed folderSizes — no file system calls.
	''' PERF: Deeper levels get placeholder nodes and are loaded lazily.
	''' </summary>
	Private Function BuildTreeInMemory(ByVal allNodes As List(Of VolumeFilesystemScanner.VolumeNode),
									  ByVal folderSizes As Dictionary(Of String, Long),
									  ByVal rootPath As String,
									  Optional ByVal depth As Integer = 0,
									  Optional ByVal token As CancellationToken = Nothing) As DevComponents.AdvTree.Node

		' System drive depth cap: stop descending beyond depth 4.
		If IsSystemDrive(rootPath) AndAlso depth > 4 Then
			Return New Node()
		End If

		' A drive root like "C:\" keeps its full path as its name, because GetFileName of the
		' trimmed root yields no name.
		Dim displayName As String = If(rootPath.EndsWith(":\"), rootPath, System.IO.Path.GetFileName(rootPath.TrimEnd("\"c)))
		If String.IsNullOrEmpty(displayName) Then displayName = rootPath

		Dim rootNode As New Node(displayName) With {
			.Tag = rootPath,
			.ContextMenu = Nothing
		}

		Dim children = BuildChildrenNodes(allNodes, folderSizes, rootPath, depth + 1, token)

		For Each c In children.OrderByDescending(Function(n) GetSizeFromText(n.Text))
			rootNode.Nodes.Add(c)
		Next

		Return rootNode
	End Function

	''' <summary>
	''' Runs an action on the UI thread and returns a task that completes once it has run.
	''' Safe if the form or <see cref="atDirectory"/> is disposed.
	''' </summary>
	Private Function InvokeOnUIAsync(ByVal uiAction As Action) As Task
		' When the form or tree is disposed, the action does not run and a completed task is
		' returned.
		If IsDisposed OrElse atDirectory Is Nothing OrElse atDirectory.IsDisposed Then
			Return Task.CompletedTask
		End If
		If atDirectory.InvokeRequired Then
			' The task completes only after the action has run on the UI thread. Exceptions are
			' passed to the task instead of the message loop.
			Dim tcs As New TaskCompletionSource(Of Object)()
			atDirectory.BeginInvoke(
				CType(
					Sub()
						Try
							uiAction()
							tcs.TrySetResult(Nothing)
						Catch ex As Exception
							tcs.TrySetException(ex)
						End Try
					End Sub,
					Action))
			Return tcs.Task
		End If
		uiAction()
		Return Task.CompletedTask
	End Function

	''' <summary>
	''' When the node is visible in the tree, give a light fill over the row from the
	''' first cell's text start to the right edge. The width ∝ size vs. scan total and is clipped.
	''' </summary>
	Private Sub OnAtDirectoryPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
		' Copy the entries under the lock so drawing does not hold it, and other threads can
		' register nodes during paint.
		Dim arr As KeyValuePair(Of Node, Single)()
		SyncLock _nodePercentLock
			If _nodePercent.Count = 0 Then Return
			arr = New KeyValuePair(Of Node, Single)(_nodePercent.Count - 1) {}
			Dim idx As Integer = 0
			For Each entry As KeyValuePair(Of Node, Single) In _nodePercent
				arr(idx) = entry
				idx += 1
			Next
		End SyncLock

		Dim g = e.Graphics
		Dim clip As Rectangle = e.ClipRectangle
		Dim ct As Rectangle = atDirectory.ClientRectangle
		Dim priorSmoothing = g.SmoothingMode
		' Smoothing is off so bar edges stay crisp. It is restored in Finally.
		g.SmoothingMode = Drawing2D.SmoothingMode.None

		Try
			For Each kvp As KeyValuePair(Of Node, Single) In arr
				Dim nd As Node = kvp.Key
				If nd Is Nothing Then Continue For
				If Not IsNodeCurrentlyDisplayed(nd) Then Continue For
				Dim nb As Rectangle = nd.Bounds
				If nb.Width <= 0 OrElse nb.Height <= 0 Then Continue For

				If Not ct.IntersectsWith(nb) Then Continue For
				If Not nb.IntersectsWith(clip) Then Continue For
				DrawNodeRowPercentBackground(g, clip, nd, nb, kvp.Value)
			Next
		Finally
			g.SmoothingMode = priorSmoothing
		End Try
	End Sub

	''' <summary>
	''' Counts as shown only if the node is visible and every ancestor is both expanded and visible.
	''' </summary>
	Private Shared Function IsNodeCurrentlyDisplayed(ByVal nd As Node) As Boolean
		If nd Is Nothing Then Return False
		If Not nd.Visible Then Return False
		Dim x As Node = nd.Parent
		While x IsNot Nothing
			If Not x.Expanded Then Return False
			If Not x.Visible Then Return False
			x = x.Parent
		End While
		Return True
	End Function

	Private Sub DrawNodeRowPercentBackground(
	ByVal g As Graphics,
	ByVal clip As Rectangle,
	ByVal node As Node,
	ByVal nodeBounds As Rectangle,
	ByVal pct As Single)

		If atDirectory Is Nothing OrElse atDirectory.IsDisposed Then Return

		If pct < 0 Then pct = 0
		If pct > 1 Then pct = 1
		If pct <= 0 Then Return

		Dim clientW As Integer = atDirectory.ClientSize.Width
		If clientW <= 0 Then Return
		Dim xTrack As Integer = GetPercentBarTrackStartX(node, nodeBounds)
		Dim trackW As Integer = clientW - xTrack
		If trackW <= 0 Then Return

		Dim w As Double = Math.Round(CDbl(trackW) * CDbl(pct))
		If Double.IsNaN(w) OrElse Double.IsInfinity(w) Then Return
		If w > Integer.MaxValue Then w = Integer.MaxValue
		If w < 0 Then w = 0
		Dim wInt As Integer = CInt(w)
		' Any share of at least 0.5% gets at least 1 pixel. For example, pct 0.006 on a 50 px
		' track rounds to 0 and is bumped to 1.
		If pct >= 0.005F AndAlso wInt < 1 Then wInt = 1
		If wInt > trackW Then wInt = trackW
		If wInt <= 0 Then Return

		Dim part As New Rectangle(xTrack, nodeBounds.Y, wInt, nodeBounds.Height)
		part = Rectangle.Intersect(part, New Rectangle(0, nodeBounds.Y, clientW, nodeBounds.Height))
		part = Rectangle.Intersect(part, clip)
		If part.Width <= 0 OrElse part.Height <= 0 Then Return

		' The selected row gets a lighter fill (alpha 95 instead of 130).
		Dim alpha As Integer = If(atDirectory.SelectedNode IsNot Nothing AndAlso node Is atDirectory.SelectedNode, 95, 130)
		Using fillB As New SolidBrush(Color.FromArgb(alpha, 130, 205, 155))
			g.FillRectangle(fillB, part)
		End Using
	End Sub

	''' <summary>
	''' Prefers the first cell's text left edge. Otherwise it estimates left + expand width + icon
	''' width - 2, never less than left + expand width, clamped to 0..client width - 1. For example,
	''' scale 1.5 with no expand size and left 10 gives 10 + 18 + 30 - 2 = 56.
	''' </summary>
	Private Function GetPercentBarTrackStartX(ByVal node As Node, ByVal nodeBounds As Rectangle) As Integer
		If atDirectory Is Nothing OrElse atDirectory.IsDisposed() Then Return nodeBounds.Left

		Try
			If node IsNot Nothing AndAlso node.Cells IsNot Nothing AndAlso node.Cells.Count > 0 Then
				Dim c0 As Cell = node.Cells(0)
				If c0 IsNot Nothing Then
					Dim tb As Rectangle = c0.TextBounds
					If Not tb.IsEmpty AndAlso tb.Width > 0 AndAlso tb.Height > 0 Then
						Dim xt As Integer = tb.Left
						If xt < 0 Then xt = 0
						Dim cw As Integer = atDirectory.ClientSize.Width
						If cw > 0 AndAlso xt > cw - 1 Then xt = cw - 1
						Return xt
					End If
				End If
			End If
		Catch
		End Try

		Dim scale As Single
		Try
			scale = WMPCL.FormSetting.GetScalingFactor()
		Catch
			scale = 1.0F
		End Try
		If scale <= 0F Then scale = 1.0F

		Dim expW As Integer = atDirectory.ExpandButtonSize.Width
		If expW <= 0 Then
			expW = CInt(Math.Max(1.0, Math.Round(12.0 * scale)))
		End If
		Dim iconW As Integer = CInt(Math.Max(1.0, Math.Round(20.0 * scale)))
		Dim xtEst As Integer = nodeBounds.Left + expW + iconW - 2

		Dim xNoLess As Integer = nodeBounds.Left + expW
		If xtEst < xNoLess Then xtEst = xNoLess

		If xtEst < 0 Then xtEst = 0
		Dim cw2 As Integer = atDirectory.ClientSize.Width
		If cw2 > 0 AndAlso xtEst > cw2 - 1 Then xtEst = cw2 - 1
		Return xtEst
	End Function

	Private Function IsDriveRoot(path As String) As Boolean
		Return path.EndsWith(":\", StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>
	''' Replace children under a parent node with new nodes and optionally expand.
	''' </summary>
	Private Sub UpdateAdvTreeNode(tree As DevComponents.AdvTree.AdvTree,
								  parent As Node,
								  newChildren As IEnumerable(Of Node),
								  Optional expand As Boolean = True)
		If tree Is Nothing OrElse parent Is Nothing Then Return

		' Materialise before the tree changes, so a query over the old nodes is not evaluated
		' after Clear.
		Dim newChildrenArray = newChildren.ToArray
		tree.BeginUpdate()
		Try
			' Drop the old children's percent entries before clearing, so _nodePercent does not
			' keep removed nodes.
			UnregisterSubtreePercent(parent)
			parent.Nodes.Clear()
			parent.Nodes.AddRange(newChildrenArray)
			ApplyIconsRecursive(parent)
			If expand Then
				parent.Expanded = True
				SyncFolderNodeIconForExpandState(parent)
			End If
		Finally
			tree.EndUpdate()
		End Try
	End Sub

	''' <summary>
	''' Recursively searches parent subtree and returns the Node whose Tag matches the path.
	''' </summary>
	Private Function FindNodeByPath(parent As Node, path As String) As Node
		' This comparison is ordinal and case-sensitive, unlike the other path comparisons here.
		If String.Equals(parent.Tag?.ToString(), path) Then Return parent
		For Each child As Node In parent.Nodes
			Dim nd = FindNodeByPath(child, path)
			If nd IsNot Nothing Then Return nd
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Builds child AdvTree.Nodes for a given parent directory using the pre-built _filesByParent and _dirsByParent indexes.
	''' Keeps work bounded: no file system calls for sub-entry enumeration.
	''' Directories with children get a placeholder node so the expand indicator shows.
	''' </summary>
	Private Function BuildChildrenNodes(ByVal allNodes As List(Of VolumeFilesystemScanner.VolumeNode), ByVal folderSizes As Dictionary(Of String, Long), ByVal parentPath As String, ByVal depth As Integer, ByVal token As CancellationToken) As Node()
		Dim result As New List(Of Node)()
		' Denominator for NodePercent
		Dim totalDenominatorBytes As Long = _scanRootTotalBytes

		' Add child files first
		Dim files As List(Of VolumeFilesystemScanner.VolumeNode) = Nothing
		If _filesByParent.TryGetValue(parentPath, files) AndAlso files.Count > 0 Then
			Dim filesTotal As Long = SumVolumeFileSizes(files)
			' Zero-byte files produce no bucket node.
			If filesTotal > 0 Then
				' The "[Files]" suffix is what IsFilesNode relies on to recognise the bucket.
				Dim key As String = $"{parentPath}[Files]"
				pieChartData(key) = filesTotal
				Dim filesNode As DevComponents.AdvTree.Node = New Node($"{FormatSize(filesTotal)} - {FilesLabelWithCount(files.Count)}") With {
					.Tag = key,
					.ContextMenu = Nothing
				}
				RegisterNodePercent(filesNode, filesTotal, totalDenominatorBytes)
				result.Add(filesNode)
			End If
		End If

		' Add child directories
		Dim subDirs As List(Of VolumeFilesystemScanner.VolumeNode) = Nothing
		If Not _dirsByParent.TryGetValue(parentPath, subDirs) Then
			Return result.ToArray()
		End If
		Dim sizeOrZero As Long = 0
		Dim flags As (HasFiles As Boolean, HasDirs As Boolean)
		' sizeOrZero is shared with the loop body. OrderByDescending computes all keys before the
		' first item is returned, so the reuse below does not disturb the sort.
		For Each subDir As VolumeFilesystemScanner.VolumeNode In subDirs.OrderByDescending(Function(vn) If(folderSizes.TryGetValue(vn.FullName, sizeOrZero), sizeOrZero, 0L))
			If token.IsCancellationRequested Then Exit For
			' Folders with no size entry or zero bytes get no node at all, even if they contain
			' empty children.
			If Not folderSizes.TryGetValue(subDir.FullName, sizeOrZero) OrElse sizeOrZero <= 0 Then Continue For
			pieChartData(subDir.FullName) = sizeOrZero
			Dim nd As Node = New Node($"{FormatSize(sizeOrZero)} - {subDir.Name}") With {
				.Tag = subDir.FullName,
				.ContextMenu = Nothing
			}
			RegisterNodePercent(nd, sizeOrZero, totalDenominatorBytes)
			' A disabled placeholder is added only when the folder has files or subfolders, so the
			' expand button shows. DataKey carries what the lazy load needs.
			If _childFlags.TryGetValue(subDir.FullName, flags) AndAlso (flags.HasFiles OrElse flags.HasDirs) Then
				nd.Nodes.Add(New Node(strLoading) With {.Enabled = False})
				nd.DataKey = New LazyTreeData() With {
					.AllNodes = allNodes,
					.FolderSizes = folderSizes,
					.Depth = depth,
					.Token = token,
					.Path = subDir.FullName
				}
			End If
			result.Add(nd)
		Next

		' Re-sorts so the files bucket sits among the folders by size rather than always first.
		Return result.OrderByDescending(Function(n) GetSizeFromText(n.Text)).ToArray()
	End Function

	''' <summary>
	''' Returns the total capacity in bytes of a drive, or 0 if the drive is not ready.
	''' </summary>
	Private Shared Function GetDriveTotalBytesSafe(ByVal drive As DriveInfo) As Long
		If drive Is Nothing Then Return 0
		Try
			If drive.IsReady Then Return drive.TotalSize
		Catch
		End Try
		Return 0
	End Function

	''' <summary>Stores the node's share of the total; dictionary writes take a single lock.</summary>
	Private Sub RegisterNodePercent(node As Node, ByVal size As Long, ByVal totalDenominatorBytes As Long)
		If node Is Nothing Then Exit Sub
		' An early return leaves any earlier entry for this node unchanged.
		If totalDenominatorBytes <= 0 OrElse size <= 0 Then Return
		' For example, 5 GB of a 20 GB total gives 0.25.
		Dim pct As Single = CSng(size / totalDenominatorBytes)
		If pct < 0 Then pct = 0
		If pct > 1 Then pct = 1
		SyncLock _nodePercentLock
			_nodePercent(node) = pct
		End SyncLock
	End Sub

	Private Sub UnregisterSubtreePercent(parent As Node)
		If parent Is Nothing Then Return
		SyncLock _nodePercentLock
			If _nodePercent.Count = 0 Then Return
			UnregisterSubtreePercentLocked(parent)
		End SyncLock
	End Sub

	''' <summary>
	''' The caller must hold _nodePercentLock. Removes all descendants but not parent itself.
	''' </summary>
	Private Sub UnregisterSubtreePercentLocked(parent As Node)
		For Each child As Node In parent.Nodes
			_nodePercent.Remove(child)
			If child.Nodes.Count > 0 Then UnregisterSubtreePercentLocked(child)
		Next
	End Sub

	''' <summary>True if the node corresponds to a "files bucket" (Tag ends with [Files]).</summary>
	Private Function IsFilesNode(node As Node) As Boolean
		Dim path = TryCast(node?.Tag, String)
		Return path IsNot Nothing AndAlso path.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>
	''' True only for a drive root that is the current scan root.
	''' </summary>
	Private Function ShouldRescanAsDrive(ByVal selectedPath As String) As Boolean
		If String.IsNullOrEmpty(selectedPath) Then Return False
		If Not IsDriveRoot(selectedPath) Then Return False
		If String.IsNullOrEmpty(_currentRootPath) Then Return False
		Return String.Equals(Path.GetFullPath(selectedPath).TrimEnd("\"c), Path.GetFullPath(_currentRootPath).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
	End Function

	Private Function GetContextMenuPath() As String
		Return ResolveContextTarget().Item2
	End Function

	''' <summary>
	''' Pushes the chain root first, so the top of the stack is currentLiveNode.
	''' </summary>
	Private Sub RebuildHistoryAfterRescan(ByVal currentLiveNode As Node)
		If currentLiveNode Is Nothing Then Return
		Dim newHistory As New Stack(Of Node)()
		Dim chain As New List(Of Node)()
		Dim nd As Node = currentLiveNode
		While nd IsNot Nothing
			chain.Add(nd)
			nd = nd.Parent
		End While
		chain.Reverse()
		For Each item As Node In chain
			newHistory.Push(item)
		Next
		nodeHistory = newHistory
	End Sub

#End Region
End Class
End Namespace
