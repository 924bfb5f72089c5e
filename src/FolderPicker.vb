Imports System.IO

''' <summary>The modal folder dialog of the settings window.</summary>
Public NotInheritable Class FolderPicker
    Private Sub New()
    End Sub

    ''' <summary>The chosen folder, or Nothing when cancelled; the dialog starts at <paramref name="initialFolder"/> when it exists.</summary>
    Public Shared Function Pick(owner As IWin32Window, title As String, initialFolder As String) As String
        Using dialog As New FolderBrowserDialog() With {.Description = title, .ShowNewFolderButton = True}
            If Not String.IsNullOrWhiteSpace(initialFolder) AndAlso Directory.Exists(initialFolder) Then dialog.SelectedPath = initialFolder
            Return If(dialog.ShowDialog(owner) = DialogResult.OK, dialog.SelectedPath, Nothing)
        End Using
    End Function
End Class
