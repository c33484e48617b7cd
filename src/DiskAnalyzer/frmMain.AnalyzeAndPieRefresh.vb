Option Strict On
Option Explicit On

' .NET Namespaces
Imports System.IO
Imports System.Threading

Namespace DiskAnalyzer
    Partial Public Class frmMain
        Inherits System.Windows.Forms.Form

        ' RefreshFilesPie: runs ComputeFilesPie on a background task, updates UI on completion.
        Private Async Function RefreshFilesPieAsync(filesNode As DevComponents.AdvTree.Node) As Task
            ' RefreshPieAsync shares _pieCts, so a refresh of either kind cancels any pending
            ' refresh of the other.
            _pieCts?.Cancel()
            _pieCts = New CancellationTokenSource()
            Dim ct = _pieCts.Token

            Try
                ct.ThrowIfCancellationRequested()
                ' The token only stops the task from starting. ComputeFilesPie does not see it, so the
                ' check below throws away results from a refresh that a newer call has since
                ' replaced.
                Dim values = Await Task.Run(Function() ComputeFilesPie(filesNode), ct)
                ct.ThrowIfCancellationRequested()
                Await InvokeOnUIAsync(Sub()
                                          If values IsNot Nothing Then
                                              UpdateChartWithSeries(pieChart, values)
                                          Else
                                              ' A Nothing result clears the chart with an empty
                                              ' list rather than leaving stale slices.
                                              UpdateChartWithSeries(pieChart, New List(Of DevComponents.DotNetBar.Charts.PieSeriesPoint)())
                                          End If
                                      End Sub)
            Catch ex As OperationCanceledException
            Catch ex As Exception
#If DEBUG Then
                Console.WriteLine("RefreshFilesPieAsync error: " & ex.Message)
