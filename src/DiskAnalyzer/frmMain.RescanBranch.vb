Imports System.Collections.Concurrent
Imports System.Threading
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports System.IO
Imports WMPCL

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Private Class LazyTreeData
        Public AllNodes As List(Of VolumeFilesystemScanner.VolumeNode)
        Public FolderSizes As Dictionary(Of String, Long)
        Public Depth As Integer
        Public Token As CancellationToken
        Public Path As String

    End Class


    Private Async Sub biRescanBranch_Click(sender As Object, e As EventArgs) Handles biRescanBranch.Click
        ' Determine if the command originates from the pie chart context menu
        Dim triggeredByPieChartMenu = isMenuFromPieChart

        ' If so, find the corresponding tree node for the selected pie slice
        Dim targetNode As Node = Nothing
        Dim originallySelectedTreeNode As Node = Nothing
        If triggeredByPieChartMenu Then
            ' In pie chart context: remember what tree node was selected, then resolve node by slice path
            originallySelectedTreeNode = atDirectory.SelectedNode
            If CanRescanPieSlice(pieChartTag) Then
                targetNode = If(_PieSelectedNode, EnsureTreeNodeForSlice(pieChartTag))
            Else
                targetNode = originallySelectedTreeNode
            End If
        Else
            ' From normal context: use currently selected node
            targetNode = atDirectory.SelectedNode
        End If

        ' Abort if the target node is not eligible for rescan
        If Not CanRescanBranch(targetNode) Then
            Exit Sub
        End If

        ' Normalize to a folder node if user right-clicked on a "Files" pseudo-child
        Dim nodeIsFilesSelection = IsFilesNode(targetNode)
        If nodeIsFilesSelection Then
            ' A Files pseudo-node's parent is the folder that actually gets rescanned.
            targetNode = targetNode.Parent
            If targetNode Is Nothing Then
                Exit Sub
            End If
        End If

        ' Fetch the folder path and ensure it still exists on disk
        Dim path As String = TryCast(targetNode.Tag, String)
        ' A Tag that is not a string gives Nothing here, which Directory.Exists also reports as
        ' missing.
        If Not Directory.Exists(path) Then
            ' Inform the user and remove missing node if necessary
            MessageBox.Show(Me, String.Format("{0}{1}{2}", strFolderNotExists, Environment.NewLine, path))
            RemoveMissingBranchFromTree(targetNode)
            Return
        End If

        ' Store the original size to calculate the size delta after the rescan
        Dim originalSize As Long = 0
        ' Read before the rescan so the delta can be computed afterwards; if the path has no entry
        ' the size stays 0 and the whole new size counts as growth.
        _currentFolderSizes?.TryGetValue(path, originalSize)

        ' Cancel any running scan before proceeding
        cancellationTokenSource?.Cancel()
        cancellationTokenSource = New CancellationTokenSource()
        Dim ct = cancellationTokenSource.Token

        biRescanBranch.Enabled = False

        ' OperationCanceledException derives from Exception, so its handler must stay first or
        ' cancellations would show a message box.
        Try
            ' Perform actual rescan and update UI state
            Await RescanAndRefreshNodeAsync(targetNode, ct, nodeIsFilesSelection)

            ' If the user cancelled the scan, skip any UI updates
            If ct.IsCancellationRequested Then Exit Try

            ' Fetch updated size and propagate deltas to ancestors and cache
            Dim latestSize As Long = 0
            _currentFolderSizes?.TryGetValue(path, latestSize)

            UpdateNodeSizeLabel(targetNode, latestSize)
            ' Only the change is pushed upward, e.g. 500 before and 800 after adds 300 to every
            ' ancestor.
            PropagateBranchDeltaToAncestors(targetNode, latestSize - originalSize)
            ' Cached sizes predate the delta, so they are dropped rather than patched.
            sizeCache.Clear()

            ApplyDefaultSort()

            ' A node whose TreeControl is Nothing is no longer attached to the tree, so selecting
            ' it would be pointless.
            If triggeredByPieChartMenu AndAlso originallySelectedTreeNode?.TreeControl IsNot Nothing Then
                ' Restore selection in the tree and update the history
                Me.atDirectory.SelectedNode = originallySelectedTreeNode
                originallySelectedTreeNode.EnsureVisible()
                RebuildHistoryAfterRescan(originallySelectedTreeNode)

                ' Remove the cached entry so the updated pie chart will regenerate new percentages
                Dim nodePath = TryCast(originallySelectedTreeNode.Tag, String)
                SyncLock pieChartPointCache
                    If Not String.IsNullOrEmpty(nodePath) Then
                        pieChartPointCache.Remove(nodePath)
                    End If
                End SyncLock


                ' Update pie chart with new data
                Await PopulatePieChartDataForNode(originallySelectedTreeNode, _currentAllNodes, _currentFolderSizes)
                Me.AddSeriesToPieChart(Me.pieChart, originallySelectedTreeNode)

            ElseIf Not targetNode.TreeControl Is Nothing Then
                Dim nodeToSelect As Node = targetNode

                ' After rescanning from a Files entry, selection moves back to the rebuilt Files
                ' child when one is still attached.
                If nodeIsFilesSelection Then
                    Dim filesChildNode As Node = Nothing
                    For Each n As Node In targetNode.Nodes.OfType(Of Node)()
                        If IsFilesNode(n) Then
                            filesChildNode = n
                            Exit For
                        End If
                    Next

                    If filesChildNode IsNot Nothing AndAlso Not filesChildNode.TreeControl Is Nothing Then
                        nodeToSelect = filesChildNode
                    End If
                End If

                atDirectory.SelectedNode = nodeToSelect
                nodeToSelect.EnsureVisible()
                RebuildHistoryAfterRescan(nodeToSelect)
            End If

            RelabelStatusBar()
        Catch ex1 As OperationCanceledException
            ' Scan was canceled; ignore silently
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' Runs on success, cancellation and error alike, so control state is restored even
            ' when the rescan fails.
            SetControlStatus()
        End Try
    End Sub

    ''' <summary>
    ''' Yields to the caller first, then pumps pending UI messages on the UI thread.
    ''' </summary>
    Private Async Function UpdateLoadingMessage(message As String) As Task
        Await Task.Yield()
        Await InvokeOnUIAsync(Sub() Application.DoEvents())
    End Function

    ''' <summary>
    ''' Entries are added or overwritten by key; keys missing from this node's children are never
    ''' removed here.
    ''' </summary>
    Private Async Function PopulatePieChartDataForNode(node As Node, allNodes As List(Of VolumeFilesystemScanner.VolumeNode), folderSizes As Dictionary(Of String, Long)) As Task
        Dim path = TryCast(node.Tag, String)
        If path Is Nothing Then Return
        Dim immediateChildren = GetImmediateChildrenForPath(path, folderSizes)
        For Each kvp In immediateChildren
            pieChartData(kvp.Key) = kvp.Value
        Next


        ' The work is synchronous; this only satisfies the Async signature.
        Await Task.CompletedTask
    End Function

End Class
End Namespace
