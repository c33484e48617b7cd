' Stand-in for the maker's common library WMPCL: settings in the registry, the window's state and
' bounds, DPI scaling, language and the start-up checks.
Imports System.IO
Imports Microsoft.Win32

Namespace WMPCL

    Public Class OperateRegistry
        Public Shared Function REG_SZ_GetValue(root As RegistryKey, subKey As String, valueName As String, defaultValue As String) As String
            Using key = root.OpenSubKey(subKey)
                Return If(key?.GetValue(valueName)?.ToString(), defaultValue)
            End Using
        End Function

        Public Shared Sub REG_SZ_SetValue(root As RegistryKey, subKey As String, valueName As String, value As String, flush As Boolean)
            Using key = root.CreateSubKey(subKey)
                key.SetValue(valueName, value, RegistryValueKind.String)
                If flush Then key.Flush()
            End Using
        End Sub
    End Class

    Public Class FormSetting
        Private Shared ReadOnly BoundNames As String() = {"Left", "Top", "Width", "Height"}

        ''' <summary>Restores the window state and bounds saved by WriteWindowStatus, when there are any.</summary>
        Public Shared Sub SetWindowStatus(form As Form, configKeyName As String)
            Dim values = BoundNames.Select(Function(n) OperateRegistry.REG_SZ_GetValue(Registry.CurrentUser, configKeyName, "Window" & n, "")).ToArray()
            Dim state = OperateRegistry.REG_SZ_GetValue(Registry.CurrentUser, configKeyName, "WindowState", "")
            If values.Any(Function(v) v = "") OrElse state = "" Then Return
            form.StartPosition = FormStartPosition.Manual
            form.Bounds = New Rectangle(CInt(values(0)), CInt(values(1)), CInt(values(2)), CInt(values(3)))
            form.WindowState = CType(CInt(state), FormWindowState)
        End Sub

        Public Shared Sub WriteWindowStatus(form As Form, configKeyName As String)
            Dim b = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
            Dim values = {b.Left, b.Top, b.Width, b.Height}
            For i = 0 To BoundNames.Length - 1
                OperateRegistry.REG_SZ_SetValue(Registry.CurrentUser, configKeyName, "Window" & BoundNames(i), CStr(values(i)), False)
            Next
            ' A minimized window comes back as a normal one.
            Dim state = If(form.WindowState = FormWindowState.Minimized, FormWindowState.Normal, form.WindowState)
            OperateRegistry.REG_SZ_SetValue(Registry.CurrentUser, configKeyName, "WindowState", CStr(CInt(state)), True)
        End Sub

        ''' <summary>The screen's DPI over 96.</summary>
        Public Shared Function GetScalingFactor() As Single
            Try
                Using g = Graphics.FromHwnd(IntPtr.Zero)
                    Return g.DpiX / 96.0F
                End Using
            Catch
                Return 1.0F
            End Try
        End Function

        Public Shared Function GetNewFont(font As Font) As Font
            Return New Font(font.FontFamily, font.Size, font.Style)
        End Function

        Public Shared Sub SetFormAllControlsFontSize(form As Form)
            form.Font = GetNewFont(form.Font)
        End Sub

        Public Shared Sub SetBarButtonMinWidth(bar As ToolStrip, minWidth As Integer)
            For Each item As ToolStripItem In bar.Items
                If item.Width < minWidth AndAlso Not TypeOf item Is ToolStripSeparator Then
                    item.AutoSize = False
                    item.Size = New Size(minWidth, item.Height)
                End If
            Next
        End Sub

        ''' <summary>Rows high enough for the font and a 20-pixel icon.</summary>
        Public Shared Sub SetAdvTreeNodeSpacing(tree As TreeView)
            tree.ItemHeight = Math.Max(tree.Font.Height, CInt(20 * GetScalingFactor())) + 4
        End Sub

        ''' <summary>Nothing to prepare: the stand-in tree measures its rows itself.</summary>
        Public Shared Sub PrepareAdvTreeNodeHeightContext()
        End Sub

        ''' <summary>Expand buttons without the connecting lines.</summary>
        Public Shared Sub SetAdvTreeExpandButtonImages(tree As TreeView)
            tree.ShowLines = False
        End Sub

        ''' <summary>The check box keeps its own look; no images ship with the stand-in.</summary>
        Public Shared Sub SetCheckBoxItemImages(item As DevComponents.DotNetBar.CheckBoxItem)
        End Sub
    End Class

    Public Class MultiLanguage
        Public Enum LanguageType
            en_US
        End Enum

        ''' <summary>The saved language, "en_US" when none is saved.</summary>
        Public Shared ReadOnly Property CurrentLanguage As String
            Get
                Return OperateRegistry.REG_SZ_GetValue(Registry.CurrentUser, "Software\WMPCL", "Language", LanguageType.en_US.ToString())
            End Get
        End Property

        ''' <summary>No translation table ships with the stand-in, so texts stay in English.</summary>
        Public Shared Sub ComponentUpdateLangText(item As Object, textId As Integer)
        End Sub

        Public Shared Sub StringUpdateLangText(ByRef text As String, textId As Integer)
        End Sub
    End Class

    Public Class DetectWindowsVersion
        ''' <summary>True on Windows 7 (6.1) or later, and on Mono's own Windows Forms elsewhere.</summary>
        Public Shared Function WindowsVersionOK() As Boolean
            Dim os = Environment.OSVersion
            Return os.Platform <> PlatformID.Win32NT OrElse os.Version >= New Version(6, 1)
        End Function
    End Class

    Public Class InstanceRunning
        ''' <summary>True when another process runs this same program.</summary>
        Public Shared Function InstanceRunning() As Boolean
            Dim current = Process.GetCurrentProcess()
            Dim exe = Reflection.Assembly.GetEntryAssembly()?.Location
            If Environment.OSVersion.Platform = PlatformID.Win32NT OrElse String.IsNullOrEmpty(exe) Then
                Return Process.GetProcessesByName(current.ProcessName).Any(Function(p) p.Id <> current.Id)
            End If
            ' Under Mono every program runs in a process of the same command as this one (a
            ' launcher such as xvfb-run differs), and its command line names the program.
            Dim ownCommand = File.ReadAllText("/proc/self/comm")
            For Each procDir In Directory.GetDirectories("/proc")
                Dim pid As Integer
                If Not Integer.TryParse(Path.GetFileName(procDir), pid) OrElse pid = current.Id Then Continue For
                Try
                    If File.ReadAllText(Path.Combine(procDir, "comm")) = ownCommand AndAlso
                       File.ReadAllText(Path.Combine(procDir, "cmdline")).Split(ChrW(0)).Contains(exe) Then Return True
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
            Return False
        End Function
    End Class

    Public Class StartupPassword
        ''' <summary>True when no start-up password is set, or when the one typed matches it.</summary>
        Public Shared Function IsDetectPasswordOK() As Boolean
            Dim saved = OperateRegistry.REG_SZ_GetValue(Registry.CurrentUser, "Software\WMPCL", "StartupPassword", "")
            If saved = "" Then Return True
            Using dlg As New Form() With {.Text = "Password", .FormBorderStyle = FormBorderStyle.FixedDialog, .ClientSize = New Size(260, 70), .StartPosition = FormStartPosition.CenterScreen}
                Dim box As New TextBox() With {.UseSystemPasswordChar = True, .Location = New Point(10, 10), .Width = 240}
                Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(175, 40)}
                dlg.Controls.AddRange({box, ok})
                dlg.AcceptButton = ok
                Return dlg.ShowDialog() = DialogResult.OK AndAlso box.Text = saved
            End Using
        End Function
    End Class

    Public Class FileDirectoryInfo
        ''' <summary>True for an existing folder, False for a file or a missing path.</summary>
        Public Shared Function IsFolderNoFile(path As String) As Boolean
            Return Directory.Exists(path) AndAlso Not File.Exists(path)
        End Function
    End Class

    ''' <summary>Licence stand-in: it always refuses.</summary>
    Public Class RegistrationSubscription
        Public Shared Function LocalRegistrationOK(owner As Form) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>Licence stand-in: it always answers "Expired".</summary>
    Public Class MyClsDetermineRegister
        Public Shared Function DetermineRegistered() As String
            Return "Expired"
        End Function
    End Class

End Namespace