#End If
            End Try
        End Function

        ' RefreshPie: waits briefly, then runs ComputePieChartPoints on a background task and updates the UI.
        Private Async Function RefreshPieAsync(node As DevComponents.AdvTree.Node) As Task
            _pieCts?.Cancel()
            _pieCts = New CancellationTokenSource()
            Dim ct = _pieCts.Token

            ' Debounce: when calls come within 120 ms of each other, only the last one reaches
            ' ComputePieChartPoints. A cancel during the delay ends this task as cancelled instead of
            ' reaching the Return below.
            Await Task.Delay(120, ct)
            If ct.IsCancellationRequested Then Return

            ' No exception handling here, so errors from ComputePieChartPoints reach the caller.
            Dim values = Await Task.Run(Function() ComputePieChartPoints(node, TryCast(node.Tag, String)), ct)
            If ct.IsCancellationRequested Then Return

            Await InvokeOnUIAsync(Sub()
                                      UpdateChartWithSeries(pieChart, values)
                                  End Sub)
        End Function

        ' Tree Style Updates
        ''' <summary>
        ''' Expands the folder tree along the specified path.
        ''' 
        ''' Compares the file/folder path tags in the folder tree so that the node with 
        ''' the exact path can be found.
        ''' </summary>
        ''' <param name="fullPath">The path to expand the tree to.</param>
        ''' <returns>The deepest node that matches the path.</returns>
        Private Async Function ExpandTreeToPathAsync(fullPath As String) As Task(Of DevComponents.AdvTree.Node)
            If String.IsNullOrWhiteSpace(fullPath) OrElse atDirectory.Nodes.Count = 0 Then
                Return Nothing
            End If

            ' Check that we are looking for referenced files that use the tag [Files] in a path.
            Dim hasFilesTag As Boolean = fullPath.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase)
            ' For example, "C:\Data[Files]" becomes "C:\Data". A match then targets that folder's
            ' files node instead of the folder itself.
            If hasFilesTag Then
                fullPath = fullPath.Substring(0, fullPath.Length - "[Files]".Length)
            End If

            Dim extIndex As Integer = fullPath.IndexOf("|ext:", StringComparison.OrdinalIgnoreCase)
            ' Only a marker after the first character is stripped.
            If extIndex > 0 Then
                fullPath = fullPath.Substring(0, extIndex)
            End If

            ' Trimming the separator makes "C:\Data\" and "C:\Data" compare equal. Child tags are
            ' trimmed the same way below.
            Dim rootTag As String = Path.GetFullPath(fullPath).TrimEnd(Path.DirectorySeparatorChar)
            Dim parentNode As DevComponents.AdvTree.Node = atDirectory.Nodes(0)
            parentNode.Expanded = True
            SyncFolderNodeIconForExpandState(parentNode)

            Dim childNodeTag As String = Nothing
            Dim matchingChildNode As DevComponents.AdvTree.Node = Nothing
            Do
                ' Make sure the current node is expanded before its children are compared.
                If Not parentNode.Expanded Then
                    parentNode.Expanded = True
                    SyncFolderNodeIconForExpandState(parentNode)
                    ' Hands control back to the UI message loop once before this node's children
                    ' are read.
                    Await Task.Yield()
                End If

                ' Find the child node whose tag matches the path so we can go down to the child level.
                matchingChildNode = Nothing
                For Each node As DevComponents.AdvTree.Node In parentNode.Nodes
                    childNodeTag = TryCast(node.Tag, String)
                    If String.IsNullOrWhiteSpace(childNodeTag) Then Continue For

                    ' This runs before the skip below, so the target's own files node is the only
                    ' [Files] node that can match.
                    If hasFilesTag AndAlso childNodeTag.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
                        Dim normalizedFilesFolder As String = childNodeTag.Substring(0, childNodeTag.Length - "[Files]".Length).TrimEnd(Path.DirectorySeparatorChar)
                        If String.Equals(normalizedFilesFolder, rootTag, StringComparison.OrdinalIgnoreCase) Then
                            matchingChildNode = node
                            Exit For
                        End If
                    End If

                    ' Skip other [Files] nodes.
                    If childNodeTag.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If

                    ' Normalize the child path; skip tags that are not valid paths.
                    Dim normalizedChildPath As String
                    Try
                        normalizedChildPath = Path.GetFullPath(childNodeTag).TrimEnd(Path.DirectorySeparatorChar)
                    Catch
                        ' Tags that GetFullPath rejects are skipped instead of ending the search.
                        Continue For
                    End Try

                    ' Locate the selected node path in the child level. If not found then recurse into another level.
                    If String.Equals(normalizedChildPath, rootTag, StringComparison.OrdinalIgnoreCase) OrElse
                    rootTag.StartsWith(normalizedChildPath & Path.DirectorySeparatorChar.ToString(), StringComparison.OrdinalIgnoreCase) Then
                        ' The separator appended to the prefix test keeps C:\Data from matching
                        ' C:\Database\x, so only the exact folder or a true ancestor of the target
                        ' is taken.
                        matchingChildNode = node
                        Exit For
                    End If
                Next

                ' Found a child node of the parent. Now we let it expand and continue from it
                ' to go down to the level of the selected node.
                If matchingChildNode IsNot Nothing Then
                    parentNode = matchingChildNode
                    parentNode.Expanded = True
                    SyncFolderNodeIconForExpandState(parentNode)
                    ' A [Files] target ends only on the files node. A folder target ends only on
                    ' an exact match. An ancestor match loops again one level deeper.
                    If hasFilesTag Then
                        Dim tagWithFiles As String = TryCast(parentNode.Tag, String)
                        If tagWithFiles IsNot Nothing AndAlso tagWithFiles.EndsWith("[Files]", StringComparison.OrdinalIgnoreCase) Then
                            Exit Do
                        End If
                    Else
                        Dim folderTag As String = TryCast(parentNode.Tag, String)
                        If folderTag IsNot Nothing AndAlso String.Equals(Path.GetFullPath(folderTag).TrimEnd(Path.DirectorySeparatorChar), rootTag, StringComparison.OrdinalIgnoreCase) Then
                            Exit Do
                        End If
                    End If
                Else
                    ' No child leads toward the target, so the deepest ancestor reached is
                    ' returned.
                    Exit Do
                End If
            Loop

            ' When the tree has nodes, the result is never Nothing. At worst it is the root node.
            Return parentNode
        End Function

        ''' <summary>
        ''' Analyze the selected Drive, cancelling any scan in progress.
        ''' </summary>
        Private Async Function RunAnalyzeSelectedDriveAsync() As Task
            Dim drive As DriveInfo = _selectedDrive
            If drive Is Nothing Then Return

            ' The drive scan and the folder scan share cts, so starting either one cancels the
            ' other.
            cts?.Cancel()
            cts = New CancellationTokenSource()

            Try
                Await PopulateFolderAdvTreeAsync(drive.Name)
                ' Reached only when the scan finishes. A cancelled or failed scan leaves the drive
                ' unmarked.
                MarkDriveScanned(drive)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End Function

        Private Async Sub biDrive_Click(sender As Object, e As EventArgs)
            Dim driveItem As DevComponents.DotNetBar.ButtonItem = TryCast(sender, DevComponents.DotNetBar.ButtonItem)
            Dim clickedDrive As DriveInfo = TryCast(driveItem?.Tag, DriveInfo)
            ' Clicks from items without a DriveInfo tag are ignored.
            If clickedDrive IsNot Nothing Then
                _selectedDrive = clickedDrive
                UpdateDriveInfo()

                ' Update the status bar.
                liStatus.Text = driveItem.Text

                Await RunAnalyzeSelectedDriveAsync()
            End If
        End Sub

        ''' <summary>
        ''' Analyze the selected path, cancelling any scan in progress.
        ''' </summary>
        ''' <param name="folderPath">The folder path being analyzed.</param>
        Private Async Function AnalyzeFolderPathAsync(folderPath As String) As Task
            ' Empty or missing folders are ignored without a message.
            If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) Then
                Return
            End If

            cts?.Cancel()
            cts = New CancellationTokenSource()

            Try
                Await PopulateFolderAdvTreeAsync(folderPath)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                ' Cancellation is silent. Any other error is shown to the user.
                MessageBox.Show(ex.Message)
            End Try
        End Function
    End Class
End Namespace
