Imports System.IO
Imports System.Xml

Namespace SpaceCalc
    ''' <summary>Drive facts and the folder scan that frmDiskSize keeps as XML.</summary>
    Public Class Filesystem
        Private Const BytesPerGB As Double = 1073741824.0

        ''' <summary>Lists the ready drives by their root and selects the first.</summary>
        Public Shared Sub GetDrives(combo As ComboBox)
            combo.Items.Clear()
            For Each d In DriveInfo.GetDrives().Where(Function(x) x.IsReady)
                combo.Items.Add(d.Name)
            Next
            If combo.Items.Count > 0 Then combo.SelectedIndex = 0
        End Sub

        Public Shared Function GetTotalSpace(drive As String) As String
            Return (New DriveInfo(drive).TotalSize / BytesPerGB).ToString("0.00")
        End Function

        Public Shared Function GetFreeSpace(drive As String) As String
            Return (New DriveInfo(drive).TotalFreeSpace / BytesPerGB).ToString("0.00")
        End Function

        ''' <summary>
        ''' Appends to parent a "folder" element for path with the attributes pathname, filesize (bytes
        ''' of the files directly in it) and subdirsize (bytes of everything in its subfolders), and one
        ''' such element per subfolder; unreadable folders count as empty. Returns the folder's total.
        ''' </summary>
        Public Shared Function DirectoryToXML(path As String, parent As XmlNode, status As DevComponents.DotNetBar.BaseItem) As Long
            Dim doc = If(parent.OwnerDocument, DirectCast(parent, XmlDocument))
            Dim el = doc.CreateElement("folder")
            parent.AppendChild(el)
            status.Text = "Analyzing " & path
            Application.DoEvents()
            Dim fileSize As Long = 0
            Dim subDirSize As Long = 0
            Try
                Dim dir As New DirectoryInfo(path)
                fileSize = dir.GetFiles().Where(Function(f) Not f.Attributes.HasFlag(FileAttributes.ReparsePoint)).Sum(Function(f) f.Length)
                For Each subDir In dir.GetDirectories().Where(Function(d) Not d.Attributes.HasFlag(FileAttributes.ReparsePoint))
                    subDirSize += DirectoryToXML(subDir.FullName, el, status)
                Next
            Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
            End Try
            el.SetAttribute("pathname", path)
            el.SetAttribute("filesize", fileSize.ToString())
            el.SetAttribute("subdirsize", subDirSize.ToString())
            Return fileSize + subDirSize
        End Function
    End Class
End Namespace
