' Stand-in for the maker's common library WMPCL: reads folders and files from disk for the analyzer.
Imports System.IO
Imports System.Threading
Imports DevComponents.AdvTree

Namespace WMPCL

    Public Class VolumeFilesystemScanner

        Public Class FolderSpec
            ''' <summary>The node's full path, in the same form as the folder paths the program passes in.</summary>
            Public Property CleanPath As String
        End Class

        Public Class VolumeNode
            Public Property FullName As String
            Public Property Name As String
            Public Property ParentName As String
            Public Property Size As ULong
            Public Property Attributes As FileAttributes
            Public ReadOnly Property FolderSpec As New FolderSpec()
        End Class

        Private Shared _lastQuery As List(Of VolumeNode)

        ''' <summary>
        ''' Every folder and file at and below root, read from disk. Unreadable folders are skipped,
        ''' and links are listed with no size and not followed unless followLinks is set.
        ''' </summary>
        Public Shared Function GetAllNodesOnVolume(root As String, followLinks As Boolean, token As CancellationToken) As List(Of VolumeNode)
            Dim result As New List(Of VolumeNode)
            Dim rootInfo As New DirectoryInfo(root)
            result.Add(ToNode(rootInfo))
            Dim pending As New Stack(Of DirectoryInfo)
            pending.Push(rootInfo)
            While pending.Count > 0
                token.ThrowIfCancellationRequested()
                Dim dir = pending.Pop()
                Dim entries As FileSystemInfo()
                Try
                    entries = dir.GetFileSystemInfos()
                Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is Security.SecurityException
                    Continue While
                End Try
                For Each entry In entries
                    Dim node = ToNode(entry)
                    result.Add(node)
                    Dim isLink = entry.Attributes.HasFlag(FileAttributes.ReparsePoint)
                    If TypeOf entry Is DirectoryInfo AndAlso (followLinks OrElse Not isLink) Then pending.Push(DirectCast(entry, DirectoryInfo))
                Next
            End While
            _lastQuery = result
            Return result
        End Function

        ''' <summary>The same as GetAllNodesOnVolume for one branch, read afresh.</summary>
        Public Shared Function QueryVolumeStructureFullArray(folder As String, token As CancellationToken) As List(Of VolumeNode)
            Return GetAllNodesOnVolume(folder, False, token)
        End Function

        ''' <summary>Each folder in nodes with the bytes of all files below it.</summary>
        Public Shared Function CalculateFolderSizes(nodes As List(Of VolumeNode)) As Dictionary(Of String, Long)
            Dim sizes As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
            For Each n In nodes.Where(Function(x) x.Attributes.HasFlag(FileAttributes.Directory))
                sizes(n.FullName) = 0
            Next
            For Each f In nodes.Where(Function(x) Not x.Attributes.HasFlag(FileAttributes.Directory))
                Dim dir = f.ParentName
                While dir IsNot Nothing AndAlso sizes.ContainsKey(dir)
                    sizes(dir) += CLng(Math.Min(f.Size, CULng(Long.MaxValue)))
                    dir = Path.GetDirectoryName(dir)
                End While
            Next
            Return sizes
        End Function

        ''' <summary>A tree node of the folder from the last read, with its folders and files below it.</summary>
        Public Shared Function QueryCachedVolumeStructure(folder As String) As Node
            Dim byParent = If(_lastQuery, New List(Of VolumeNode)).Where(Function(n) n.ParentName IsNot Nothing).
                ToLookup(Function(n) n.ParentName, StringComparer.OrdinalIgnoreCase)
            Dim build As Func(Of String, String, Node) = Nothing
            build = Function(p, name)
                        Dim nd As New Node(name) With {.Tag = p}
                        For Each c In byParent(p)
                            nd.Nodes.Add(If(c.Attributes.HasFlag(FileAttributes.Directory), build(c.FullName, c.Name), New Node(c.Name) With {.Tag = c.FullName}))
                        Next
                        Return nd
                    End Function
            Return build(folder, Path.GetFileName(folder))
        End Function

        Private Shared Function ToNode(info As FileSystemInfo) As VolumeNode
            Dim fullName = info.FullName
            If fullName.Length > 1 AndAlso Path.GetPathRoot(fullName) <> fullName Then fullName = fullName.TrimEnd(Path.DirectorySeparatorChar)
            Dim file = TryCast(info, FileInfo)
            Dim node As New VolumeNode() With {
                .FullName = fullName,
                .Name = If(String.IsNullOrEmpty(info.Name), fullName, info.Name),
                .ParentName = Path.GetDirectoryName(fullName),
                .Size = If(file Is Nothing OrElse info.Attributes.HasFlag(FileAttributes.ReparsePoint), 0UL, CULng(file.Length)),
                .Attributes = info.Attributes}
            node.FolderSpec.CleanPath = fullName
            Return node
        End Function
    End Class

End Namespace
