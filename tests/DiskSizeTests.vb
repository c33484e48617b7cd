Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml
Imports DevComponents.DotNetBar
Imports Xunit
Imports DiskSize = DiskAnalyzer.SpaceCalc.frmDiskSize

''' <summary>
''' frmDiskSize behind its registration check: the check runs in its constructor (InitVars) and
''' always ends the process, so the window is built without that constructor, and the state that
''' InitVars sets after its checks is set here.
''' </summary>
Friend Module DiskSizeWindow
    ''' <summary>
    ''' Finds the form's nested enum by name, public or not, and boxes the given underlying number
    ''' as a member of it, so the private enum fields can be set without naming their types.
    ''' </summary>
    Private Function EnumValue(name As String, value As Integer) As Object
        Return [Enum].ToObject(GetType(DiskSize).GetNestedType(name, BindingFlags.NonPublic Or BindingFlags.Public), value)
    End Function

    Public Function Create() As DiskSize
        ' GetUninitializedObject runs no constructor and no field initializer of frmDiskSize, so
        ' every field the window needs must be set below by hand.
        Dim f = DirectCast(FormatterServices.GetUninitializedObject(GetType(DiskSize)), DiskSize)
        ' Running Form's parameterless constructor on the bare object gives it the base window
        ' state that InitializeComponent and Show rely on.
        GetType(Form).GetConstructor(Type.EmptyTypes).Invoke(f, Nothing)
        CallOn(f, "InitializeComponent")
        SetF(f, "_TreeXML", New XmlDocument())
        SetF(f, "_RefreshTarget", EnumValue("RefreshTargets", 1))
        ' Sizes are shown in megabytes by default; the tests below expect "MB" in node text until
        ' a unit item is clicked.
        SetF(f, "_SizeDivisor", EnumValue("SizeDivisors", 1024 * 1024))
        SetF(f, "_SortType", EnumValue("SortTypes", 4))
        SetF(f, "_PieChart", New Global.DiskAnalyzer.SpaceCalc.PieChart())
        ' The folder where saved scans are kept must exist, and SavedFile builds paths inside it.
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "DiskAnalyzerXML"))
        Return f
    End Function

    ''' <summary>Shows the window and runs its Load handler, then analyzes a folder when one is given.</summary>
    Public Function OpenOn(folder As String) As DiskSize
        Dim f = Create()
        f.Show()
        ' The Load handler is called by name, so the drive list and status text are ready once
        ' OpenOn returns.
        CallOn(f, "frmDiskSize_Load", f, EventArgs.Empty)
        If folder IsNot Nothing Then AnalyzeFolder(f, folder)
        Return f
    End Function

    ''' <summary>What Analyze Folder does after its folder dialog.</summary>
    Public Sub AnalyzeFolder(f As DiskSize, folder As String)
        ' Sets the same two fields the Analyze Folder command sets, then starts the scan on that
        ' folder.
        SetF(f, "SelectDirectory", folder)
        SetF(f, "_RefreshTarget", EnumValue("RefreshTargets", 3))
        CallOn(f, "StartScan")
    End Sub

    ''' <summary>A point of the picture box that lies on the given slice of the window's pie.</summary>
    Public Function PointOnSlice(f As DiskSize, slice As Integer) As Point
        Dim pic = GetF(Of PictureBox)(f, "picChart")
        Dim chart = GetF(Of Global.DiskAnalyzer.SpaceCalc.PieChart)(f, "_PieChart")
        ' Tries every fourth pixel across and down, and returns the first one whose slice index
        ' matches; First throws if the slice is too thin to be hit on that grid.
        Return Enumerable.Range(0, pic.Width \ 4).SelectMany(Function(x) Enumerable.Range(0, pic.Height \ 4).Select(Function(y) New Point(x * 4, y * 4))).
            First(Function(p) chart.SelectSlice(p.X, p.Y, pic) = slice)
    End Function

    Public Function Tree(f As DiskSize) As TreeView
        Return GetF(Of TreeView)(f, "tvDirectory")
    End Function

    Public Function Status(f As DiskSize) As String
        Return GetF(Of DotNetBarManager)(f, "DotNetBarManager1").Bars("statusBar1").Items("LIStatus").Text
    End Function

    Public Function Xml(f As DiskSize) As XmlDocument
        Return GetF(Of XmlDocument)(f, "_TreeXML")
    End Function
End Module

