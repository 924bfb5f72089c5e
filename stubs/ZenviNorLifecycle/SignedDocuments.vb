' Stand-in for ZenviNor's ZenviNorLifecycle library: writing a document in one step.
Imports System.IO

Public NotInheritable Class SignedDocuments
    Private Sub New()
    End Sub

    ''' <summary>Writes through a temporary file and then replaces the old file, so readers see the old or the new text.</summary>
    Public Shared Sub AtomicWrite(path As String, text As String)
        Dim tempFile As String = path & ".tmp"
        File.WriteAllText(tempFile, text)
        If File.Exists(path) Then
            File.Replace(tempFile, path, Nothing)
        Else
            File.Move(tempFile, path)
        End If
    End Sub
End Class
