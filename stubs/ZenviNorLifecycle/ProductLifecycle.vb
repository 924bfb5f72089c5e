' Stand-in for ZenviNor's ZenviNorLifecycle library: local help and the manual update check.
' No update host is configured here, so the check reports that and checks nothing.

Public NotInheritable Class ProductLifecycle
    Private Sub New()
    End Sub

    ''' <summary>Shows the help text read-only and scrollable.</summary>
    Public Shared Sub ShowHelp(owner As IWin32Window, product As String, version As String, helpText As String)
        Using dialog As New Form() With {.Text = product & " " & version & " - Help", .ClientSize = New Size(760, 560), .StartPosition = FormStartPosition.CenterParent, .ShowInTaskbar = False}
            Dim textBox As New TextBox() With {.Text = helpText, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .WordWrap = True, .Dock = DockStyle.Fill}
            Dim closeButton As New Button() With {.Text = "Close", .Dock = DockStyle.Bottom, .Height = 32, .DialogResult = DialogResult.Cancel}
            dialog.Controls.Add(textBox)
            dialog.Controls.Add(closeButton)
            dialog.CancelButton = closeButton
            dialog.ActiveControl = textBox
            textBox.Select(0, 0)
            dialog.ShowDialog(owner)
        End Using
    End Sub

    Public Shared Sub ShowUpdates(owner As IWin32Window, product As String, version As String)
        MessageBox.Show(owner, "Online update hosting is not configured for this installation, so no update check was made. This does not mean that " & product & " " & version & " is current.",
            product, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
