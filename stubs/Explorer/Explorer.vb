' Stand-in for Windows Explorer: it prints the path it was asked to show and the way, "select"
' (the item highlighted in its folder) or "open" (the folder itself).
Module Explorer
    Sub Main(args As String())
        Dim line = String.Join(" ", args)
        Dim selectAt = line.IndexOf("/select,", StringComparison.OrdinalIgnoreCase)
        Dim way = If(selectAt >= 0, "select", "open")
        Dim target = If(selectAt >= 0, line.Substring(selectAt + "/select,".Length), line.Replace("/e,", ""))
        Console.WriteLine("explorer: {0} {1}", way, target.Trim().Trim(""""c))
    End Sub
End Module
