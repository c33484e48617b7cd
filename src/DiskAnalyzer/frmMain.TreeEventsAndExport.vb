Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports WMPCL

Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits Form

#Region "Analyzer - Folder"

    ''' <summary>
    ''' Handles the dialog to select the folder, calls the analyzer method and updates the GUI.
    ''' </summary>
    Private Async Sub biAnalyzeFolder_Click(sender As Object, e As EventArgs) Handles biAnalyzeFolder.Click
        Using fbdFolder As New FolderBrowserDialog()
            If fbdFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Await AnalyzeFolderPathAsync(fbdFolder.SelectedPath)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Triggered when a node in the AdvTree is selected (even through arrows/mouse).
    ''' Changes the TILE and updates the statistics.
    ''' </summary>
    Private Async Sub atDirectory_AfterNodeSelect(
        sender As Object,
        e As AdvTreeNodeEventArgs)

        ' Selection events raised while the first folder load fills the tree are ignored, as are
        ' events with no selected node.
        If _isInitialFolderLoad OrElse atDirectory.SelectedNode Is Nothing Then Exit Sub

        ' The node that is being left is pushed to history before currentParentPath is overwritten
        ' below.
        PushCurrentToHistory()

        Try
            ' While this flag is set, btnxFolderUp_Click returns at once. The Finally clears it
            ' even if chart population throws.
            _syncInProgress = True
            currentParentPath = If(atDirectory.SelectedNode.Tag?.ToString(), String.Empty)

            ' The chart is drawn straight away and drawn again after the data for this node is
            ' populated, so it never shows the previous node while awaiting.
            AddSeriesToPieChart(pieChart, atDirectory.SelectedNode)

            ' Both caches exist only after a scan has completed. Without them, only the first
            ' chart draw happens.
            If _currentAllNodes IsNot Nothing AndAlso _currentFolderSizes IsNot Nothing Then
                Await PopulatePieChartDataForNode(atDirectory.SelectedNode,
                                                  _currentAllNodes,
                                                  _currentFolderSizes)
                AddSeriesToPieChart(pieChart, atDirectory.SelectedNode)
            End If

            SetControlStatus()
            UpdateContextButtonsEnabled()
        Finally
            _syncInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Business logic of the button in the Intermediate Toolbar -folder up
    ''' Selects and expand the next node recursively according to the path.
    ''' </summary>
    Private Async Sub btnxFolderUp_Click(sender As Object, e As EventArgs) Handles btnxFolderUp.Click
        If _syncInProgress OrElse atDirectory.SelectedNode Is Nothing Then Return

        Dim folderUpPath As String = GetFolderUpPath(atDirectory.SelectedNode, Nothing)
        ' An empty path means there is no level to move up to, so the tree is left as it is.
        If String.IsNullOrEmpty(folderUpPath) Then Return

        Try
            _syncInProgress = True
            Dim targetNode As Node = Await ExpandTreeToPathAsync(folderUpPath)
            ' A node that is no longer attached to a tree control is not selected or expanded.
            If (targetNode IsNot Nothing) AndAlso (targetNode.TreeControl IsNot Nothing) Then
                atDirectory.SelectedNode = targetNode
                ExpandParentNodes(targetNode)
                targetNode.Expanded = True
                SyncFolderNodeIconForExpandState(targetNode)
                RebuildHistoryAfterRescan(targetNode)

                AddSeriesToPieChart(pieChart, targetNode)

                If _currentAllNodes IsNot Nothing AndAlso _currentFolderSizes IsNot Nothing Then
                    Await PopulatePieChartDataForNode(targetNode,
                                                      _currentAllNodes,
                                                      _currentFolderSizes)
                    AddSeriesToPieChart(pieChart, targetNode)
                End If

                SetControlStatus()
            End If
        Finally
            _syncInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Lazy-loading for subfolders in the TreeView allowing to easy expand folders in the treeview.
    ''' </summary>
    Private Async Sub atDirectory_BeforeExpand(
        sender As Object,
        e As AdvTreeNodeCancelEventArgs)

        ' Only a node whose single child is the strLoading placeholder is still unloaded. Nodes
        ' that are already loaded expand without rebuilding.
        Dim parentNode As Node = e.Node

        ' Do NOT block expand before load
        If parentNode.Nodes.Count = 1 AndAlso Object.Equals(parentNode.Nodes(0).Text, strLoading) Then
            Dim data As LazyTreeData = TryCast(parentNode.DataKey, LazyTreeData)
            If data IsNot Nothing Then
                ' Without a scan token source, lazy loading runs with CancellationToken.None and
                ' cannot be cancelled.
                Dim token As CancellationToken =
                    If(cancellationTokenSource IsNot Nothing,
                       cancellationTokenSource.Token,
                       CancellationToken.None)
                Try
                    Dim childNodes() As Node =
                        Await Task.Run(Function() BuildChildrenNodes(data.AllNodes, data.FolderSizes, data.Path, data.Depth + 1, token), token)
                    ' Results are dropped if the scan was cancelled during the build, so the
                    ' placeholder child stays in place.
                    If token.IsCancellationRequested Then Exit Sub
                    ' The tree is changed only on the UI thread. Removing index 0 removes the
                    ' placeholder before the real children are added.
                    Await InvokeOnUIAsync(
                        Sub()
                            ' repaint
                            parentNode.Nodes.RemoveAt(0)
                            parentNode.Nodes.AddRange(childNodes)
                            ' Parent path and history data are set after the children are
                            ' attached, so they see their final parent.
                            ApplyOperationToNodeRecursively(parentNode, AddressOf UpdateParentPathAndHistory)
                        End Sub)
                Catch opEx As OperationCanceledException
                    ' Scan canceled: exit silently
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the operation on the node and on every node below it.
    ''' </summary>
    Private Shared Sub ApplyOperationToNodeRecursively(node As Node, operation As Action(Of Node))
        operation(node)
        For Each child As Node In node.Nodes
            ApplyOperationToNodeRecursively(child, operation)
        Next
    End Sub

    ''' <summary>
    ''' Gives a lazily loaded node its icon, and when it is the selected node, makes it the
    ''' current parent path and the top of the navigation history.
    ''' </summary>
    Private Sub UpdateParentPathAndHistory(node As Node)
        If IsFilesNode(node) Then BindFileNodeIcon(node) Else SyncFolderNodeIconForExpandState(node)
        If node Is atDirectory.SelectedNode Then
            currentParentPath = If(node.Tag?.ToString(), String.Empty)
            RebuildHistoryAfterRescan(node)
        End If
    End Sub
#End Region

#Region "ContextMenuStrip - Export results"
    Private Async Sub biExportToCSV_Click(sender As Object, e As EventArgs) Handles biExportToCSV.Click
        Await RunExportAsync(strExportToCSV,
                             "CSV files (*.csv)|*.csv",
                             "csv",
                             strExportCsvDoneAsk,
                             AddressOf ExportScanResultAsCsv)
    End Sub

    Private Async Sub biExportTreeStructureToTxt_Click(sender As Object, e As EventArgs) Handles biExportTreeStructureToTxt.Click
        Await RunExportAsync(strExportTreeStructureToTxt,
                             "Text files (*.txt)|*.txt",
                             "txt",
                             strExportTxtDoneAsk,
                             AddressOf ExportScanResultAsTxt)
    End Sub

    ''' <summary>
    ''' Shared scaffolding for the “Export results to …” menu entries.
    ''' ----------------------------------------------------------------
    ''' • <paramref name="title" />       – SaveFileDialog caption and Dialog title
    ''' • <paramref name="filter" />      – File type filter (e.g. "CSV files (*.csv)|*.csv")
    ''' • <paramref name="defaultExt" />  – Default extension appended automatically
    ''' • <paramref name="doneAskMessage" /> – Question once export finished (“…Open?”)
    ''' • <paramref name="worker" />     – Method that performs the export.
    ''' </summary>
    Private Async Function RunExportAsync(title As String,
                                    filter As String,
                                    defaultExt As String,
                                    doneAskMessage As String,
                                    worker As Action(Of String)) As Task

        ' Export silently does nothing until a scan has filled every cache it reads.
        If _currentAllNodes Is Nothing OrElse
           String.IsNullOrEmpty(_currentRootPath) OrElse
           _currentFolderSizes Is Nothing OrElse
           _dirsByParent Is Nothing OrElse
           _filesByParent Is Nothing Then Exit Function

        Using sfdExport As New SaveFileDialog()
            sfdExport.Title = title
            sfdExport.Filter = filter
            sfdExport.DefaultExt = defaultExt
            sfdExport.AddExtension = True
            sfdExport.FileName = BuildDefaultExportFileName(_currentRootPath, defaultExt)

            If sfdExport.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Function

            ' Capture the path the user selected
            Dim targetPath As String = sfdExport.FileName
            ' The previous status text is kept so it can be restored if the export fails.
            Dim currentText As String = liStatus.Text

            Try
                ' Show toast
                liStatus.Text = strExportingStatus
                ' The long timeout keeps the toast open until it is closed explicitly in the
                ' Finally below.
                ShowHelpTip.ShowToastNotification(Me, strExportingStatus,
                                                  3600000, eToastPosition.MiddleCenter, True, False)

                Try
                    ' The worker runs on a thread-pool thread, so it must not touch controls. Any
                    ' exception it throws is rethrown here and handled by the outer Catch.
                    Await Task.Run(Sub() worker(targetPath))
                Finally
                    ' Close the toast notification once done, whether success or failure
                    ToastNotification.Close(Me)
                    Enabled = True
                End Try

                ' Update status with the final path
                liStatus.Text = strExportedStatus & ": " & targetPath
                ' Ask the user if they want to open the exported file after completion
                If MessageBox.Show(doneAskMessage, strExport,
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Try
                        ' Shell execution opens the file with the application registered for its
                        ' extension. A failure here is only reported, because the export itself
                        ' has already succeeded.
                        Dim psiInfo As New ProcessStartInfo(targetPath) With {
                                .UseShellExecute = True
                                }
                        Process.Start(psiInfo)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message)
                    End Try
                End If
            Catch ex As Exception
                ' The earlier status text is restored because the export did not complete.
                liStatus.Text = currentText
                MessageBox.Show(ex.Message)
            End Try
        End Using
    End Function

#End Region

End Class
End Namespace
