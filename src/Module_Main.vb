''' <summary>
''' The program's start: it takes the folder to analyze from the command line (a folder path, or the
''' shell entry's form "AnalyzeFolder &lt;folder&gt;") and runs the main window.
''' </summary>
Public Module Module_Main
    Public Const appTitle As String = "Disk Analyzer"
    ''' <summary>The settings' registry subkey under HKEY_CURRENT_USER.</summary>
    Public Const configKeyName As String = "Software\DiskAnalyzer"
    Public alFileFolders As New ArrayList()

    <STAThread>
    Public Sub Main(args As String())
        Dim folderArgs = If(args.Length > 1 AndAlso args(0) = EnumShellType.AnalyzeFolder.ToString(), args.Skip(1), args)
        alFileFolders.AddRange(folderArgs.ToArray())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New DiskAnalyzer.frmMain())
    End Sub
End Module

Public Enum EnumShellType
    AnalyzeFolder
End Enum

Public Enum SizeDisplayUnit
    Auto = 0
    GB
    MB
    KB
    Bytes
End Enum

Public Enum ContextTargetType
    None
    Folder
    File
    FilesNode
    ExtensionSlice
End Enum
