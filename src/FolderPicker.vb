Imports System.IO

''' <summary>The modal folder dialog of the settings window: a Folder box to type or paste a path, and Browse... for the folder tree.</summary>
Public NotInheritable Class FolderPicker
    Private Sub New()
    End Sub

    ''' <summary>The chosen folder, or Nothing when cancelled; the dialog starts at <paramref name="initialFolder"/> when it exists.</summary>
    Public Shared Function Pick(owner As IWin32Window, title As String, initialFolder As String) As String
        Using dialog As New Form()
            ZenvinorUiTheme.ApplyDialogBase(dialog, "Choose folder", 680, 170)
            ' The box starts empty unless initialFolder names an existing folder; a Nothing
            ' initialFolder is treated as empty rather than passed to Directory.Exists.
            Dim folderBox As New TextBox() With {.Dock = DockStyle.Top, .Text = If(Directory.Exists(If(initialFolder, String.Empty)), initialFolder, String.Empty)}
            ZenvinorUiTheme.StyleInput(folderBox)
            Dim body As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20, 12, 20, 8)}
            body.Controls.Add(folderBox)
            ' The label is added after the box, so with both docked to the top it sits above the
            ' box.
            body.Controls.Add(New Label() With {.Text = title, .Dock = DockStyle.Top, .Height = 44, .ForeColor = ZenvinorUiTheme.TextColor})
            dialog.Controls.Add(body)
            Dim browseButton As Button = ZenvinorUiTheme.CreateButton("Browse...", False)
            AddHandler browseButton.Click, Sub()
                                               ' The folder tree opens at whatever is typed in the
                                               ' box; picking a folder replaces the text, and
                                               ' cancelling the tree leaves it unchanged.
                                               Using tree As New FolderBrowserDialog() With {.Description = title, .SelectedPath = folderBox.Text}
                                                   If tree.ShowDialog(dialog) = DialogResult.OK Then folderBox.Text = tree.SelectedPath
                                               End Using
                                           End Sub
            Dim cancelButton As Button = ZenvinorUiTheme.CreateButton("Cancel", False)
            cancelButton.DialogResult = DialogResult.Cancel
            Dim okButton As Button = ZenvinorUiTheme.CreateButton("OK", True)
            okButton.DialogResult = DialogResult.OK
            dialog.Controls.Add(ZenvinorUiTheme.CreateFooter(cancelButton, okButton, browseButton))
            dialog.AcceptButton = okButton
            dialog.CancelButton = cancelButton
            dialog.ActiveControl = folderBox
            ' The dialog is shown again after each warning, so it ends only with an existing
            ' folder or a cancel.
            Do
                ' Cancel, Esc or closing the window all give Nothing.
                If dialog.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
                ' The text is trimmed before the check and on return, so " C:\Data " gives
                ' "C:\Data" when that folder exists.
                If Directory.Exists(folderBox.Text.Trim()) Then Return folderBox.Text.Trim()
                MessageBox.Show(dialog, "The folder does not exist: " & folderBox.Text, dialog.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Loop
        End Using
    End Function
End Class
