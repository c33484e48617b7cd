Imports System.IO
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Charts
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window behind its licence check: Load's registration check always refuses and ends the
''' process, so OnLoad does not raise Load, and the steps that follow the check in Load run here.
''' </summary>
Friend Class UnlicensedMain
    Inherits Global.DiskAnalyzer.DiskAnalyzer.frmMain

    Public Sub New(Optional pendingFolder As String = Nothing)
        CallOn(Me, "SetControlProperty")
        CallOn(Me, "InitShellContextMenu")
        SetF(Me, "_pendingShellAnalyzeFolder", pendingFolder)
        SetF(Me, "_initFinished", True)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
    End Sub

    Public ReadOnly Property Tree As AdvTree
        Get
            Return GetF(Of AdvTree)(Me, "atDirectory")
        End Get
    End Property

    Public Function Item(Of T As BaseItem)(name As String) As T
        Return GetF(Of T)(Me, name)
    End Function

    Public ReadOnly Property Pie As PieChart
        Get
            Return GetF(Of PieChart)(Me, "pieChart")
        End Get
    End Property

    Public ReadOnly Property PieLabels As String()
        Get
            Return Pie.ChartSeries.SelectMany(Function(s) s.SeriesPoints).Select(Function(p) p.ValueX).ToArray()
        End Get
    End Property

    Public ReadOnly Property FolderSizes As Dictionary(Of String, Long)
        Get
            Return GetF(Of Dictionary(Of String, Long))(Me, "_currentFolderSizes")
        End Get
    End Property

    Public Function Size(bytes As Long) As String
        Return CStr(CallOn(Me, "FormatSize", bytes))
    End Function

    Public Function NodeOf(folder As String) As Node
        Return DirectCast(CallOn(Me, "FindNodeByPath", Tree.Nodes, folder), Node)
    End Function

    Public Async Function Analyze(folder As String) As Task
        Show()
        Await CallAsync(Me, "AnalyzeFolderPathAsync", folder)
        Await WaitUntil(Function() Pie.ChartSeries.Count > 0)
    End Function

    ''' <summary>Selects a folder's node, loading the folders above it as a user's expanding does.</summary>
    Public Async Function SelectFolder(folder As String) As Task
        Dim n = NodeOf(folder)
        If n Is Nothing Then
            n = NodeOf(Path.GetDirectoryName(folder))
            n.Expanded = True
            Await WaitUntil(Function() NodeOf(folder) IsNot Nothing)
            n = NodeOf(folder)
        End If
        Tree.SelectedNode = n
        Await WaitUntil(Function() Pie.ChartSeries.SelectMany(Function(s) s.SeriesPoints).All(Function(p) CStr(p.Tag).StartsWith(folder)))
    End Function
End Class

''' <summary>A program named explorer.exe, first on PATH, that records how it was started.</summary>
Friend Class ExplorerRecorder
    Implements IDisposable
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "explorer_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _oldPath As String = Environment.GetEnvironmentVariable("PATH")
    Public ReadOnly Log As String = Path.Combine(_dir, "log.txt")

    Public Sub New()
        Directory.CreateDirectory(_dir)
        For Each name In {"explorer.exe", "explorer"}
            File.WriteAllText(Path.Combine(_dir, name), "#!/bin/sh" & vbLf & "echo ""$*"" >> """ & Log & """" & vbLf)
            Process.Start("chmod", "+x """ & Path.Combine(_dir, name) & """").WaitForExit()
        Next
        Environment.SetEnvironmentVariable("PATH", _dir & Path.PathSeparator & _oldPath)
    End Sub

    Public Async Function Calls() As Task(Of String)
        Await WaitUntil(Function() File.Exists(Log))
        Return File.ReadAllText(Log).Trim()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PATH", _oldPath)
        Directory.Delete(_dir, True)
    End Sub
End Class

''' <summary>Answers the message boxes that a step shows, choosing the named button.</summary>
Friend Class MessageBoxAnswerer
    Implements IDisposable
    Private ReadOnly _timer As New Timer() With {.Interval = 100}
    Public Answered As Integer

    Public Sub New(answer As String)
        AddHandler _timer.Tick, Sub()
                                    For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                        Answered += 1
                                        Dim b = AllControls(f).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = answer)
                                        If b IsNot Nothing Then b.PerformClick() Else f.Close()
                                    Next
                                End Sub
        _timer.Start()
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

Public Class MainWindowTests

    Private Shared Sub OnWindow(body As Func(Of UnlicensedMain, TestTree, Task))
        Run(Async Function()
                Using t As New TestTree(), f As New UnlicensedMain()
                    Await body(f, t)
                End Using
            End Function)
    End Sub

    <Fact>
    Public Sub Start_RunsToTheRegistrationCheckAndEnds()
        Using t As New TestTree()
            Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DiskAnalyzer.exe")
            Dim psi As New ProcessStartInfo("mono", $"""{exe}"" AnalyzeFolder ""{t.Root}""") With {.UseShellExecute = False, .RedirectStandardError = True}
            Using p = Process.Start(psi)
                Dim errors = p.StandardError.ReadToEndAsync()
                Assert.True(p.WaitForExit(60000), "The program did not end at its registration check.")
                Assert.Equal(0, p.ExitCode)
                Assert.DoesNotContain("Exception", errors.Result)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Start_AnalyzesTheRecordedFolderOnceShown()
        Run(Async Function()
                Using t As New TestTree(), f As New UnlicensedMain(t.Root)
                    f.Show()
                    Await WaitUntil(Function() f.Tree.Nodes.Count > 0)
                    Assert.Equal(t.Root, f.Tree.Nodes(0).Tag)
                    Assert.Null(GetF(Of String)(f, "_pendingShellAnalyzeFolder"))
                End Using
            End Function)
    End Sub

    <Fact>
    Public Sub AnalyzeFolder_ShowsEveryFolderWithTheTrueTotalLargestFirst()
        OnWindow(Async Function(f, t)
                     Await f.Analyze(t.Root)
                     Dim root = f.Tree.Nodes(0)
                     Assert.Equal($"{Path.GetFileName(t.Root)} (Total: {f.Size(TestTree.TrueSize(t.Root))})", root.Text)
                     Dim expected = {"Media", "Docs", "Deep"}.Select(Function(n) $"{f.Size(TestTree.TrueSize(t.P(n)))} - {n}").
                         Append($"{f.Size(100)} - [1 Files]").ToArray()
                     Assert.Equal(expected, root.Nodes.Select(Function(n) n.Text).ToArray())
                     For Each d In Directory.GetDirectories(t.Root, "*", SearchOption.AllDirectories).Append(t.Root)
                         Assert.Equal(TestTree.TrueSize(d), f.FolderSizes(d))
                     Next
                     Assert.Null(f.NodeOf(t.P("Empty")))
                     Assert.Equal(root.Nodes.Count, f.PieLabels.Length)
                     Assert.Contains($"Media ({f.Size(TestTree.TrueSize(t.P("Media")))})", f.PieLabels)

                     Await f.SelectFolder(t.P("Docs"))
                     Await CallAsync(f, "AnalyzeFolderPathAsync", t.P("Media"))
                     Assert.Same(f.Tree.Nodes(0), f.Tree.SelectedNode)
                     Await WaitUntil(Function() f.PieLabels.Length = 2)
                     Assert.Equal({"Photos", "Video"}, f.PieLabels.Select(Function(l) l.Split(" "c)(0)).OrderBy(Function(l) l).ToArray())
                 End Function)
    End Sub

    <Fact>
    Public Sub AnalyzeDrives_ScansTheClickedDriveAndMarksIt()
        Dim drive = DriveInfo.GetDrives().FirstOrDefault(Function(d) d.IsReady AndAlso d.Name.TrimEnd("/"c) = "/mnt/dadrive")
        Assert.True(drive IsNot Nothing, ".ci/run mounts a small drive at /mnt/dadrive for this test.")
        File.WriteAllBytes(Path.Combine(drive.RootDirectory.FullName, "drive.bin"), New Byte(4095) {})
        OnWindow(Async Function(f, t)
                     f.Show()
                     Dim button = f.Item(Of ButtonItem)("biAnalyzeDrives").SubItems.Cast(Of ButtonItem)().Single(Function(b) DirectCast(b.Tag, DriveInfo).Name = drive.Name)
                     Dim label = If(String.IsNullOrWhiteSpace(drive.VolumeLabel), "", $" ({drive.VolumeLabel.Trim()})")
                     Assert.StartsWith($"{drive.Name}{label} || Used: ", button.Text)
                     Click(button)
                     Await WaitUntil(Function() GetF(Of HashSet(Of String))(f, "_scannedDriveRoots").Contains(drive.Name))
                     Assert.Equal(drive.Name, f.Tree.Nodes(0).Tag)
                     Assert.True(f.FolderSizes(drive.Name) >= 4096)
                     Assert.StartsWith($"Analysis completed. Target: {drive.Name}{label} || Used: ", f.Item(Of LabelItem)("liStatus").Text)
                 End Function)
    End Sub

    <Fact>
    Public Sub Tree_SelectingAndExpandingLoadsChildrenAndRedrawsThePie()
        OnWindow(Async Function(f, t)
                     Await f.Analyze(t.Root)
                     Dim media = f.NodeOf(t.P("Media"))
                     Assert.Equal("Loading...", media.Nodes(0).Text)
                     media.Expanded = True
                     Await WaitUntil(Function() media.Nodes.Count = 2 AndAlso media.Nodes(0).Text <> "Loading...")
                     Assert.All(media.Nodes, Sub(n) Assert.NotNull(n.Image))
                     Assert.All(media.Nodes, Sub(n) Assert.True(GetF(Of Dictionary(Of Node, Single))(f, "_nodePercent").ContainsKey(n)))
                     Await f.SelectFolder(t.P("Media"))
                     Assert.Equal({"Photos", "Video"}, f.PieLabels.Select(Function(l) l.Split(" "c)(0)).OrderBy(Function(l) l).ToArray())
                     Dim docs = f.NodeOf(t.P("Docs"))
                     docs.Expanded = True
                     Await WaitUntil(Function() f.NodeOf(t.P("Docs") & "[Files]") IsNot Nothing)
                     f.Tree.SelectedNode = f.NodeOf(t.P("Docs") & "[Files]")
                     Await WaitUntil(Function() f.PieLabels.Any(Function(l) l.StartsWith("(no ext)")))
                     Assert.Equal({".pdf", ".txt", "(no ext)"}, f.PieLabels.Select(Function(l) l.Substring(0, l.LastIndexOf(" ("))).ToArray())
                 End Function)
    End Sub

    ''' <summary>Clicks the chart where the slice with the given tag lies.</summary>
    Private Shared Sub ClickSlice(f As UnlicensedMain, tag As String, button As MouseButtons)
        Dim chart = GetF(Of ChartControl)(f, "chartControl1")
        For x = 0 To chart.Width Step 4
            For y = 0 To chart.Height Step 4
                Dim p = f.Pie.GetPspFromPoint(New Point(x, y))
                If p IsNot Nothing AndAlso CStr(p.Tag) = tag Then
                    CallOn(chart, "OnMouseClick", New MouseEventArgs(button, 1, x, y, 0))
                    Return
                End If
            Next
        Next
        Throw New Xunit.Sdk.XunitException("No slice for " & tag)
    End Sub

    <Fact>
    Public Sub Pie_LeftClickSelectsTheFolderAndRightClickOffersItsActions()
        OnWindow(Async Function(f, t)
                     Await f.Analyze(t.Root)
                     ClickSlice(f, t.P("Media"), MouseButtons.Left)
                     Await WaitUntil(Function() Equals(f.Tree.SelectedNode?.Tag, t.P("Media")))
                     Await f.SelectFolder(t.P("Docs"))
                     f.NodeOf(t.P("Docs")).Expanded = True
                     Await WaitUntil(Function() f.NodeOf(t.P("Docs") & "[Files]") IsNot Nothing)
                     ClickSlice(f, t.P("Docs") & "[Files]", MouseButtons.Left)
                     Await WaitUntil(Function() Equals(f.Tree.SelectedNode?.Tag, t.P("Docs") & "[Files]"))
                     Await WaitUntil(Function() f.Pie.ChartSeries.SelectMany(Function(s) s.SeriesPoints).Any(Function(p) CStr(p.Tag).Contains("|ext:")))
                     ClickSlice(f, t.P("Docs") & "|ext:.pdf", MouseButtons.Right)
                     Dim menu = GetF(Of ButtonItem)(f, "_pieContextRoot").SubItems
                     Assert.Equal({"Open Folder", "Explore Folder", "Rescan Branch"}, menu.Select(Function(i) i.Text).ToArray())
                     Using rec As New ExplorerRecorder()
                         Click(menu(1))
                         Assert.Equal($"/select,{t.P("Docs")}", Await rec.Calls())
                     End Using
                 End Function)
    End Sub

    <Fact>
    Public Sub FolderUp_SelectsTheParentAndIsDisabledAtTheRoot()
        OnWindow(Async Function(f, t)
                     Await f.Analyze(t.Root)
                     Dim up = GetF(Of ButtonX)(f, "btnxFolderUp")
                     Await f.SelectFolder(t.P("Media/Photos"))
                     Assert.True(up.Enabled)
                     up.PerformClick()
                     Await WaitUntil(Function() Equals(f.Tree.SelectedNode.Tag, t.P("Media")))
                     up.PerformClick()
                     Await WaitUntil(Function() Equals(f.Tree.SelectedNode.Tag, t.Root))
                     Assert.False(up.Enabled)
                 End Function)
    End Sub

    <Fact>
    Public Sub RescanBranch_ShowsNewSizesUpToTheRootAndDropsADeletedFolder()
        OnWindow(Async Function(f, t)
                     t.Write("Docs2/sub/s.bin", 1200)
                     t.Write("Docs2/d.bin", 300)
                     Await f.Analyze(t.Root)
                     Await f.SelectFolder(t.P("Media/Photos"))
                     t.Write("Media/Photos/new.jpg", 10000)
                     File.Delete(t.P("Media/Photos/p1.jpg"))
                     Click(f.Item(Of ButtonItem)("biRescanBranch"))
                     Dim photos = t.P("Media/Photos")
                     Await WaitUntil(Function() f.FolderSizes(t.Root) = TestTree.TrueSize(t.Root) AndAlso f.NodeOf(photos).Nodes.Count > 0 AndAlso f.Item(Of ButtonItem)("biRescanBranch").Enabled)
                     Assert.Equal($"{f.Size(TestTree.TrueSize(photos))} - Photos", f.NodeOf(photos).Text)
                     Assert.Equal($"{f.Size(TestTree.TrueSize(t.P("Media")))} - Media", f.NodeOf(t.P("Media")).Text)
                     Assert.Equal($"{Path.GetFileName(t.Root)} (Total: {f.Size(TestTree.TrueSize(t.Root))})", f.Tree.Nodes(0).Text)
                     Assert.Equal($"{f.Size(10000)} - [1 Files]", f.NodeOf(photos & "[Files]").Text)
                     Assert.NotNull(f.NodeOf(photos & Path.DirectorySeparatorChar & "2024"))
                     Assert.NotNull(f.NodeOf(t.P("Docs")))
                     Assert.NotNull(f.NodeOf(t.Root & "[Files]"))
                     Await f.SelectFolder(t.P("Media"))
                     Click(f.Item(Of ButtonItem)("biRescanBranch"))
                     Await WaitUntil(Function() f.Item(Of ButtonItem)("biRescanBranch").Enabled)
                     Await Settle()
                     Assert.Equal({$"Video ({f.Size(90000)})", $"Photos ({f.Size(70000)})"}, f.PieLabels)
                     Await f.SelectFolder(t.Root)
                     Await WaitUntil(Function() f.PieLabels.Any(Function(l) l.StartsWith("Media (")))
                     Assert.Contains($"Media ({f.Size(TestTree.TrueSize(t.P("Media")))})", f.PieLabels)

                     Await f.SelectFolder(t.P("Docs"))
                     ClickStrip(GetF(Of ToolStrip)(f, "Bar1"), f.Item(Of ButtonItem)("biRescanBranch").Text)
                     Await WaitUntil(Function() f.Item(Of ButtonItem)("biRescanBranch").Enabled)
                     Await f.SelectFolder(t.P("Docs2/sub"))
                     f.Tree.SelectedNode = f.NodeOf(t.P("Docs2"))
                     Await WaitUntil(Function() f.PieLabels.Length = 2)
                     Assert.Equal({$"[Files] ({f.Size(300)})", $"sub ({f.Size(1200)})"}, f.PieLabels.OrderBy(Function(l) l).ToArray())

                     f.Tree.SelectedNode = f.NodeOf(t.P("Deep"))
                     Directory.Delete(t.P("Deep"), True)
                     Using answer As New MessageBoxAnswerer("OK")
                         Click(f.Item(Of ButtonItem)("biRescanBranch"))
                         Await WaitUntil(Function() f.NodeOf(t.P("Deep")) Is Nothing)
                         Assert.Equal(1, answer.Answered)
                     End Using
                     Assert.Equal(TestTree.TrueSize(t.Root), f.FolderSizes(t.Root))
                 End Function)
    End Sub

    <Fact>
    Public Sub OpenAndExplore_AreEnabledForAnExistingFolderAndExploreSelectsIt()
        OnWindow(Async Function(f, t)
                     Await f.Analyze(t.Root)
                     Await f.SelectFolder(t.P("Docs"))
                     Assert.True(f.Item(Of ButtonItem)("biOpenFolder").Enabled)
                     Using rec As New ExplorerRecorder()
                         Click(f.Item(Of ButtonItem)("biExploreFolder"))
                         Assert.Equal($"/select,{t.P("Docs")}", Await rec.Calls())
                     End Using
                     Directory.Delete(t.P("Media"), True)
                     Await f.SelectFolder(t.P("Media"))
                     Assert.False(f.Item(Of ButtonItem)("biOpenFolder").Enabled)
                     Assert.False(f.Item(Of ButtonItem)("biExploreFolder").Enabled)
                 End Function)
    End Sub

    <Fact>
    Public Sub Unit_RelabelsEverythingKeepsOneCheckedAndComesBack()
        Try
            OnWindow(Async Function(f, t)
                         Await f.Analyze(t.Root)
                         Dim unit = DirectCast(ClickStrip(GetF(Of ToolStrip)(f, "Bar1"), f.Item(Of ButtonItem)("biUnit").Text), ToolStripDropDownItem)
                         ClickStrip(unit.DropDown, f.Item(Of ButtonItem)("biUnitMB").Text)
                         Dim root = f.Tree.Nodes(0)
                         Assert.EndsWith(" MB)", root.Text)
                         Assert.All(root.Nodes, Sub(n) Assert.Matches("^\d+[.,]\d\d MB - ", n.Text))
                         Assert.All(f.PieLabels, Sub(l) Assert.EndsWith(" MB)", l))
                         Assert.All(f.Item(Of ButtonItem)("biAnalyzeDrives").SubItems, Sub(b) Assert.EndsWith(" MB", b.Text))
                         Assert.EndsWith(" MB)", f.Item(Of LabelItem)("liStatus").Text)
                         Dim units = {"biUnitAuto", "biUnitGB", "biUnitMB", "biUnitKB", "biUnitBytes"}
                         Assert.Equal({"biUnitMB"}, units.Where(Function(u) f.Item(Of ButtonItem)(u).Checked).ToArray())
                         Using again As New UnlicensedMain()
                             Assert.True(again.Item(Of ButtonItem)("biUnitMB").Checked)
                         End Using
                     End Function)
        Finally
            Registry.CurrentUser.CreateSubKey(Global.DiskAnalyzer.configKeyName).SetValue("DisplayUnit", "0")
        End Try
    End Sub

    <Fact>
    Public Sub Export_WritesTheCsvAndTheTxtTreeOfTheScan()
        OnWindow(Async Function(f, t)
                     f.Show()
                     Assert.False(f.Item(Of ButtonItem)("biExport").Enabled)
                     Await f.Analyze(t.Root)
                     Assert.True(f.Item(Of ButtonItem)("biExport").Enabled)
                     Assert.Matches("^DiskAnalyzer_.*da_[0-9a-f]{8}_\d{8}_\d{6}\.csv$", CStr(CallOn(f, "BuildDefaultExportFileName", t.Root, "csv")))
                     Dim csv = Path.Combine(t.Root, "..", Path.GetFileName(t.Root) & ".csv")
                     CallOn(f, "ExportScanResultAsCsv", csv)
                     Dim rows = File.ReadAllLines(csv).Select(Function(l) l.Split(","c)).ToList()
                     File.Delete(csv)
                     Assert.Equal("Path,Type,SizeBytes,Size", String.Join(",", rows(0)))
                     Assert.Equal({t.Root, "Folder", CStr(TestTree.TrueSize(t.Root))}, rows(1).Take(3).ToArray())
                     Dim paths = rows.Skip(2).Select(Function(r) r(0)).ToList()
                     Assert.Equal(t.P("Media"), paths(0))
                     Assert.Equal({t.P("Media/Photos"), t.P("Media/Photos/2024"), t.P("Media/Photos/2024/p2.jpg"), t.P("Media/Photos/p1.jpg"), t.P("Media/Video")}, paths.Skip(1).Take(5).ToArray())
                     Assert.Equal(t.P("top.txt"), paths.Last())

                     Dim txt = Path.Combine(t.Root, "..", Path.GetFileName(t.Root) & ".txt")
                     CallOn(f, "ExportScanResultAsTxt", txt)
                     Dim lines = File.ReadAllLines(txt)
                     File.Delete(txt)
                     Assert.Equal("Disk Analyzer - Folder tree structure", lines(0))
                     Assert.Contains(lines, Function(l) l.StartsWith("Directory     : " & t.Root))
                     Assert.Contains(lines, Function(l) l.StartsWith("Folders       : 11"))
                     Assert.Contains(lines, Function(l) l.StartsWith("Files         : 8"))
                     Assert.Contains(lines, Function(l) l.StartsWith("├── Media\ "))
                     Assert.Contains(lines, Function(l) l.StartsWith("│   ├── Photos\ "))
                     Assert.Contains(lines, Function(l) l.StartsWith("│   └── Video\ "))
                     Assert.Contains(lines, Function(l) l.StartsWith("│       └── v.mp4 "))
                     Assert.Contains(lines, Function(l) l.StartsWith("└── top.txt "))
                 End Function)
    End Sub

    <Fact>
    Public Sub AddToContextMenu_WritesAndRemovesTheShellEntryWithAToast()
        Const entry As String = "Directory\shell\DiskAnalyzer"
        OnWindow(Async Function(f, t)
                     f.Show()
                     Dim check = f.Item(Of CheckBoxItem)("cbiAddToCM")
                     check.Checked = False
                     check.Checked = True
                     Using key = Registry.ClassesRoot.OpenSubKey(entry & "\command")
                         Assert.Equal($"""{Application.ExecutablePath}"" AnalyzeFolder ""%1""", key.GetValue(""))
                     End Using
                     Assert.Equal("The context menu has been added successfully.", f.Controls.Find("ToastNotification", False).Single().Text)
                     Using again As New UnlicensedMain()
                         Assert.True(again.Item(Of CheckBoxItem)("cbiAddToCM").Checked)
                     End Using
                     check.Checked = False
                     Assert.Null(Registry.ClassesRoot.OpenSubKey(entry))
                     Assert.Equal("The context menu has been removed successfully.", f.Controls.Find("ToastNotification", False).Single().Text)
                     Await Settle()
                 End Function)
    End Sub

    <Fact>
    Public Sub Close_ClosesTheWindowAndSavesItsState()
        OnWindow(Async Function(f, t)
                     f.Show()
                     f.WindowState = FormWindowState.Normal
                     f.Bounds = New Rectangle(40, 30, 700, 500)
                     Await Settle()
                     Click(f.Item(Of ButtonItem)("biClose"))
                     Assert.True(f.IsDisposed OrElse Not f.Visible)
                     Using key = Registry.CurrentUser.OpenSubKey(Global.DiskAnalyzer.configKeyName)
                         Assert.Equal("700", key.GetValue("WindowWidth"))
                         Assert.Equal(CStr(CInt(FormWindowState.Normal)), key.GetValue("WindowState"))
                     End Using
                     Using again As New UnlicensedMain()
                         Assert.Equal(700, again.Width)
                     End Using
                 End Function)
    End Sub
End Class
