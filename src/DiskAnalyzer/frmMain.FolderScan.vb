' Loads a folder into the directory tree and pie chart, and refreshes single nodes later. The
' initial load runs scanning, index building, folder-size aggregation and tree construction on
' worker threads, then attaches the finished root node and fills the chart on the UI thread. The
' last scan's node list, folder sizes, root path and root total are kept in form fields, which the
' per-node rescan reuses for its pie data. Both paths show the initializing form before work
' starts and hide it in a Finally block.
Imports System.IO
Imports System.Threading
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Charts
Imports WMPCL

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits Form


    ''' <summary>
    ''' Set for the whole load and cleared in Finally, so it resets on success, cancellation and
    ''' error alike.
    ''' </summary>
    Public Async Function PopulateFolderAdvTreeAsync(ByVal folderPath As String) As Task
        _isInitialFolderLoad = True

        pieChartData.Clear()
        pieChart.ChartSeries.Clear()
        ' The percent map is cleared under the same lock object other code uses for it, so the
        ' clear is serialized with those users.
        SyncLock _nodePercentLock
            _nodePercent.Clear()
        End SyncLock
        atDirectory.Nodes.Clear()
        UpdateExportButtonState()
        SetControlStatus()

        Await InvokeOnUIAsync(AddressOf ShowInitializingForm)

        ' Cancelling the old source before replacing it signals any earlier load still running;
        ' this load keeps its own token copy.
        cancellationTokenSource?.Cancel()
        cancellationTokenSource = New CancellationTokenSource()
        Dim token As CancellationToken = cancellationTokenSource.Token

        Try
            Dim cleanPath As String = Path.GetPathRoot(folderPath)
            Dim drive As New DriveInfo(cleanPath)

            ' === Full filesystem scan and size aggregation ===
            Await UpdateLoadingMessage("Reading structures for folder...")
            Dim resultList As List(Of VolumeFilesystemScanner.VolumeNode) = Await Task.Run(Function() _
                VolumeFilesystemScanner.GetAllNodesOnVolume(folderPath, False, token), token)

            Await Task.Run(Sub() BuildIndexes(resultList), token)

            ' Index building is not passed the token, so cancellation is checked here before the
            ' size pass starts.
            If token.IsCancellationRequested Then Exit Function

            Await UpdateLoadingMessage("Calculating folder sizes...")
            Dim folderResults As Dictionary(Of String, Long) =
                Await Task.Run(Function() ComputeAllFolderSizes(resultList, folderPath), token)

            ' These fields are set only after sizes are computed; RescanAndRefreshNodeAsync later
            ' passes them to PopulatePieChartDataForNode.
            _currentAllNodes = resultList
            _currentFolderSizes = folderResults
            _currentRootPath = folderPath

            Dim rootTotal As Long
            ' If the size map has no entry keyed by folderPath, the root total falls back to 0
            ' instead of throwing.
            If Not folderResults.TryGetValue(folderPath, rootTotal) Then rootTotal = 0
            _scanRootTotalBytes = rootTotal

            Await UpdateLoadingMessage("Building tree view...")
            Dim rootNode = Await Task.Run(Function() BuildTreeInMemory(resultList, folderResults, folderPath, 0, token), token)

            ' The tree is built off-thread but added to the control only here, on the UI thread.
            Await InvokeOnUIAsync(
                Sub()
                    rootNode.Text = ComposeRootNodeText(rootNode.Text, _scanRootTotalBytes)
                    atDirectory.Nodes.Add(rootNode)
                    atDirectory.RefreshRequested = True
                End Sub)

            ' The chart follows whatever node the tree has selected after the root is added.
            Await PopulatePieChartDataForNode(atDirectory.SelectedNode, resultList, folderResults)
            AddSeriesToPieChart(pieChart, atDirectory.SelectedNode)
            UpdateExportButtonState()
            SetControlStatus()
            ApplyDefaultSort()
        Catch ex As OperationCanceledException
            ' Swallowed; loading panel will be hidden by finally
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            _isInitialFolderLoad = False
            ' Hiding is marshalled to the UI thread if needed, and its exceptions are ignored so
            ' they cannot replace the original error.
            Try
                If InvokeRequired Then
                    Invoke(Sub() HideInitializingForm())
                Else
                    HideInitializingForm()
                End If
            Catch
                ' Ignore
            End Try
        End Try
    End Function


    Private Async Function RescanAndRefreshNodeAsync(node As Node, token As CancellationToken,
                                                     Optional skipFinalSelectionAndPie As Boolean = False) As Task

        ' Nodes without a rooted path in Tag return early, before the loading form is shown.
        If node Is Nothing Then Return
        Dim effectivePath As String = TryCast(node.Tag, String)
        If String.IsNullOrWhiteSpace(effectivePath) OrElse Not Path.IsPathRooted(effectivePath) Then
            Return
        End If

        token.ThrowIfCancellationRequested()

        Dim desiredPath As String = ResolveEffectivePath(node, Me.pieChartTag, False)

        Await InvokeOnUIAsync(AddressOf ShowInitializingForm)

        Try
            If ShouldRescanAsDrive(effectivePath) Then
                Await RescanDriveNodeAsync(effectivePath, node, token)
            Else
                Await RescanFolderNodeAsync(effectivePath, node, token)
            End If

            token.ThrowIfCancellationRequested()
            ' Callers refreshing several nodes can skip this and set selection and the pie chart
            ' once at the end.
            If Not skipFinalSelectionAndPie Then
                Await PopulatePieChartDataForNode(node, _currentAllNodes, _currentFolderSizes)
                Await InvokeOnUIAsync(
                    Sub()
                        atDirectory.SelectedNode = node
                        AddSeriesToPieChart(pieChart, node)
                    End Sub)
            End If
        Finally
            ' Cancellation exceptions are not caught here, so they reach the caller, but the
            ' loading form is still hidden.
            Dim hideAction As Action = Sub() HideInitializingForm()
            If atDirectory.InvokeRequired Then atDirectory.Invoke(hideAction) Else hideAction()
        End Try
    End Function



End Class
End Namespace
