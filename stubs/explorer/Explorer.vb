' Stand-in for the Windows Explorer folder window that "Open log folder", "Open project folder"
' and "Open backup folder" start: it lists the folder it is given on its console.
Imports System.IO

Module Explorer
    Function Main(args As String()) As Integer
        Dim folder As String = String.Join(" ", args).Trim(""""c)
        If Not Directory.Exists(folder) Then
            Console.WriteLine("The folder does not exist: " & folder)
            Return 1
        End If
        Console.WriteLine(Path.GetFullPath(folder))
        For Each entry As String In Directory.GetFileSystemEntries(folder).OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase)
            Console.WriteLine("  " & Path.GetFileName(entry) & If(Directory.Exists(entry), Path.DirectorySeparatorChar, String.Empty))
        Next
        Return 0
    End Function
End Module
