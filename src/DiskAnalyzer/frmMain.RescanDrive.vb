' Rescans a drive and rebuilds its tree node and pie chart from the results. First it clears the
' chart state. It then scans the volume, builds indexes and computes folder sizes on background
' tasks. Next it updates the tree on the UI thread, stores the results in shared fields and fills
' the chart from them.
Imports System.IO
Imports System.Threading
Imports DevComponents.AdvTree
Imports WMPCL

Namespace DiskAnalyzer
Partial Public Class frmMain

#Region "Load Drive Async"
    Private Async Function RescanDriveNodeAsync(drivePath As String, parentNode As Node, token As CancellationToken) As Task
#Region "Loading Pic"
        Await UpdateLoadingMessage($"Reading volume structures...")

        pieChartData.Clear()
        ' The point cache is cleared under its lock, so other code that takes the same lock never
        ' sees it half-cleared.
        SyncLock pieChartPointCache
            pieChartPointCache.Clear()
        End SyncLock
        Await InvokeOnUIAsync(Sub()
                                  pieChart.ChartSeries.Clear()
                              End Sub)

#End Region

        ' Set up the data structures
        Dim driveInfo = New DriveInfo(drivePath)

        ' The scan checks the token as it reads, so a cancellation stops it part-way.
        Dim volumeNodes = Await Task.Run(Function() VolumeFilesystemScanner.GetAllNodesOnVolume(driveInfo.RootDirectory.FullName, False, token), token)

#Region "Loading Pic"
        Await UpdateLoadingMessage($"Indexing files and folders...")
#End Region

        Await Task.Run(Sub()
                           BuildIndexes(volumeNodes)
                       End Sub, token)

#Region "Loading Pic"

        Await UpdateLoadingMessage($"Rebuilding drive tree...")

#End Region

        _scanRootTotalBytes = GetDriveTotalBytesSafe(driveInfo)

        ' The token only stops this task from starting, since ComputeAllFolderSizes is not given
        ' it.
        Dim allFolderSizes = Await Task.Run(Function() ComputeAllFolderSizes(volumeNodes, driveInfo.Name), token)

        ' Ensure UI update is on the main thread
        Await InvokeOnUIAsync(Sub()
                                  ' Child nodes are built one level deep.
                                  UpdateAdvTreeNode(atDirectory, parentNode, BuildChildrenNodes(volumeNodes, allFolderSizes, driveInfo.Name, 1, token))
                                  UpdateExportButtonState()
                                  SetControlStatus()
                              End Sub)

        ' These fields change only after every earlier step succeeds, so a cancelled or failed
        ' rescan leaves the previous results in place.
        _currentAllNodes = volumeNodes
        _currentFolderSizes = allFolderSizes
        _currentRootPath = driveInfo.RootDirectory.FullName

#Region "Loading Pic"

        Await UpdateLoadingMessage($"Updating pie chart...")
#End Region

        Await PopulatePieChartDataForNode(parentNode, volumeNodes, allFolderSizes)
        ' The series is added only after the awaited data fill finishes, and the chart is redrawn
        ' on the UI thread.
        AddSeriesToPieChart(pieChart, parentNode)

        Await InvokeOnUIAsync(Sub()
                                  pieChart.Update()
                              End Sub)

    End Function
#End Region

End Class
End Namespace
