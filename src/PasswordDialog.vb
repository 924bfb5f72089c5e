''' <summary>
''' Modal prompt for one Windows password before the backup or restore starts. The entered
''' password is returned to the caller; the dialog stores nothing.
''' </summary>
Public NotInheritable Class PasswordDialog
	Private Sub New()
	End Sub

	''' <summary>
	''' Asks for the Windows password of the account. Returns the entered password, or Nothing
	''' when cancelled or empty. <paramref name="account"/> is the account shown in the prompt.
	''' </summary>
	Public Shared Function Ask(ByVal owner As IWin32Window, ByVal account As String, ByVal purpose As String) As String
		' The Using block disposes the form and its text box only after the password text has been
		' read.
		Using dlg As New Form()
			ZenvinorUiTheme.ApplyDialogBase(dlg, "Password for " & account, 520, 236)

			Dim body As New Panel
			body.Dock = DockStyle.Fill
			body.Padding = New Padding(20, 16, 20, 8)

			Dim txt As New TextBox
			txt.Dock = DockStyle.Top
			txt.UseSystemPasswordChar = True
			ZenvinorUiTheme.StyleInput(txt)

			Dim lblCaption As New Label
			lblCaption.Text = "Password of " & account & ":"
			lblCaption.Dock = DockStyle.Top
			lblCaption.Height = 24
			lblCaption.ForeColor = ZenvinorUiTheme.TextColor
			Dim lblInfo As New Label
			lblInfo.Text = purpose & Environment.NewLine & "The password is checked, then given to Windows; this program does not store it."
			lblInfo.Dock = DockStyle.Top
			lblInfo.Height = 70
			lblInfo.ForeColor = ZenvinorUiTheme.MutedTextColor

			' Top-docked controls added later sit higher, so the order from the top is info text,
			' caption, then password box.
			body.Controls.Add(txt)
			body.Controls.Add(lblCaption)
			body.Controls.Add(lblInfo)
			dlg.Controls.Add(body)

			Dim btnCancel = ZenvinorUiTheme.CreateButton("Cancel", False)
			btnCancel.DialogResult = DialogResult.Cancel
			Dim btnOk = ZenvinorUiTheme.CreateButton("OK", True)
			btnOk.DialogResult = DialogResult.OK
			dlg.Controls.Add(ZenvinorUiTheme.CreateFooter(btnCancel, btnOk))

			dlg.AcceptButton = btnOk
			dlg.CancelButton = btnCancel
			' Typing starts directly in the password box.
			dlg.ActiveControl = txt

			' An empty password is treated like Cancel and gives Nothing.
			If dlg.ShowDialog(owner) = DialogResult.OK AndAlso txt.Text.Length > 0 Then
				Return txt.Text
			End If
			Return Nothing
		End Using
	End Function

End Class
