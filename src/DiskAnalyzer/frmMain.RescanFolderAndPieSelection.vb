Imports System.Threading
Imports WMPCL
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports System.Runtime.InteropServices
Imports System.IO

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Rescans one folder, drops cached chart data for it, refreshes node and size data, then
    ''' redraws the chart for parentNode. Cancellation is checked between stages so a cancelled
    ''' rescan stops before the next stage.
    ''' </summary>
    Private Async Function RescanFolderNodeAsync(folderPath As String, parentNode As Node, token As CancellationToken) As Task

        If String.IsNullOrEmpty(folderPath) OrElse parentNode Is Nothing Then Return

        token.ThrowIfCancellationRequested()

        Await InvokeOnUIAsync(Sub()
                              End Sub)

        ' Remove stale cache entries covering this path (fallback heuristic)
        Dim keysToRemove As List(Of String) = pieChartData.Keys.Where(Function(k) k.Contains(folderPath)).ToList()
        ' Keys are matched by substring, so every cached key containing folderPath is dropped, not
        ' only this folder and its descendants.
        For Each key In keysToRemove
            Dim val As Long
            pieChartData.TryRemove(key, val)
        Next

        ' The point cache is also read and written in AddSeriesToPieChart, so every access takes
        ' this lock.
        SyncLock pieChartPointCache
            ' Remove stale cache
            Dim staleCacheKeys = pieChartPointCache.Keys.Where(Function(k) k.Contains(folderPath)).ToList()
            For Each key In staleCacheKeys
                pieChartPointCache.Remove(key)
            Next
        End SyncLock

        Await UpdateLoadingMessage("Reading folder structures...")

        ' The snapshot lets the sizing pass run without holding the _currentAllNodes lock while
        ' other rescans change the list.
        Dim currentNodesSnapshot As List(Of VolumeFilesystemScanner.VolumeNode)
        Dim allNodes As List(Of VolumeFilesystemScanner.VolumeNode)

        ' Run file structure queries on background thread
        allNodes = Await Task.Run(Function() VolumeFilesystemScanner.QueryVolumeStructureFullArray(folderPath, token), token)

        token.ThrowIfCancellationRequested()

        ' Serialize updates to covering nodes only
        SyncLock _currentAllNodes
            ' Remove stale nodes covering this subtree; the trailing separators keep a sibling
            ' that shares the name's beginning, such as Docs2 beside Docs. The folders above it
            ' stay, since allNodes holds only the folder and what is below it.
            Dim branchPrefix = folderPath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            _currentAllNodes.RemoveAll(Function(n) (n.FolderSpec.CleanPath & Path.DirectorySeparatorChar).Contains(branchPrefix) Or
                                                   folderPath.Equals(n.FolderSpec.CleanPath))
            ' Add updated covering nodes
            _currentAllNodes.AddRange(allNodes)
            ' Take a copy for use outside the lock
            currentNodesSnapshot = _currentAllNodes.ToList()
            ' Note: StringToNodeCache in VolumeFilesystemScanner is now bypassed within QueryVolumeStructureFullArray
            ' to prevent stale data, so removal is not needed here.
        End SyncLock

        Await UpdateLoadingMessage("Indexing files and folders...")

        ' Update folder sizes on background thread
        Await Task.Run(Sub() BuildIndexes(currentNodesSnapshot), token)

        token.ThrowIfCancellationRequested()

        Await UpdateLoadingMessage("Calculating folder sizes...")

        ' Calculate new folder sizes
        Dim resultSizes As Dictionary(Of String, Long) = Await Task.Run(Function() VolumeFilesystemScanner.CalculateFolderSizes(allNodes), token)

        ' Merge into persistent cache
        For Each kvp In resultSizes
            ' Merge only: sizes for folders missing from resultSizes keep their previous values.
            _currentFolderSizes(kvp.Key) = kvp.Value
        Next

        ' A cancellation from here on still leaves the merged sizes in _currentFolderSizes.
        token.ThrowIfCancellationRequested()

        ' Get cached nodes
        Dim parentTreeNode As Node = Await Task.Run(Function() VolumeFilesystemScanner.QueryCachedVolumeStructure(folderPath), token)

        token.ThrowIfCancellationRequested()

        ' Back to UI thread
        Await InvokeOnUIAsync(Sub()
                                  UpdateAdvTreeNode(atDirectory, parentNode, BuildChildrenNodes(_currentAllNodes, _currentFolderSizes, folderPath, 1, token))
                              End Sub)

        token.ThrowIfCancellationRequested()

        ' Update UI with new pie chart data
        Await UpdateLoadingMessage("Updating pie chart...")
        Await PopulatePieChartDataForNode(parentNode, _currentAllNodes, _currentFolderSizes)
        Await InvokeOnUIAsync(Sub()
                                  ' The chart may not exist yet, and then only the data is
                                  ' refreshed.
                                  If pieChart IsNot Nothing Then
                                      AddSeriesToPieChart(pieChart, parentNode)
                                  End If
                              End Sub)
    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it and the chart may still be drawing when they move on.
    ''' On a cache hit, Exit Sub leaves the SyncLock and releases the lock.
    ''' </summary>
    Private Async Sub AddSeriesToPieChart(pieChart As PieChart, selectedNode As Node)

        If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing Then
            Dim selectedPath As String = selectedNode.Tag.ToString()

            ' Files nodes get their own pie
            If IsFilesNode(selectedNode) Then
                Await RefreshFilesPieAsync(selectedNode)

            Else
                ' Seeing if something exists in the cache is thread-safe
                SyncLock pieChartPointCache
                    Dim cachedPoints As List(Of PieSeriesPoint) = Nothing
                    If pieChartPointCache.TryGetValue(selectedPath, cachedPoints) Then
                        UpdateChartWithSeries(pieChart, cachedPoints)
                        Exit Sub
                    End If
                End SyncLock

                ' Computed outside the lock, so two calls for the same path can both compute it.
                ' The last write to the cache wins.
                Dim points As List(Of PieSeriesPoint) = Me.ComputePieChartPoints(selectedNode, selectedPath)

                ' Adding something to the cache is thread-sensitive
                SyncLock pieChartPointCache
                    pieChartPointCache(selectedPath) = points
                End SyncLock

                ' Draw pie chart
                UpdateChartWithSeries(pieChart, points)
            End If

        End If

    End Sub

    Private Async Sub chartControl1_PieSelectionChanged(sender As Object, e As PieSelectionChangedEventArgs)

        ' Guards against re-entry, since selecting a tree node and redrawing the chart can raise
        ' this event again. The Finally resets the flag on every path, including the early
        ' Returns.
        If _syncInProgress Then Return

        Try
            _syncInProgress = True
            ' History is pushed before the selection is validated, so a click that ends in an
            ' early Return still leaves a history entry.
            PushCurrentToHistory()

            ' --- Get selected point(s) ---
            Dim selectedPoints As List(Of PieSeriesPoint) = pieChart.GetSelectedPoints()
            If selectedPoints Is Nothing OrElse selectedPoints.Count = 0 Then Return

            ' Only the first selected slice drives navigation.
            Dim selectedPoint As PieSeriesPoint = selectedPoints(0)
            Dim selectedTagPath As String = selectedPoint.Tag?.ToString()

            If String.IsNullOrEmpty(selectedTagPath) Then Return

            ' --- Resolve the rooted, effective folder path ---
            ' This MUST produce a path that exists as-is on NTFS
            Dim effectivePath As String = ResolveEffectivePath(Nothing, selectedTagPath, True)

            If String.IsNullOrEmpty(effectivePath) Then Return

            ' --- Expand / locate node ---
            Dim selectedNode As Node = Await ExpandTreeToPathAsync(effectivePath)

            If selectedNode Is Nothing Then Return

            ' --- Sync all UI state from tree ---
            atDirectory.Focus()
            atDirectory.SelectedNode = selectedNode
            ExpandParentNodes(selectedNode)
            selectedNode.Expanded = True
            SyncFolderNodeIconForExpandState(selectedNode)
            AddSeriesToPieChart(pieChart, selectedNode)

            ' --- Populate pie chart from cached _currentAllNodes ---
            ' Because _currentAllNodes are the correct, sorted
            ' structure for the folder clicked, this will be correct in all views.

            If _currentAllNodes IsNot Nothing AndAlso _currentFolderSizes IsNot Nothing Then
                Await PopulatePieChartDataForNode(selectedNode, _currentAllNodes, _currentFolderSizes)
                AddSeriesToPieChart(pieChart, selectedNode)
            End If

        Finally
            _syncInProgress = False
        End Try
    End Sub


End Class
End Namespace
