Imports System.IO
Imports WMPCL
Imports Xunit

''' <summary>The rules the main window's jobs rest on.</summary>
Public Class RulesTests
    Private Shared ReadOnly MainType As Type = GetType(Global.DiskAnalyzer.DiskAnalyzer.frmMain)

    Private Shared Sub OnWindow(body As Action(Of UnlicensedMain))
        Run(Function()
                Using f As New UnlicensedMain()
                    body(f)
                End Using
                Return Task.CompletedTask
            End Function)
    End Sub

    Private Shared Function Entry(fullName As String, Optional size As ULong = 0, Optional isDir As Boolean = False) As VolumeFilesystemScanner.VolumeNode
        Return New VolumeFilesystemScanner.VolumeNode() With {.FullName = fullName, .Name = Path.GetFileName(fullName), .ParentName = Path.GetDirectoryName(fullName),
            .Size = size, .Attributes = If(isDir, FileAttributes.Directory, FileAttributes.Normal)}
    End Function

    <Fact>
    Public Sub FolderSizes_SumEveryFileBelowEachFolder_UnderADriveRootAndAFolder()
        Dim nodes As New List(Of VolumeFilesystemScanner.VolumeNode) From {
            Entry("/", isDir:=True), Entry("/a", isDir:=True), Entry("/a/b", isDir:=True), Entry("/c", isDir:=True),
            Entry("/a/b/f1", 10), Entry("/a/f2", 5), Entry("/c/f3", 7), Entry("/f4", 1)}
        OnWindow(Sub(f)
                     Dim drive = DirectCast(CallOn(f, "ComputeAllFolderSizes", nodes, "/"), Dictionary(Of String, Long))
                     Assert.Equal({23L, 15L, 10L, 7L}, {drive("/"), drive("/a"), drive("/a/b"), drive("/c")})
                     Dim folder = DirectCast(CallOn(f, "ComputeAllFolderSizes", nodes.Skip(1).ToList(), "/a"), Dictionary(Of String, Long))
                     Assert.Equal({15L, 10L}, {folder("/a"), folder("/a/b")})
                 End Sub)
    End Sub

    <Fact>
    Public Sub SizeLabels_FormatInEachUnitAndParseBack()
        OnWindow(Sub(f)
                     Dim labels = {"Auto", "GB", "MB", "KB", "Bytes"}.Select(
                         Function(u)
                             SetF(f, "_displayUnitCache", [Enum].Parse(GetType(Global.DiskAnalyzer.SizeDisplayUnit), u))
                             Return f.Size(1536)
                         End Function).ToArray()
                     Assert.Equal({1.5.ToString("0.00") & " KB", 0.0.ToString("0.00") & " GB", 0.0.ToString("0.00") & " MB", 1.5.ToString("0.00") & " KB", "1536 bytes"}, labels)
                     SetF(f, "_displayUnitCache", Global.DiskAnalyzer.SizeDisplayUnit.Auto)
                     Assert.Equal({1536L, 512L, 2147483648L, 0L},
                                  {$"{1.5.ToString("0.00")} KB - Data", "512 bytes - [3 Files]", $"{2.0.ToString("0.00")} GB - Big", "7 TB - Odd"}.Select(Function(s) CLng(CallOn(f, "GetSizeFromText", s))).ToArray())
                     Dim size As Long = 99
                     Dim args As Object() = {"7 TB", size}
                     Assert.False(CBool(CallOn(f, "TryParseSize", args)))
                     Assert.Equal(0L, args(1))
                     Assert.Equal("[0 Files]", CallOn(f, "FilesLabelWithCount", -3))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SlicePaths_ResolveToTheirFolderOrItsFilesNode()
        Using t As New TestTree()
            OnWindow(Sub(f)
                         SetF(f, "_currentRootPath", t.Root)
                         Dim resolve = Function(tag As String, nav As Boolean) CStr(CallOn(f, "ResolveEffectivePath", Nothing, tag, nav))
                         Assert.Equal(t.P("Docs") & "[Files]", resolve(t.P("Docs") & "|ext:.txt", True))
                         Assert.Equal(t.P("Docs"), resolve(t.P("Docs") & "|ext:.txt", False))
                         Assert.Equal(t.P("Docs"), resolve(t.P("Docs") & "[Files]", False))
                         Assert.Equal(t.P("Docs"), resolve(t.P("Docs"), False))
                         Assert.Null(resolve(t.P("Gone"), False))
                         Assert.Equal(t.P("Media"), CallOn(f, "GetFolderUpPath", Nothing, t.P("Media/Video") & "|ext:.mp4"))
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Csv_QuotesOnlyFieldsWithCommasQuotesOrLineBreaks()
        Dim escape = Function(s As String) CStr(CallOn(MainType, "CsvEscape", s))
        Assert.Equal("plain", escape("plain"))
        Assert.Equal("""a,b""", escape("a,b"))
        Assert.Equal("""say """"hi""""""", escape("say ""hi"""))
        Assert.Equal("""two" & vbLf & "lines""", escape("two" & vbLf & "lines"))
        Assert.Equal("", escape(Nothing))
    End Sub

    <Fact>
    Public Sub TxtRows_KeepOneLineAndAlignedColumns()
        OnWindow(Sub(f)
                     Dim file = Path.GetTempFileName()
                     Using w As New StreamWriter(file)
                         CallOn(f, "WriteTreeRow", w, "│   ", "└── ", "two" & vbLf & "lines" & vbTab, 2048L, True)
                         CallOn(f, "WriteTreeRow", w, "", "├── ", New String("n"c, 120), 5L, False)
                     End Using
                     Dim lines = IO.File.ReadAllLines(file)
                     IO.File.Delete(file)
                     Assert.Equal(2, lines.Length)
                     Assert.Equal("│   └── two lines \".PadRight(100) & "  " & f.Size(2048).PadLeft(12), lines(0))
                     Assert.Equal("├── " & New String("n"c, 95) & "…" & "  " & f.Size(5).PadLeft(12), lines(1))
                 End Sub)
    End Sub
End Class
