Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports WMPCL


Namespace DiskAnalyzer
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Const DotNetBarLicenseKey As String = "YOUR-DOTNETBAR-LICENSE-KEY"
    Private pieChartData As New ConcurrentDictionary(Of String, Long)()
    Private ReadOnly pieChartPointCache As New Dictionary(Of String, List(Of PieSeriesPoint))()

    Private chartSeries As ChartSeries
    Private nodeHistory As New Stack(Of Node)()
    Private currentParentPath As String = ""
    Private lastSelectedNode As Node = Nothing
    Private lastSelectedOrdinalValue As Integer = -1
    Private cancellationTokenSource As CancellationTokenSource
    Private cts As CancellationTokenSource
    Private directoryNodes As New Dictionary(Of String, Node)()
    Private sizeCache As New Dictionary(Of Node, Long)()

    Private ReadOnly _nodePercent As New Dictionary(Of Node, Single)()
    Private ReadOnly _nodePercentLock As New Object
    Private _scanRootTotalBytes As Long
    Private isDrivePopulation As Boolean = False
    Private _selectedDrive As DriveInfo
    ''' <summary>
    ''' Drive roots are compared case-insensitively, so "c:\" and "C:\" refer to the same button,
    ''' scan mark and icon.
    ''' </summary>
    Private ReadOnly _driveButtonsByRoot As New Dictionary(Of String, ButtonItem)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _scannedDriveRoots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _driveIconCache As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    Private Const DriveSymbolDefault As String = "59509"
    Private Const ScannedDriveSymbol As String = "58826"

    Private pieChart As PieChart
    Private chartControl1 As ChartControl
    Private _pieContextMenuBar As ContextMenuBar
    Private _pieContextRoot As ButtonItem
    Private imgFile As Image
    Private imgFolder As Image
    Private imgOpenFolder As Image
    Private _PieSelectedNode As Node
    Private isMenuFromPieChart As Boolean = False
    Private pieChartTag As String
    Private scanNode As Node
    Private _currentAllNodes As List(Of VolumeFilesystemScanner.VolumeNode)
    Private _currentFolderSizes As Dictionary(Of String, Long)
    Private _currentRootPath As String
    Private _childCounts As Dictionary(Of String, (Integer, Integer))
    Private _filesByParent As Dictionary(Of String, List(Of VolumeFilesystemScanner.VolumeNode))
    Private _dirsByParent As Dictionary(Of String, List(Of VolumeFilesystemScanner.VolumeNode))
    Private _childFlags As Dictionary(Of String, (Boolean, Boolean))
    Private _pieCts As CancellationTokenSource
    Private _isInitialFolderLoad As Boolean
    Private _initFinished As Boolean
    Private _initializingForm As frmInitializing
    Private _syncInProgress As Boolean

    Private strCompleted As String = "Analysis completed."
    Private strUsed As String = "Used"
    Private strTotal As String = "Total"
    Private strTarget As String = "Target"
    Private strFiles As String = "Files"
    Private strLoading As String = "Loading..."
    Private strExport As String = "Export"
    Private strExportTitle As String = "Folder tree structure"
    Private strExportDirectory As String = "Directory"
    Private strExportCreationDate As String = "Creation Date"
    Private strExportTotalLabel As String = "Total"
    Private strExportFolders As String = "Folders"
    Private strExportFilesLabel As String = "Files"
    Private strExportToCSV As String = "Export to CSV"
    Private strExportTreeStructureToTxt As String = "Export Tree Structure to TXT"
    Private strExportCsvDoneAsk As String = "Export completed. Open the CSV file now?"
    Private strExportTxtDoneAsk As String = "Export completed. Open the TXT file now?"
    Private strExportingStatus As String = "Exporting, please wait..."
    Private strExportedStatus As String = "Exported"
    Private strFolderNotExists As String = "The folder no longer exists and will be removed from the list."
    Private strContextMenuAdded As String = "The context menu has been added successfully."
    Private strContextMenuRemoved As String = "The context menu has been removed successfully."

    Private ReadOnly menuAnalyzeFolderName As String = "DiskAnalyzer"
    Private menuAnalyzeFolderFriendlyName As String = "Analyze Folder"
    Private _pendingShellAnalyzeFolder As String
    Private Const NodeIconBaseSize As Integer = 20

    Private Const MAX_DEPTH_SYSTEM As Integer = 4
    Private Const TxtNameColumnWidth As Integer = 100

    ''' <summary>
    ''' These are binary multiples: 1 KB = 1024 bytes, 1 MB = 1024^2 bytes, 1 GB = 1024^3 bytes. For
    ''' example, 1610612736 bytes is 1.5 GB.
    ''' </summary>
    Private Shared ReadOnly HumanSizeMultiplierKb As Decimal = 1024D
    Private Shared ReadOnly HumanSizeMultiplierMb As Decimal = 1048576D
    Private Shared ReadOnly HumanSizeMultiplierGb As Decimal = 1073741824D
    ''' <summary>
    ''' Comma, double quote, LF and CR are the characters that carry meaning inside a CSV field.
    ''' </summary>
    Private Shared ReadOnly _csvSpecialChars As Char() = {","c, """"c, Convert.ToChar(10), Convert.ToChar(13)}
    ''' <summary>
    ''' CR, LF and tab would break the line and column layout of the text tree.
    ''' </summary>
    Private Shared ReadOnly _txtBadChars As Char() = {Convert.ToChar(13), Convert.ToChar(10), Convert.ToChar(9)}

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer = Nothing

    Friend BarStatusbar As DevComponents.DotNetBar.Bar
    Friend liStatus As DevComponents.DotNetBar.LabelItem
    Friend Bar1 As DevComponents.DotNetBar.Bar
    Friend biClose As DevComponents.DotNetBar.ButtonItem
    Friend panLeft As System.Windows.Forms.Panel
    Friend atDirectory As DevComponents.AdvTree.AdvTree
    Friend NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Private elementStyle3 As DevComponents.DotNetBar.ElementStyle
    Private elementStyle2 As DevComponents.DotNetBar.ElementStyle
    Friend ExpandableSplitter1 As DevComponents.DotNetBar.ExpandableSplitter
    Friend peUP As DevComponents.DotNetBar.PanelEx

    Friend WithEvents btnxFolderUp As DevComponents.DotNetBar.ButtonX
    Private pnlChart As System.Windows.Forms.Panel
    Friend WithEvents biAnalyzeDrives As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biAnalyzeFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biOpenFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biExploreFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biRescanBranch As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biUnit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biUnitAuto As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biUnitGB As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biUnitMB As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biUnitKB As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biUnitBytes As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biExport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biExportToCSV As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents biExportTreeStructureToTxt As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents cbiAddToCM As DevComponents.DotNetBar.CheckBoxItem

    Public Sub New()
        InitializeComponent()
        InitializeDisplayUnit()
        ' LoadIcons must run before anything binds node icons, because the Bind helpers read
        ' imgFile, imgFolder and imgOpenFolder and would assign Nothing otherwise.
        LoadIcons()
        ' Node icons are assigned through node.Image. Every Bind helper resets the image keys to
        ' empty and the indexes to -1, so no node refers to an image list entry.
        atDirectory.ImageList = Nothing
        LoadDriveButtons()
        PieChartInitialize()
        AddHandler atDirectory.Paint, AddressOf OnAtDirectoryPaint
    End Sub

    Private Function FilesLabel() As String
        Return $"[{strFiles}]"
    End Function
    Private Function FilesLabelWithCount(fileCount As Integer) As String
        ' A negative count is shown as zero, for example "[0 Files]", never "[-3 Files]".
        If fileCount < 0 Then fileCount = 0
        Return $"[{fileCount} {strFiles}]"
    End Function

    Private Function GetDriveIconImage(driveRoot As String, targetSize As Integer) As Image

        If String.IsNullOrWhiteSpace(driveRoot) Then Return Nothing

        Dim cached As Image = Nothing
        ' The key includes the size, so one drive can be cached at several sizes, for example
        ' "C:\::20".
        Dim key As String = $"{driveRoot}::{targetSize}"

        SyncLock _driveIconCache
            ' The same cached Image instance goes to every caller with this key, so disposing it
            ' would affect every node that shows it.
            If _driveIconCache.TryGetValue(key, cached) Then Return cached
        End SyncLock

        Dim icon As Image = Nothing
        Try
            ' Lookup failures are swallowed and leave icon as Nothing; BindDriveRootNodeIcon then
            ' falls back to other images.
            icon = MyClsIcon.GetFileFolderDefaultImage(driveRoot, MyClsIcon.IconSize.Large)
        Catch
        End Try

        ' A zero or negative target size keeps the icon at its native size.
        If icon IsNot Nothing AndAlso targetSize > 0 Then
            If icon.Width <> targetSize OrElse icon.Height <> targetSize Then
                Dim resized As Image = Nothing
                Try
                    resized = MyClsIcon.ResizeImageByDPI(icon, targetSize, targetSize)
                Catch
                End Try
                ' Dispose the original only when the resize produced a separate image; if it
                ' handed back the same instance, disposing it would leave the caller with a
                ' disposed image.
                If resized IsNot Nothing AndAlso Not ReferenceEquals(resized, icon) Then
                    Try
                        icon.Dispose()
                    Catch
                    End Try
                    icon = resized
                End If
            End If
        End If

        ' A null result is never cached, so a failed lookup is retried on the next call.
        If icon IsNot Nothing Then
            SyncLock _driveIconCache
                ' The lock is released while the icon loads, so two callers can build the same key
                ' at once. The first one stored wins, and the later image is returned but not
                ' cached.
                If Not _driveIconCache.ContainsKey(key) Then _driveIconCache(key) = icon
            End SyncLock
        End If

        Return icon
    End Function

    Private Shared Function FilesCacheKey(node As Node) As String
        ' The prefix keeps a file list entry distinct from any key that uses the bare folder path
        ' of the same node.
        Return $"FILES::{node.Tag}"
    End Function


    Private Sub ApplyRootNodeStyle(rootNode As Node)
        If rootNode Is Nothing Then Exit Sub

        'Level 1 must use the AdvTree Level-1 style, not the app theme resource style.
        If atDirectory.NodeStyle IsNot Nothing Then
            rootNode.Style = atDirectory.NodeStyle
        End If

        If atDirectory.NodeStyleSelected IsNot Nothing Then
            rootNode.StyleSelected = atDirectory.NodeStyleSelected
        End If
    End Sub


    Private _displayUnitCache As SizeDisplayUnit = SizeDisplayUnit.Auto
    Private Sub InitializeDisplayUnit()
        Dim u As SizeDisplayUnit = Me.DisplayUnit
        ' Keeps a copy of the stored unit so later reads do not need to query DisplayUnit again.
        _displayUnitCache = u
        ' Exactly one unit item ends up checked, matching the stored unit.
        biUnitAuto.Checked = (u = SizeDisplayUnit.Auto)
        biUnitGB.Checked = (u = SizeDisplayUnit.GB)
        biUnitMB.Checked = (u = SizeDisplayUnit.MB)
        biUnitKB.Checked = (u = SizeDisplayUnit.KB)
        biUnitBytes.Checked = (u = SizeDisplayUnit.Bytes)
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MultiLanguage()
        SetControlProperty()
        ' The title shows Major.Minor.Build only, for example "v2.1.7"; the revision number is
        ' left out.
        Me.Text = $"{appTitle} v{My.Application.Info.Version.Major}.{My.Application.Info.Version.Minor}.{My.Application.Info.Version.Build}"

        'Check Windows version, running instance, registration and startup password
        If Not (DetectWindowsVersion.WindowsVersionOK() AndAlso Not InstanceRunning.InstanceRunning() AndAlso RegistrationSubscription.LocalRegistrationOK(Me)) OrElse Not StartupPassword.IsDetectPasswordOK() Then
            'Exit the program
            Application.Exit()
            ' End terminates the process at once, so nothing after this block runs for a rejected
            ' start.
            Application.DoEvents()
            End
        End If

        InitShellContextMenu()

        'Pre-filled the program window if received any from the startup parameter
        If alFileFolders.Count > 0 Then
            Dim strFolderPath As String = TryCast(alFileFolders(0), String)
            ' Only the first startup argument is used, and the list is cleared so it is not
            ' handled again.
            alFileFolders.Clear()
            ' The argument is ignored without a message unless it is an existing folder rather
            ' than a file.
            If Not String.IsNullOrWhiteSpace(strFolderPath) AndAlso IO.Directory.Exists(strFolderPath) AndAlso FileDirectoryInfo.IsFolderNoFile(strFolderPath) Then
                ' The folder is only recorded here; the analysis itself does not start during
                ' Load.
                _pendingShellAnalyzeFolder = strFolderPath
            End If
        End If


        ' Form.Opacity ranges from 0.0 to 1.0, and values above 1.0 are treated as fully opaque.
        Opacity = 100 'Control the Fading animation effect using preset Opacity = 0 in the form designer
        'Set the initiated flag to enable the CheckedChanged handling
        _initFinished = True
    End Sub

    ''' <summary>
    ''' Analyzes the folder that Load recorded from the startup arguments, once the window shows.
    ''' </summary>
    Private Async Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim folderPath As String = _pendingShellAnalyzeFolder
        _pendingShellAnalyzeFolder = Nothing
        Await AnalyzeFolderPathAsync(folderPath)
    End Sub

    Private Sub InitShellContextMenu()

        ' The shell entry takes its name from the button text. MultiLanguage runs earlier in Load,
        ' so the entry gets the translated label.
        menuAnalyzeFolderFriendlyName = biAnalyzeFolder.Text

        '========== Install the Shell Context Menu ==========================
        'It comes with handle to HKCR registry trees hence need to run as administrator
        cbiAddToCM.Checked = ShellContextMenu.CreateReceiveFileCM("Directory", menuAnalyzeFolderName, menuAnalyzeFolderFriendlyName, Application.ExecutablePath, EnumShellType.AnalyzeFolder.ToString, True, ShellContextMenu.EnumItemPosition.Top, Application.ExecutablePath, "0", "400", False, False)
    End Sub

    Private Sub cbiAddToCM_CheckedChanged(sender As Object, e As CheckBoxChangeEventArgs) Handles cbiAddToCM.CheckedChanged
        'Disable the default initiation the CheckedChanged event when program start to check the CheckboxItem status
        If Not _initFinished Then Exit Sub

        'Add or Remove the context menu
        menuAnalyzeFolderFriendlyName = biAnalyzeFolder.Text
        ShellContextMenu.CreateReceiveFileCM("Directory", menuAnalyzeFolderName, menuAnalyzeFolderFriendlyName, Application.ExecutablePath, EnumShellType.AnalyzeFolder.ToString, True, ShellContextMenu.EnumItemPosition.Top, Application.ExecutablePath, "0", "400", True, True) = cbiAddToCM.Checked

        'Show toast notification to inform the user that the context menu has been added or removed
        If cbiAddToCM.Checked Then
            ShowHelpTip.ShowToastNotification(Me, strContextMenuAdded, 4000, eToastPosition.MiddleCenter, False, False)
        Else
            ShowHelpTip.ShowToastNotification(Me, strContextMenuRemoved, 4000, eToastPosition.MiddleCenter, False, False)
        End If
    End Sub

    Private Sub MultiLanguage()
        'Get the saved current language setting
        If WMPCL.MultiLanguage.CurrentLanguage <> WMPCL.MultiLanguage.LanguageType.en_US.ToString Then
            'update the language for all the menus and controls, so that there is no need to translate the phrase in runtime 
            'and will implement the multi language features

            WMPCL.MultiLanguage.ComponentUpdateLangText(biAnalyzeDrives, 62)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biAnalyzeFolder, 59)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biRescanBranch, 2846)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biOpenFolder, 183)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biExploreFolder, 2845)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biUnit, 63)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biUnitAuto, 481)
            WMPCL.MultiLanguage.ComponentUpdateLangText(biExport, 2990)      'Export
            WMPCL.MultiLanguage.ComponentUpdateLangText(biExportToCSV, 3360) 'Export to CSV
            WMPCL.MultiLanguage.ComponentUpdateLangText(biExportTreeStructureToTxt, 3361) 'Export Tree Structure to TXT
            WMPCL.MultiLanguage.ComponentUpdateLangText(biClose, 5)

            WMPCL.MultiLanguage.StringUpdateLangText(strCompleted, 64)
            WMPCL.MultiLanguage.StringUpdateLangText(strUsed, 251)
            WMPCL.MultiLanguage.StringUpdateLangText(strTotal, 24)
            WMPCL.MultiLanguage.StringUpdateLangText(strTarget, 929)
            WMPCL.MultiLanguage.StringUpdateLangText(strFiles, 32)
            WMPCL.MultiLanguage.StringUpdateLangText(strLoading, 65)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportTitle, 66)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportDirectory, 2689)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportCreationDate, 1498)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportTotalLabel, 24)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportFolders, 726)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportFilesLabel, 32)
            WMPCL.MultiLanguage.StringUpdateLangText(strExportingStatus, 3358) 'Exporting, please wait...
            WMPCL.MultiLanguage.StringUpdateLangText(strExportedStatus, 3359) 'Exported
            WMPCL.MultiLanguage.StringUpdateLangText(strExportToCSV, 3360)    'Export to CSV
            WMPCL.MultiLanguage.StringUpdateLangText(strExportTreeStructureToTxt, 3361) 'Export Tree Structure to TXT 
            WMPCL.MultiLanguage.StringUpdateLangText(strExportCsvDoneAsk, 3362) 'Export completed. Open the CSV file now?
            WMPCL.MultiLanguage.StringUpdateLangText(strExportTxtDoneAsk, 3363) 'Export completed. Open the TXT file now?
            WMPCL.MultiLanguage.StringUpdateLangText(strFolderNotExists, 3364) 'The folder no longer exists and will be removed from the list.

            'Add To Context Menu
            WMPCL.MultiLanguage.ComponentUpdateLangText(cbiAddToCM, 820)
            WMPCL.MultiLanguage.StringUpdateLangText(strContextMenuAdded, 3291) 'The context menu has been added successfully.
            WMPCL.MultiLanguage.StringUpdateLangText(strContextMenuRemoved, 3365) 'The context menu has been removed successfully.
        End If
    End Sub 'MultiLanguage

    Private Sub SetControlProperty()
        'Set Form Windows controls font based on the screen DPI
        FormSetting.SetFormAllControlsFontSize(Me)

        'Restore the Form windows state side from the config file
        FormSetting.SetWindowStatus(Me, configKeyName)

        'Set DotNetBar Bar button minimum width
        FormSetting.SetBarButtonMinWidth(Bar1, 56)

        'Set AdvTree nodes spacing based on the current selected font name and size
        FormSetting.SetAdvTreeNodeSpacing(atDirectory)
        FormSetting.PrepareAdvTreeNodeHeightContext()
        FormSetting.SetAdvTreeExpandButtonImages(atDirectory)

        SetDotNetBar.SetSymbolIconColor(Me)


        FormSetting.SetCheckBoxItemImages(cbiAddToCM)


        'Set tree and button events
        AddHandler atDirectory.NodeClick, AddressOf SetAdvTree.Event_Advtree_NodeClick_ExpandChildNodes
        AddHandler atDirectory.BeforeExpand, AddressOf atDirectory_BeforeExpand
        AddHandler atDirectory.AfterExpand, AddressOf atDirectory_AfterExpand
        AddHandler atDirectory.AfterCollapse, AddressOf atDirectory_AfterCollapse
        AddHandler atDirectory.AfterNodeSelect, AddressOf atDirectory_AfterNodeSelect
        AddHandler biExploreFolder.Click, AddressOf biExploreFolder_Click
        AddHandler biOpenFolder.Click, AddressOf biOpenFolder_Click
        AddHandler atDirectory.NodeClick, AddressOf atDirectory_NodeClick_UpdateContextButtons
        AddHandler biClose.Click, AddressOf biClose_Click

        'Create the context menu for the AdvTree nodes
        Dim arrButton() As ButtonItem = {biOpenFolder, biExploreFolder, biRescanBranch}
        ' The tree context menu is built from the same button items as the toolbar, so enabling or
        ' disabling a button also affects its context menu entry.
        Dim nodeContextMenu As New CreateDevContextMenu(atDirectory, Bar1, Nothing, arrButton)
        nodeContextMenu.ContextMenuForAdvTreeNode()
        UpdateContextButtonsEnabled()
        UpdateExportButtonState()

        'Update controls Enabled status
        SetControlStatus()
    End Sub

    Private Sub UpdateExportButtonState()
        If biExport Is Nothing Then Exit Sub
        ' Export stays disabled until the tree holds at least one node, and also while the tree is
        ' missing or disposed.
        biExport.Enabled = atDirectory IsNot Nothing AndAlso Not atDirectory.IsDisposed AndAlso atDirectory.Nodes.Count > 0
    End Sub

    ''' <summary>
    ''' Window state is written on every close and restored by SetWindowStatus at the next start.
    ''' </summary>
    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        'We don't know what user will change the program window status, save to configure file for the next startup
        FormSetting.WriteWindowStatus(Me, configKeyName)
    End Sub

    Private Shared Sub ClearNodeImageListBinding(node As Node)
        node.ImageKey = String.Empty
        node.ImageExpandedKey = String.Empty
        node.ImageMouseOverKey = String.Empty
        node.ImageIndex = -1
        node.ImageExpandedIndex = -1
        node.ImageMouseOverIndex = -1
    End Sub

    ' Closed folder icon for folder nodes
    Private Sub BindFolderNodeIcon(node As Node)
        ClearNodeImageListBinding(node)
        node.Image = imgFolder
    End Sub

    ' File icon for file nodes
    Private Sub BindFileNodeIcon(node As Node)
        ClearNodeImageListBinding(node)
        node.Image = imgFile
    End Sub

    Private Sub BindDriveRootNodeIcon(node As Node, driveRoot As String)
        If node Is Nothing OrElse String.IsNullOrWhiteSpace(driveRoot) Then Exit Sub

        ClearNodeImageListBinding(node)

        Dim driveIcon As Image = GetDriveIconImage(driveRoot, NodeIconBaseSize)
        If driveIcon IsNot Nothing Then
            node.Image = driveIcon
        Else
            Dim setImage As Image = Nothing
            Try
                setImage = MyClsIcon.GetSystemImageresDLLImageByDPI(27, NodeIconBaseSize)
            Catch
            End Try
            ' The fallback order is the shell drive icon, then the imageres icon, then the closed
            ' folder image, so the node always gets some image when imgFolder is loaded.
            node.Image = If(setImage, imgFolder)
        End If
    End Sub

    Private Sub SyncFolderNodeIconForExpandState(node As Node)
        ' File summary nodes keep their file icon and are not switched by expand state.
        If node Is Nothing OrElse IsFilesNode(node) Then Exit Sub

        Dim nodePath As String = TryCast(node.Tag, String)
        ' Only a top-level node whose Tag is a drive root gets the drive icon. Nested nodes show
        ' the open or closed folder image according to Expanded.
        If node.Parent Is Nothing AndAlso Not String.IsNullOrEmpty(nodePath) AndAlso IsDriveRoot(nodePath) Then
            BindDriveRootNodeIcon(node, nodePath)
        Else
            ClearNodeImageListBinding(node)
            node.Image = If(node.Expanded, imgOpenFolder, imgFolder)
        End If
    End Sub

    ' Recursively apply icons to nodes.
    Private Sub ApplyIconsRecursive(parent As Node)
        If parent Is Nothing Then Exit Sub

        ' Nodes that already have an image keep it, but the recursion still walks every child.
        If parent.Image Is Nothing Then
            If IsFilesNode(parent) Then
                BindFileNodeIcon(parent)
            Else
                Dim nodePath As String = TryCast(parent.Tag, String)

                If parent.Parent Is Nothing AndAlso Not String.IsNullOrEmpty(nodePath) AndAlso IsDriveRoot(nodePath) Then
                    BindDriveRootNodeIcon(parent, nodePath)
                Else
                    SyncFolderNodeIconForExpandState(parent)
                End If
            End If
        End If

        For Each child As Node In parent.Nodes
            ApplyIconsRecursive(child)
        Next

    End Sub


    ''' <summary>
    ''' Any exception replaces all three images with system fallbacks, including any that had
    ''' already loaded.
    ''' </summary>
    Private Sub LoadIcons()
        Try
            'Load shell file image
            Using IconToConvert As Icon = MyClsIcon.GetSystemImageresDLLIconByDPI(2, NodeIconBaseSize)
                ' The Using block disposes the Icon, so a separate bitmap is taken from it first.
                imgFile = If(IconToConvert IsNot Nothing, IconToConvert.ToBitmap(), Nothing)
            End Using

            imgFolder = MyClsIcon.GetSystemCloseFolderImageByDPI(NodeIconBaseSize)
            imgOpenFolder = MyClsIcon.GetSystemOpenFolderImageByDPI(NodeIconBaseSize)
        Catch
            imgFile = SystemIcons.Application.ToBitmap()
            imgFolder = SystemIcons.WinLogo.ToBitmap()
            imgOpenFolder = SystemIcons.WinLogo.ToBitmap()
        End Try

    End Sub

End Class
End Namespace