Public Class DiskSizeTests
    ''' <summary>
    ''' This folder must exist and be among the drives the window lists.
    ''' </summary>
    Private Const TestDrive As String = "/mnt/dadrive"

    Private Shared Function SavedFile(drive As String) As String
        ' The saved file is named after the drive, for example "/mnt/dadrive" becomes
        ' "_mnt_dadrive.xml".
        Return Path.Combine(Application.StartupPath, "DiskAnalyzerXML", drive.TrimEnd("/"c).Replace("/"c, "_"c) & ".xml")
    End Function

    <Fact>
    Public Sub Load_ListsTheDrivesAndDescribesTheChosenOne()
        ' Removing any earlier result makes the status report that no saved data was found.
        File.Delete(SavedFile(TestDrive))
        Run(Function()
                Using f = OpenOn(Nothing)
                    Dim combo = GetF(Of ComboBox)(f, "cboDrives")
                    Assert.Contains(TestDrive, combo.Items.Cast(Of String)())
                    combo.SelectedItem = TestDrive
                    Assert.Matches($"^{TestDrive} Total: [\d.,]+ GB; Free: [\d.,]+ GB \([\d.,]+%\)$", GetF(Of Label)(f, "lblDriveInfo").Text)
                    Assert.StartsWith("Not found saved disk data", Status(f))
                End Using
                Return Task.CompletedTask
            End Function)
    End Sub

    <Fact>
    Public Sub Analyze_SavesTheDriveScanAndAnalyzeFolderKeepsItInMemory()
        ' Writes a 3072-byte file at the drive's top so the scan has a known amount to count.
        File.WriteAllBytes(Path.Combine(TestDrive, "saved.bin"), New Byte(3071) {})
        Run(Function()
                Using t As New TestTree(), f = OpenOn(Nothing)
                    Dim combo = GetF(Of ComboBox)(f, "cboDrives")
                    combo.SelectedItem = TestDrive
                    GetF(Of Button)(f, "btnRescan").PerformClick()
                    Assert.True(File.Exists(SavedFile(TestDrive)))
                    Assert.Equal($"{TestDrive} analyzed completely and the result saved!", Status(f))
                    Dim top = Xml(f).DocumentElement.FirstChild
                    Assert.Equal(TestDrive, top.Attributes("pathname").Value)
                    ' At least 3072, because other files may also sit at the drive's top.
                    Assert.True(CLng(top.Attributes("filesize").Value) >= 3072)
                    ' Choosing another drive and clicking BI90 leaves the tree empty; choosing the
                    ' test drive again loads the saved file rather than rescanning, as the status
                    ' shows.
                    combo.SelectedItem = "/"
                    Click(GetF(Of DotNetBarManager)(f, "DotNetBarManager1").GetItem("BI90"))
                    Assert.Equal(0, Tree(f).Nodes.Count)
                    combo.SelectedItem = TestDrive
                    Assert.Equal("Saved disk data received completely.", Status(f))

                    ' Analyzing a folder replaces the in-memory XML but not the drive's saved
                    ' file, and a branch rescan does not replace the saved file either.
                    AnalyzeFolder(f, t.Root)
                    Dim texts = Tree(f).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text.Trim()).ToArray()
                    ' Media holds 40000+60000+90000 = 190000 bytes, and 190000/1048576 gives 0.18
                    ' MB; Docs holds 8700 bytes, which gives 0.01 MB. Commas become dots so the
                    ' comparison also holds where the decimal separator is a comma.
                    Assert.Equal({"0.00 MB [Files]", "0.18 MB Media", "0.01 MB Docs", "0.00 MB Deep", "0.00 MB Empty"}, texts.Select(Function(x) x.Replace(","c, "."c)).ToArray())
                    Assert.Equal(t.Root, Xml(f).DocumentElement.FirstChild.Attributes("pathname").Value)
                    Tree(f).SelectedNode = Tree(f).Nodes(1)
                    GetF(Of ToolStripMenuItem)(f, "mnuRescanBranch").PerformClick()
                    Dim saved As New XmlDocument()
                    saved.Load(SavedFile(TestDrive))
                    Assert.Equal(TestDrive, saved.DocumentElement.FirstChild.Attributes("pathname").Value)
                End Using
                Return Task.CompletedTask
            End Function)
    End Sub

    <Fact>
    Public Sub TreeAndPie_SelectHoverAndTheMenuActOnTheSameFolder()
        Run(Async Function()
                Using t As New TestTree(), f = OpenOn(t.Root), rec As New ExplorerRecorder()
                    Dim tree = DiskSizeWindow.Tree(f)
                    Dim pic = GetF(Of PictureBox)(f, "picChart")
                    Assert.NotNull(pic.Image)
                    ' With the default order, largest size first, slice 1 is the second top-level
                    ' node, Media, after the [Files] node.
                    Dim hit = PointOnSlice(f, 1)
                    CallOn(f, "picChart_MouseMove", pic, New MouseEventArgs(MouseButtons.None, 0, hit.X, hit.Y, 0))
                    Assert.Equal(tree.Nodes(1).Text.Trim(), GetF(Of ToolTip)(f, "ttGraph").GetToolTip(pic))
                    CallOn(f, "picChart_MouseDown", pic, New MouseEventArgs(MouseButtons.Left, 1, hit.X, hit.Y, 0))
                    Assert.Equal(t.P("Media"), tree.SelectedNode.Tag)

                    ' Media is now selected, so slice 0 is its first child, Photos, and the
                    ' Explore item opens that folder.
                    Dim photosSlice = PointOnSlice(f, 0)
                    CallOn(f, "picChart_MouseDown", pic, New MouseEventArgs(MouseButtons.Right, 1, photosSlice.X, photosSlice.Y, 0))
                    Dim menu = GetF(Of ContextMenuStrip)(f, "CMSTreeviewPopup")
                    Assert.True(menu.Visible)
                    menu.Close()
                    GetF(Of ToolStripMenuItem)(f, "mnuExplore").PerformClick()
                    Assert.Equal($"/e, /select, {t.P("Media/Photos")}", Await rec.Calls())

                    t.Write("Media/Photos/more.jpg", 50000)
                    ' Clearing the pie's selection leaves the tree selection set next as the node
                    ' the branch menu acts on.
                    SetF(f, "_PieSelectedNode", Nothing)
                    tree.SelectedNode = tree.SelectedNode.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text.EndsWith("Photos"))
                    GetF(Of ToolStripMenuItem)(f, "mnuRescanBranch").PerformClick()
                    Dim photos = Xml(f).SelectSingleNode($"//folder[@pathname='{t.P("Media/Photos")}']")
                    ' Photos' own files are p1.jpg at 40000 bytes and the new more.jpg at 50000,
                    ' which makes 90000; p2.jpg in the 2024 subfolder is not counted in filesize.
                    Assert.Equal("90000", photos.Attributes("filesize").Value)

                    AnalyzeFolder(f, t.P("Media"))
                    Dim labels = GetF(Of List(Of String))(GetF(Of Global.DiskAnalyzer.SpaceCalc.PieChart)(f, "_PieChart"), "_labels")
                    ' The slice order follows size, so Video's slice is found through the chart's
                    ' label list and not by a fixed index.
                    Dim video = PointOnSlice(f, labels.IndexOf("Video"))
                    CallOn(f, "picChart_MouseDown", pic, New MouseEventArgs(MouseButtons.Left, 1, video.X, video.Y, 0))
                    Assert.Equal(t.P("Media/Video"), tree.SelectedNode.Tag)
                End Using
            End Function)
    End Sub

    <Fact>
    Public Sub BarItems_ChangeUnitAndOrderRemoveSavedResultsAndResizeRedraws()
        Run(Function()
                Using t As New TestTree(), f = OpenOn(t.Root)
                    Dim manager = GetF(Of DotNetBarManager)(f, "DotNetBarManager1")
                    Click(manager.GetItem("BIKB"))
                    Assert.Equal("Display in K Bytes", manager.GetItem("BIShowType").Text)
                    ' Exactly one of the four unit items stays checked.
                    Assert.Equal({"BIKB"}, {"BIByte", "BIKB", "BIMB", "BIGB"}.Where(Function(n) DirectCast(manager.GetItem(n), ButtonItem).Checked).ToArray())
                    Assert.All(Tree(f).Nodes.Cast(Of TreeNode)(), Sub(n) Assert.Contains(" KB ", n.Text))
                    Click(manager.GetItem("BIAZ"))
                    ' Skip(1) passes over the [Files] node, and the last word of each text is the
                    ' folder name.
                    Assert.Equal({"Deep", "Docs", "Empty", "Media"}, Tree(f).Nodes.Cast(Of TreeNode)().Skip(1).Select(Function(n) n.Text.Split(" "c).Last()).ToArray())
                    Assert.Equal({"BIAZ"}, {"BIAZ", "BIZA", "BI09", "BI90"}.Where(Function(n) DirectCast(manager.GetItem(n), ButtonItem).Checked).ToArray())

                    File.WriteAllText(SavedFile(TestDrive), "<root/>")
                    ' Every message box gets the answer Yes; the remove item raises two boxes
                    ' here.
                    Using answer As New MessageBoxAnswerer("Yes")
                        Click(manager.GetItem("BIRemoveXML"))
                        Assert.Equal(2, answer.Answered)
                    End Using
                    Assert.False(File.Exists(SavedFile(TestDrive)))
                    GetF(Of ComboBox)(f, "cboDrives").SelectedItem = TestDrive
                    GetF(Of Button)(f, "btnRescan").PerformClick()
                    Assert.NotEqual(0, Tree(f).Nodes.Count)
                    Assert.True(File.Exists(SavedFile(TestDrive)))

                    Dim pic = GetF(Of PictureBox)(f, "picChart")
                    ' The window must be in Normal state for the new Size to take effect before
                    ' the resize handler runs.
                    f.WindowState = FormWindowState.Normal
                    f.Size = New Size(700, 500)
                    CallOn(f, "frmDiskSize_Resize", f, EventArgs.Empty)
                    ' The resize handler redraws the chart to fit the picture box exactly.
                    Assert.Equal(pic.ClientSize, pic.Image.Size)
                End Using
                Return Task.CompletedTask
            End Function)
    End Sub

    <Fact>
    Public Sub Rules_XmlSizesFindNodeSortOrdersAndSliceToNode()
        Run(Function()
                Using t As New TestTree(), f = OpenOn(t.Root)
                    Dim top = Xml(f).DocumentElement.FirstChild
                    ' top.txt is the only file at the root, so filesize is 100 and everything else
                    ' counts as subdirsize.
                    Assert.Equal({"100", CStr(TestTree.TrueSize(t.Root) - 100)}, {top.Attributes("filesize").Value, top.Attributes("subdirsize").Value})
                    Dim media = DirectCast(CallOn(f, "FindNode", t.P("Media")), XmlNode)
                    ' Media has no files of its own, so filesize is 0 and subdirsize is 190000.
                    Assert.Equal({"0", "190000"}, {media.Attributes("filesize").Value, media.Attributes("subdirsize").Value})
                    ' A path that is not in the XML resolves to its nearest existing ancestor, and
                    ' an empty path resolves to the document element.
                    Assert.Same(media, CallOn(f, "FindNode", t.P("Media/Missing")))
                    Assert.Same(Xml(f).DocumentElement, CallOn(f, "FindNode", ""))

                    Dim order = Function(sortType As Integer)
                                    SetF(f, "_SortType", [Enum].ToObject(GetType(DiskSize.SortTypes), sortType))
                                    Return DirectCast(CallOn(f, "SortChildren", top), ArrayList).Cast(Of DiskSize.XMLSort)().Select(Function(x) x.Text).ToArray()
                                End Function
                    ' Sort types 1 to 4 give name A to Z, name Z to A, size ascending (Empty 0,
                    ' Deep 2048, Docs 8700, Media 190000) and size descending.
                    Assert.Equal({"Deep", "Docs", "Empty", "Media"}, order(1))
                    Assert.Equal({"Media", "Empty", "Docs", "Deep"}, order(2))
                    Assert.Equal({"Empty", "Deep", "Docs", "Media"}, order(3))
                    Assert.Equal({"Media", "Docs", "Deep", "Empty"}, order(4))

                    Dim tree = DiskSizeWindow.Tree(f)
                    tree.SelectedNode = tree.Nodes(0)
                    ' With the [Files] node selected, a slice index maps straight to the top-level
                    ' node with the same index.
                    Assert.Same(tree.Nodes(2), CallOn(f, "SliceToNode", 2))
                    tree.SelectedNode = tree.Nodes(1)
                    ' With a folder selected, a slice index maps to that folder's child with the
                    ' same index.
                    Assert.Same(tree.Nodes(1).Nodes(0), CallOn(f, "SliceToNode", 0))
                End Using
                Return Task.CompletedTask
            End Function)
    End Sub
End Class
