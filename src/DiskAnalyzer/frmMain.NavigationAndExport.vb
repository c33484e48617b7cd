Imports System.IO
Imports System.Runtime.InteropServices
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports WMPCL
Imports WMPCL.VolumeFilesystemScanner

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits Form

    Private Function ComputeFilesPie(filesNode As Node) As List(Of PieSeriesPoint)
        Dim entries As New List(Of PieSeriesPoint)
        '---Must have an indexed scan to compute the pie---
        If _currentAllNodes Is Nothing OrElse filesNode Is Nothing OrElse filesNode.Tag Is Nothing Then Return entries
        Dim tag As String = filesNode.Tag.ToString()
        '---Only valid Tag pattern for the pie is {parentPath}[Files]---
        If Not tag.EndsWith("[Files]") Then Return entries
        ' "[Files]" is 7 characters, so "C:\Data[Files]" yields parentPath "C:\Data".
        Dim parentPath As String = tag.Substring(0, tag.Length - "[Files]".Length)
        '---Group the direct-child files by lower-cased extension and sum sizes---
        Dim byExtension = _currentAllNodes.
            Where(Function(f) String.Equals(f.ParentName, parentPath, StringComparison.OrdinalIgnoreCase) AndAlso Not f.Attributes.HasFlag(FileAttributes.Directory) AndAlso Not IsNtfsMetadataFile(f)).
            GroupBy(Function(f) If(String.IsNullOrEmpty(System.IO.Path.GetExtension(f.FullName)), "(no ext)", System.IO.Path.GetExtension(f.FullName).ToLowerInvariant())).
            [Select](Function(g) New With {.Extension = g.Key, .Size = g.Aggregate(0L, Function(acc, f) AddFileSizeCapped(acc, f.Size))}).
            Where(Function(x) x.Size > 0).
            OrderByDescending(Function(x) x.Size).
            ToList()
        '---Y scale for the pie slices---
        Dim yScale As Double = ComputePieChartYScale(byExtension.[Select](Function(x) x.Size))
        For Each entry In byExtension
            ' Slice Tags take the form "{parentPath}|ext:{extension}", for example
            ' "C:\Data|ext:.log"; ResolveEffectivePath and ResolveContextTarget split on "|ext:"
            ' to recover the folder.
            entries.Add(New PieSeriesPoint(String.Format("{0} ({1})", entry.Extension, FormatSize(entry.Size)), ScalePieChartYValue(entry.Size, yScale)) With {
                .Tag = String.Format("{0}|ext:{1}", parentPath, entry.Extension)
            })
        Next
        Return entries
    End Function

    '---Resolve whichever Tag the right-click coincided with (TreeNode or pie slice)---
    '---into a real base path. Pie-slice Tags carry "|ext:X" suffix that must be stripped.---
    '---When forNavigation=True, returns "{parentPath}[Files]" so the caller lands on---
    '---the [Files] pseudo-node of that path.---
    Private Function ResolveEffectivePath(node As Node, Optional pieTag As String = Nothing, Optional forNavigation As Boolean = False) As String
        ' A pie Tag, when given, takes priority over the node's own Tag.
        Dim effectivePath As String = If(pieTag, TryCast(node?.Tag, String))
        If String.IsNullOrEmpty(effectivePath) Then Return Nothing
        '---Strip the extension suffix from pie slice Tags ("...|ext:X" -> "...")---
        Dim pipeIdx As Integer = effectivePath.IndexOf("|ext:", StringComparison.OrdinalIgnoreCase)
        ' The test is > 0 rather than >= 0, so a Tag that begins with "|ext:" is not treated as a
        ' slice and falls through to the checks below.
        If pipeIdx > 0 Then
            effectivePath = effectivePath.Substring(0, pipeIdx)
            '---For pie slices we're navigating into the [Files] pseudo-node of that slice---
            If forNavigation Then Return effectivePath & "[Files]"
            Return effectivePath
        End If
        '---Tags "{Path}[Files]" - the [Files] suffix is a pseudo entry; strip it---
        '---when the caller wants the real underlying path, keep it for---
        '---navigation so we land on the [Files] node directly---
        If effectivePath.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
            ' Pseudo paths are returned without an existence check; only plain tree paths are
            ' checked against the disk.
            If forNavigation Then Return effectivePath
            Return effectivePath.Substring(0, effectivePath.Length - 7)
        End If
        '---Real tree node: the path itself must exist---
        If IsValidAndExists(effectivePath) Then Return effectivePath
        Return Nothing
    End Function

    '---Builds the immediate-children folder map for a given parentPath, so a child's   ---
    '---own children dictionary can be rebuilt on demand for partially-loaded subtrees. ---
    Private Function GetImmediateChildrenForPath(parentPath As String, folderSizes As Dictionary(Of String, Long)) As Dictionary(Of String, Long)
        ' Keys compare case-insensitively, matching Windows paths.
        Dim result As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        '---[Files] pseudo-entry for the files directly in parentPath---
        Dim filesInParent As List(Of VolumeNode) = Nothing
        If _filesByParent.TryGetValue(parentPath, filesInParent) AndAlso filesInParent.Count > 0 Then
            Dim filesSize As Long = SumVolumeFileSizes(filesInParent)
            ' The [Files] entry is added only when the direct files total more than 0 bytes.
            If filesSize > 0 Then result($"{parentPath}[Files]") = filesSize
        End If
        '---Folder children with their already aggregated sizes---
        Dim childDirs As List(Of VolumeNode) = Nothing
        If _dirsByParent.TryGetValue(parentPath, childDirs) Then
            Dim folderSize As Long = 0
            For Each d In childDirs
                ' Folders missing from folderSizes or of size 0 are left out of the map.
                If folderSizes.TryGetValue(d.FullName, folderSize) AndAlso folderSize > 0 Then
                    result(d.FullName) = folderSize
                End If
            Next
        End If
        Return result
    End Function

    '---Parses size text from AdvTreeColumn ensuring the computations are done in Long---
    '---Returns True only when the input ends with a recognized unit suffix.---
    '---Otherwise it is not a size string and size stays 0.---
    Private Function TryParseSize(sizeText As String, <Out> ByRef size As Long) As Boolean
        size = 0L
        If String.IsNullOrEmpty(sizeText) Then Return False
        If sizeText.EndsWith("GB", StringComparison.OrdinalIgnoreCase) Then
            ' Only the suffix decides the result: True is returned even when the number before the
            ' unit is not checked here. "1.5 MB" multiplies "1.5" by HumanSizeMultiplierMb.
            size = MultiplyParsedNumberTextToLongCapped(sizeText.Substring(0, sizeText.Length - 2).Trim(), HumanSizeMultiplierGb)
            Return True
        ElseIf sizeText.EndsWith("MB", StringComparison.OrdinalIgnoreCase) Then
            size = MultiplyParsedNumberTextToLongCapped(sizeText.Substring(0, sizeText.Length - 2).Trim(), HumanSizeMultiplierMb)
            Return True
        ElseIf sizeText.EndsWith("KB", StringComparison.OrdinalIgnoreCase) Then
            size = MultiplyParsedNumberTextToLongCapped(sizeText.Substring(0, sizeText.Length - 2).Trim(), HumanSizeMultiplierKb)
            Return True
        ElseIf sizeText.EndsWith("bytes", StringComparison.OrdinalIgnoreCase) Then
            ' "bytes" is 5 characters, so "512 bytes" passes "512".
            size = ParseBytesSuffixToLongCapped(sizeText.Substring(0, sizeText.Length - 5).Trim())
            Return True
        End If
        Return False
    End Function


    '---Computes the parent path (the folder above) for a given node or pie tag---
    Private Function GetFolderUpPath(currentNode As Node, Optional pieTag As String = Nothing) As String
        ' Resolving without navigation turns "[Files]" and slice Tags into their folder, so Up
        ' from "C:\Data[Files]" goes to "C:\".
        Dim effectivePath As String = ResolveEffectivePath(currentNode, pieTag, forNavigation:=False)
        '--Up is not valid if this path resolves to nothing---
        If String.IsNullOrEmpty(effectivePath) Then Return Nothing
        '--No parent above a drive root---
        If IsRootPath(effectivePath) Then Return Nothing
        Try
            ' Trimming the trailing separator makes "C:\Data\" yield "C:\" instead of "C:\Data".
            ' Path.GetDirectoryName throws on malformed paths, which here means no Up target.
            Return System.IO.Path.GetDirectoryName(effectivePath.TrimEnd(System.IO.Path.DirectorySeparatorChar))
        Catch
            Return Nothing
        End Try
    End Function

    '---Pushes the selected node onto the navigation history---
    '---unless it is already on top of the stack---
    Private Sub PushCurrentToHistory()
        If atDirectory.SelectedNode Is Nothing Then Return
        ' Only reference equality with the top entry is checked, so the same node can still appear
        ' lower in the stack.
        If nodeHistory.Count > 0 AndAlso ReferenceEquals(nodeHistory.Peek(), atDirectory.SelectedNode) Then Return
        nodeHistory.Push(atDirectory.SelectedNode)
    End Sub

    '---Close the form---
    Private Sub biClose_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    '---Marks a drive as already scanned---
    '---Inserts it into the set and visually flags its drive button---
    '---with the scanned-drive icon from imageres.dll, or a symbol if---
    '---the icon cannot be loaded---
    Private Sub MarkDriveScanned(d As DriveInfo)
        If d Is Nothing Then Return
        _scannedDriveRoots.Add(d.Name)
        Dim btn As ButtonItem = Nothing
        If _driveButtonsByRoot.TryGetValue(d.Name, btn) Then
            Dim img As Image = Nothing
            Try
                'Index of the icon in imageres.dll, loaded at the current DPI
                Using ico = MyClsIcon.GetSystemImageresDLLIconByDPI(227, NodeIconBaseSize)
                    If ico IsNot Nothing Then
                        ' ToBitmap produces a separate Bitmap, so the image outlives the icon
                        ' disposed by the Using block.
                        img = ico.ToBitmap()
                    End If
                End Using
            Catch
            End Try
            If img IsNot Nothing Then
                btn.Image = img
                ' The symbol is cleared so the button shows the image.
                btn.Symbol = ""
            Else
                ' Any failure while loading the icon leaves img as Nothing and falls back to the
                ' symbol.
                btn.Symbol = ScannedDriveSymbol
                btn.SymbolSet = eSymbolSet.Material
            End If
        End If
        ' The status text updates even when the drive has no button.
        liStatus.Text = strCompleted & " " & strTarget & ": " & BuildPartitionDisplayText(d)

    End Sub


    '---Syncs the folder Node's icon to its current expansion state---
    Private Sub atDirectory_AfterCollapse(sender As Object, e As AdvTreeNodeEventArgs)
        SyncFolderNodeIconForExpandState(e.Node)
    End Sub


    '---Syncs the folder Node's icon to its current expansion state---
    Private Sub atDirectory_AfterExpand(sender As Object, e As AdvTreeNodeEventArgs)
        SyncFolderNodeIconForExpandState(e.Node)
    End Sub


    '---Explore Folder---
    '---Opens File Explorer with the selected file/folder highlighted---
    Private Sub biExploreFolder_Click(sender As Object, e As EventArgs)
        Dim path = GetContextMenuPath()
        If String.IsNullOrEmpty(path) Then Return
        If Not File.Exists(path) AndAlso Not Directory.Exists(path) Then Return
        ' The path is quoted so spaces do not split the /select argument; existence is checked
        ' again because the disk may have changed since the scan.
        Process.Start("explorer.exe", $"/select,""{path}""")
    End Sub

    '---Open Folder---
    '---Opens the selected folder directly in File Explorer---
    Private Sub biOpenFolder_Click(sender As Object, e As EventArgs)
        Dim path = GetContextMenuPath()
        If String.IsNullOrEmpty(path) Then Return
        If Not Directory.Exists(path) Then Return
        ' UseShellExecute lets the shell open the folder path.
        Process.Start(New ProcessStartInfo With {.FileName = path, .UseShellExecute = True})
    End Sub

    '---Handles right-click/left-click to update context button state---
    '---The context menu now refers to the clicked tree node---
    Private Sub atDirectory_NodeClick_UpdateContextButtons(sender As Object, e As TreeNodeMouseEventArgs)
        If e Is Nothing Then Return
        If e.Button = MouseButtons.Right OrElse e.Button = MouseButtons.Left Then
            'Clear pie chart source---
            isMenuFromPieChart = False
            pieChartTag = Nothing
            'Clicking an AdvTree node always refers to a tree path---
            UpdateContextButtonsEnabled()
            'Rescan availability is refreshed on right-click only---
            If e.Button = MouseButtons.Right Then
                biRescanBranch.Enabled = CanRescanBranch(e.Node)
            End If
        End If
    End Sub

    '---Enables/Disables the Explore/Open folder buttons---
    '---depending on the resolved context target and whether it exists---
    Private Sub UpdateContextButtonsEnabled()
        Dim target = ResolveContextTarget()
        If target.Item1 = ContextTargetType.None OrElse String.IsNullOrEmpty(target.Item2) Then
            biExploreFolder.Enabled = False
            biOpenFolder.Enabled = False
        Else
            ' Existence is checked on the path after pseudo suffixes are removed.
            Dim exists = Directory.Exists(target.Item2) OrElse File.Exists(target.Item2)
            Select Case target.Item1
                Case ContextTargetType.Folder, ContextTargetType.FilesNode, ContextTargetType.ExtensionSlice
                    '---All three resolve to a folder path---
                    biExploreFolder.Enabled = exists
                    biOpenFolder.Enabled = exists
                Case ContextTargetType.File
                    '---A real File has nothing to `Open` directly---
                    biExploreFolder.Enabled = exists
                    biOpenFolder.Enabled = False
                Case Else
                    biExploreFolder.Enabled = False
                    biOpenFolder.Enabled = False
            End Select
        End If
    End Sub

    '---Resolves the target type and path where the Context Menu was summoned---
    '---Pseudo suffixes ("|ext:X", "[Files]") are removed from the path---
    Private Function ResolveContextTarget() As (ContextTargetType, String)
        Dim effectivePath As String = Nothing
        ' A pie-chart origin takes priority over the tree selection.
        If isMenuFromPieChart Then
            If String.IsNullOrEmpty(pieChartTag) Then Return (ContextTargetType.None, Nothing)
            '---Extension-slice pieChart Tags end with "|ext:<ext>"---
            Dim pipeIdx As Integer = pieChartTag.IndexOf("|ext:", StringComparison.OrdinalIgnoreCase)
            If pipeIdx > 0 Then
                Dim sliceBase As String = pieChartTag.Substring(0, pipeIdx)
                Return (ContextTargetType.ExtensionSlice, sliceBase)
            End If
            '---Plain "{Path}[Files]" slice---
            If pieChartTag.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
                Dim basePath As String = pieChartTag.Substring(0, pieChartTag.Length - 7)
                Return (ContextTargetType.FilesNode, basePath)
            End If
            '---Any other slice Tag is a folder path---
            Return (ContextTargetType.Folder, pieChartTag)
        End If
        '---Tree node: strip the "[Files]" pseudo suffix---
        effectivePath = TryCast(atDirectory.SelectedNode?.Tag, String)
        If effectivePath Is Nothing Then Return (ContextTargetType.None, Nothing)
        If effectivePath.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
            Return (ContextTargetType.FilesNode, effectivePath.Substring(0, effectivePath.Length - 7))
        End If
        Return (ContextTargetType.Folder, effectivePath)
    End Function

    '---Builds a default filename for an export of the scanned root---
    '---Invalid filename characters are replaced by "_" for portability---
    '---A timestamp is attached to avoid filename clashes---
    Private Function BuildDefaultExportFileName(rootPath As String, ext As String) As String
        Dim cleanRoot As String = If(rootPath, "scan")
        For Each c In Path.GetInvalidFileNameChars()
            cleanRoot = cleanRoot.Replace(c, "_"c)
        Next
        ' "C:\" becomes "C__" and then "C" after trimming. A path made only of separators ends up
        ' empty and falls back to "scan".
        cleanRoot = cleanRoot.Replace(":"c, "_"c).Replace("\"c, "_"c).Replace("/"c, "_"c).Trim("_"c)
        If String.IsNullOrEmpty(cleanRoot) Then cleanRoot = "scan"
        ' ".csv" and "csv" both produce the extension ".csv".
        Dim safeExt As String = If(ext, "").TrimStart("."c)
        ' The pattern gives, for example, "DiskAnalyzer_C_yyyyMMdd_HHmmss.csv" with the current
        ' local time filled in.
        Return $"DiskAnalyzer_{cleanRoot}_{DateTime.Now:yyyyMMdd_HHmmss}.{safeExt}"
    End Function

    '---Counts folder and file entries in _currentAllNodes with the same NTFS-metadata filter---
    '---that the grid/pie use, so the TXT report header reflects the same populated set---
    Private Function CountDirsAndFiles() As (Long, Long)
        Dim dirCount As Long = 0L
        Dim fileCount As Long = 0L
        If _currentAllNodes IsNot Nothing Then
            For Each v In _currentAllNodes
                ' NTFS metadata entries are skipped so these counts match the rows the export
                ' writes.
                If IsNtfsMetadataFile(v) Then Continue For
                If v.Attributes.HasFlag(FileAttributes.Directory) Then
                    dirCount = dirCount + 1L
                Else
                    fileCount = fileCount + 1L
                End If
            Next
        End If
        Return (dirCount, fileCount)
    End Function

    '---Exports the scanned tree as CSV (UTF-8 with BOM)---
    Private Sub ExportScanResultAsCsv(filePath As String)
        Dim rootPath As String = _currentRootPath
        Dim rootSize As Long = 0L
        ' If the root has no recorded size, its row shows 0.
        _currentFolderSizes.TryGetValue(rootPath, rootSize)
        Using sw As New StreamWriter(filePath, False, New System.Text.UTF8Encoding(True))
            sw.WriteLine("Path,Type,SizeBytes,Size")
            ' The root row is written first; the recursion below writes only its descendants.
            WriteCsvRow(sw, rootPath, "Folder", rootSize)
            WriteFolderCsv(sw, rootPath)
        End Using
    End Sub

    '---Writes the folders (recursively) and then the files of a folder, each sorted by size descending---
    Private Sub WriteFolderCsv(sw As StreamWriter, folderPath As String)
        Dim childDirs As List(Of VolumeNode) = Nothing
        _dirsByParent.TryGetValue(folderPath, childDirs)
        Dim childFiles As List(Of VolumeNode) = Nothing
        _filesByParent.TryGetValue(folderPath, childFiles)
        Dim dirEntries As New List(Of (VolumeNode, Long))
        If childDirs IsNot Nothing Then
            For Each d In childDirs
                Dim dirSize As Long = 0L
                _currentFolderSizes.TryGetValue(d.FullName, dirSize)
                dirEntries.Add((d, dirSize))
            Next
            ' Folders are sorted by aggregated size, largest first. A folder with no recorded size
            ' counts as 0. Ties have no fixed order.
            dirEntries.Sort(Function(a, b) b.Item2.CompareTo(a.Item2))
        End If
        Dim fileEntries As New List(Of (VolumeNode, Long))
        If childFiles IsNot Nothing Then
            For Each f In childFiles
                If IsNtfsMetadataFile(f) Then Continue For
                fileEntries.Add((f, FileSizeToLong(f.Size)))
            Next
            fileEntries.Sort(Function(a, b) b.Item2.CompareTo(a.Item2))
        End If
        ' Output is depth-first: each folder row is followed directly by its whole subtree, and
        ' folders come before files. Recursion depth equals folder depth.
        For Each entry In dirEntries
            WriteCsvRow(sw, entry.Item1.FullName, "Folder", entry.Item2)
            WriteFolderCsv(sw, entry.Item1.FullName)
        Next
        For Each entry In fileEntries
            WriteCsvRow(sw, entry.Item1.FullName, "File", entry.Item2)
        Next
    End Sub

    '---Writes one CSV row: Path,Type,SizeBytes,Size---
    Private Sub WriteCsvRow(sw As StreamWriter, path As String, itemType As String, sizeBytes As Long)
        sw.Write(CsvEscape(path))
        sw.Write(","c)
        sw.Write(itemType)
        sw.Write(","c)
        ' Invariant culture keeps SizeBytes free of locale digit grouping so it parses back as a
        ' plain integer.
        sw.Write(sizeBytes.ToString(System.Globalization.CultureInfo.InvariantCulture))
        sw.Write(","c)
        ' The formatted size can contain a comma under some cultures, so it is escaped.
        sw.Write(CsvEscape(FormatSize(sizeBytes)))
        sw.WriteLine()
    End Sub

    '---Quotes a CSV field when it contains special characters---
    Private Shared Function CsvEscape(s As String) As String
        ' A null or empty value writes an empty field.
        If String.IsNullOrEmpty(s) Then Return String.Empty
        If s.IndexOfAny(_csvSpecialChars) >= 0 Then
            ' Embedded quotes are doubled inside the quoted field, so a"b,c becomes "a""b,c".
            Return """" & s.Replace("""", """""") & """"
        End If
        Return s
    End Function

    '---Exports the scanned tree as an indented text report (UTF-8 with BOM)---
    Private Sub ExportScanResultAsTxt(filePath As String)
        Dim rootPath As String = _currentRootPath
        Dim rootSize As Long = 0L
        _currentFolderSizes.TryGetValue(rootPath, rootSize)
        Dim counts = CountDirsAndFiles()
        Using sw As New StreamWriter(filePath, False, New System.Text.UTF8Encoding(True))
            WriteTxtHeader(sw, rootPath, rootSize, counts.Item1, counts.Item2)
            WriteTreeRow(sw, "", "", rootPath, rootSize, True)
            WriteFolderTxt(sw, rootPath, "")
        End Using
    End Sub

    '---Writes the report header block---
    Private Sub WriteTxtHeader(sw As StreamWriter, rootPath As String, rootSize As Long, dirCount As Long, fileCount As Long)
        Dim title As String = If(String.IsNullOrEmpty(Module_Main.appTitle), strExportTitle, Module_Main.appTitle & " - " & strExportTitle)
        Dim separator As New String("="c, 80)
        sw.WriteLine(title)
        sw.WriteLine(separator)
        ' {0,-14} left-aligns each label in 14 characters so the colons line up.
        sw.WriteLine(String.Format("{0,-14}: {1}", strExportDirectory, rootPath))
        sw.WriteLine(String.Format("{0,-14}: {1:yyyy-MM-dd HH:mm:ss}", strExportCreationDate, DateTime.Now))
        ' N0 groups digits using the current culture.
        sw.WriteLine(String.Format("{0,-14}: {1} ({2:N0} bytes)", strExportTotalLabel, FormatSize(rootSize), rootSize))
        sw.WriteLine(String.Format("{0,-14}: {1:N0}", strExportFolders, dirCount))
        sw.WriteLine(String.Format("{0,-14}: {1:N0}", strExportFilesLabel, fileCount))
        sw.WriteLine(separator)
        sw.WriteLine()
    End Sub

    '---Writes the folders (recursively) and then the files of a folder as tree rows---
    Private Sub WriteFolderTxt(sw As StreamWriter, folderPath As String, indentPrefix As String)
        Dim childDirs As List(Of VolumeNode) = Nothing
        _dirsByParent.TryGetValue(folderPath, childDirs)
        Dim childFiles As List(Of VolumeNode) = Nothing
        _filesByParent.TryGetValue(folderPath, childFiles)
        Dim dirEntries As New List(Of (VolumeNode, Long))
        If childDirs IsNot Nothing Then
            For Each d In childDirs
                Dim dirSize As Long = 0L
                _currentFolderSizes.TryGetValue(d.FullName, dirSize)
                dirEntries.Add((d, dirSize))
            Next
            dirEntries.Sort(Function(a, b) b.Item2.CompareTo(a.Item2))
        End If
        Dim fileEntries As New List(Of (VolumeNode, Long))
        If childFiles IsNot Nothing Then
            For Each f In childFiles
                If IsNtfsMetadataFile(f) Then Continue For
                fileEntries.Add((f, FileSizeToLong(f.Size)))
            Next
            fileEntries.Sort(Function(a, b) b.Item2.CompareTo(a.Item2))
        End If
        Dim totalCount As Integer = dirEntries.Count + fileEntries.Count
        Dim index As Integer = 0
        For Each entry In dirEntries
            index += 1
            ' The last-entry test counts folders and files together, so a folder gets "└── " only
            ' when no files follow it in the same listing.
            Dim isLast As Boolean = (index = totalCount)
            Dim branch As String = If(isLast, "└── ", "├── ")
            WriteTreeRow(sw, indentPrefix, branch, entry.Item1.Name, entry.Item2, True)
            ' Under a last entry the prefix gains blanks; otherwise "│   " carries the vertical
            ' line down past this folder's subtree to its later siblings.
            Dim childPrefix As String = indentPrefix & If(isLast, "    ", "│   ")
            WriteFolderTxt(sw, entry.Item1.FullName, childPrefix)
        Next
        For Each entry In fileEntries
            index += 1
            Dim branch As String = If(index = totalCount, "└── ", "├── ")
            WriteTreeRow(sw, indentPrefix, branch, entry.Item1.Name, entry.Item2, False)
        Next
    End Sub

    '---Writes one tree row: name column padded/truncated, then the right-aligned size---
    Private Sub WriteTreeRow(sw As StreamWriter, indentPrefix As String, branch As String, name As String, size As Long, isDirectory As Boolean)
        Dim safeName As String = SanitizeForTxt(If(name, String.Empty))
        ' A trailing "\" marks folders in the report.
        Dim label As String = If(isDirectory, safeName & "\", safeName)
        Dim line As String = indentPrefix & branch & label
        ' A fixed-width name column keeps the size column aligned on every row.
        line = PadOrTruncate(line, TxtNameColumnWidth)
        ' PadLeft right-aligns sizes in 12 characters but does not cut longer text.
        Dim sizeText As String = FormatSize(size).PadLeft(12)
        sw.WriteLine(line & "  " & sizeText)
    End Sub

End Class
End Namespace
