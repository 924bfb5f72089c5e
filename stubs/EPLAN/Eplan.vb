' Stand-in for EPLAN.exe, the program of the EPLAN platform (the CAD system is not on these
' machines). It takes the command line BackupEngine.BackupWithEplan writes,
'   backup /TYPE:PROJECT /PROJECTNAME:<project> /DESTINATIONPATH:<folder> /ARCHIVENAME:<name>.zw1
' (the other switches are ignored), writes the archive as a ZIP of the project file and its .edb
' folder and exits 0. Any other command exits non-zero.
Imports System.IO
Imports System.IO.Compression

Module Eplan
    Function Main(args As String()) As Integer
        ' "/NAME:value" options; the value is everything after the first colon.
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each arg As String In args.Where(Function(item) item.StartsWith("/") AndAlso item.Contains(":"))
            options(arg.Substring(0, arg.IndexOf(":"c))) = arg.Substring(arg.IndexOf(":"c) + 1)
        Next
        Dim optionValue As String = Nothing
        If Not args.Contains("backup", StringComparer.OrdinalIgnoreCase) OrElse Not options.TryGetValue("/TYPE", optionValue) OrElse
           Not optionValue.Equals("PROJECT", StringComparison.OrdinalIgnoreCase) Then
            Console.Error.WriteLine("EPLAN stand-in: only 'backup /TYPE:PROJECT' is supported.")
            Return 2
        End If
        Dim projectFile As String = options("/PROJECTNAME")
        Dim edbFolder As String = Path.Combine(Path.GetDirectoryName(projectFile), Path.GetFileNameWithoutExtension(projectFile) & ".edb")
        Using archive As ZipArchive = ZipFile.Open(Path.Combine(options("/DESTINATIONPATH"), options("/ARCHIVENAME")), ZipArchiveMode.Create)
            archive.CreateEntryFromFile(projectFile, Path.GetFileName(projectFile))
            If Directory.Exists(edbFolder) Then
                For Each file As String In Directory.GetFiles(edbFolder, "*", SearchOption.AllDirectories)
                    archive.CreateEntryFromFile(file, Path.GetFileName(edbFolder) & "/" & file.Substring(edbFolder.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c))
                Next
            End If
        End Using
        Return 0
    End Function
End Module
