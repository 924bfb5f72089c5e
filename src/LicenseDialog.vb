' Builds and shows a modal license window whose contents all come from LicenseService. One local
' routine, showState, fills the status label and the read-only details box by re-reading the
' license. It runs once before the window opens and again after activation, removal or a status
' import. Activation from a file or from a pasted key goes through one shared routine,
' tryActivate, which calls LicenseService.Activate and reports either the new license or the
' problem text. The form and all its controls exist only for the duration of the Open call and are
' disposed when it returns.
Imports ZenviNorLifecycle

''' <summary>
''' License management window: shows the stored license state with expiry and limits, activates a
''' signed license by file or pasted key, copies the machine ID for bound licenses and removes the
''' license. The key file (*.lic) is made with the ZenviNor License Generator.
''' </summary>
Public NotInheritable Class LicenseDialog
	''' <summary>
	''' The private constructor keeps the class from being instantiated, so Open is the only way in.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Blocks until the window closes. The handlers below capture the form and its controls, and
	''' they only run while ShowDialog is active inside this Using block.
	''' </summary>
	Public Shared Sub Open(ByVal owner As IWin32Window)
		Using licenseForm As New Form()
			ZenvinorUiTheme.ApplyDialogBase(licenseForm, "License", 1000, 470)

			Dim body As New Panel
			body.Dock = DockStyle.Fill
			body.Padding = New Padding(20, 16, 20, 8)

			Dim lblStatus As New Label
			lblStatus.Dock = DockStyle.Top
			lblStatus.Height = 30
			lblStatus.Font = New Font("Segoe UI Semibold", 10.0F)
			Dim txtDetails As New TextBox
			txtDetails.Dock = DockStyle.Fill
			txtDetails.Multiline = True
			txtDetails.ReadOnly = True
			txtDetails.WordWrap = True
			txtDetails.ScrollBars = ScrollBars.Vertical
			txtDetails.Font = New Font("Consolas", 9.0F)
			ZenvinorUiTheme.StyleInput(txtDetails)
			txtDetails.BorderStyle = BorderStyle.None

			Dim lblNote As New Label
			lblNote.Dock = DockStyle.Bottom
			lblNote.Height = 46
			lblNote.ForeColor = ZenvinorUiTheme.MutedTextColor
			lblNote.Text = "New license: make it with the ZenviNor License Generator (license_gui.ps1) with Program = ""Auto Backup"". Fill in the machine ID above to bind it to this computer (or leave it empty for any computer). Max Projects and Max EPLAN versions are the limits of this program."

			' The Fill control is added first because WinForms docks later-added controls first.
			' That way the top status label and the bottom note claim their edges, and the text
			' box gets the space left between them.
			body.Controls.Add(txtDetails)
			body.Controls.Add(lblStatus)
			body.Controls.Add(lblNote)
			licenseForm.Controls.Add(body)

			' Re-reads the license with GetLicense(True) on every call, so the label and the text
			' match the stored state after any action that changed it.
			Dim showState As Action = Sub()
					Dim info = LicenseService.GetLicense(True)
					lblStatus.Text = info.Describe()
					' Green is used only for Licensed outside the grace period. Trial gets the
					' info colour. Everything else, including Licensed in grace and Expired, gets
					' the warning colour.
					lblStatus.ForeColor = If(info.State = LicenseState.Licensed AndAlso Not info.InGrace, ZenvinorUiTheme.SuccessColor,
						If(info.State = LicenseState.Trial, ZenvinorUiTheme.InfoColor, ZenvinorUiTheme.WarningColor))
					Dim detail As New List(Of String)
					detail.Add("State               " & info.State.ToString() & If(info.InGrace, " (expired, grace period)", String.Empty))
					' Owner, dates and binding are listed only for Licensed and Expired. Trial
					' shows the days left instead, and any other state shows neither block.
					If info.State = LicenseState.Licensed OrElse info.State = LicenseState.Expired Then
						detail.Add("Program             " & info.Product)
						detail.Add("Licensed to         " & If(info.Username.Length > 0, info.Username, "-"))
						detail.Add("Company             " & If(info.Company.Length > 0, info.Company, "-"))
						' Stored times are converted to local time for display. An expiry with no
						' value means the license is permanent.
						detail.Add("Issued              " & If(info.IssuedAt.HasValue, info.IssuedAt.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm"), "-"))
						detail.Add("Expires             " & If(info.ExpiresAt.HasValue, info.ExpiresAt.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm"), "never (permanent)"))
						detail.Add("Grace days          " & info.GraceDays.ToString())
						' A license counts as bound when it carries a non-empty machine ID.
						detail.Add("Bound to computer   " & If(info.MachineId.Length > 0, "yes", "no (any computer)"))
					ElseIf info.State = LicenseState.Trial Then
						' The trial total is the fixed trial length; it is not read from the license.
						detail.Add("Trial days left     " & info.TrialDaysLeft.ToString() & " of " & LicenseService.TrialDays.ToString())
					End If
					' From here on the lines are added for every state, so the limits, the machine
					' ID and the file path are always visible.
					detail.Add("Max projects        " & info.MaxProjects.ToString())
					If info.LicenseId.Length > 0 Then detail.Add("License ID          " & info.LicenseId)
					If info.LifecycleStatus.Length > 0 Then detail.Add("Online/offline      " & info.LifecycleStatus)
					detail.Add("Max EPLAN versions  " & info.MaxEplanVersions.ToString() & " (the newest installed versions)")
					If info.Problem.Length > 0 Then detail.Add("Problem             " & info.Problem)
					detail.Add(String.Empty)
					detail.Add("Machine ID          " & LicenseService.GetMachineId())
					detail.Add("License file        " & LicenseService.GetLicenseFile())
					txtDetails.Text = String.Join(Environment.NewLine, detail)
					' Putting the caret at the start keeps the text from showing as selected and
					' scrolls the view to the first line.
					txtDetails.Select(0, 0)
				End Sub

			' Validates a key string (from file or paste) and reports the result.
			Dim tryActivate As Action(Of String) = Sub(key)
					' Starts empty. After a False return from Activate, whatever text it placed
					' here is shown in the failure message.
					Dim problem As String = String.Empty
					Try
						If LicenseService.Activate(key, problem) Then
							showState()
							MessageBox.Show(licenseForm, "License activated:" & Environment.NewLine & LicenseService.GetLicense(True).Describe(),
								"License", MessageBoxButtons.OK, MessageBoxIcon.Information)
							' Returning here skips the failure message below.
							Return
						End If
					Catch ex As Exception
						' An exception during activation becomes a message naming the license
						' file, then falls through to the same failure box as a rejected key.
						problem = "The license could not be stored in " & LicenseService.GetLicenseFile() & ": " & ex.Message
					End Try
					MessageBox.Show(licenseForm, "License activation failed." & Environment.NewLine & Environment.NewLine & problem,
						"License", MessageBoxButtons.OK, MessageBoxIcon.Warning)
				End Sub

			' --- buttons ---
			Dim btnClose = ZenvinorUiTheme.CreateButton("Close", False)
			' Together with CancelButton, this lets both the Close button and Esc end ShowDialog.
			btnClose.DialogResult = DialogResult.Cancel
			Dim btnFile = ZenvinorUiTheme.CreateButton("Load .lic file...", True)
			AddHandler btnFile.Click, Sub()
					Using dlg As New OpenFileDialog
						dlg.Title = "License file"
						dlg.Filter = "License files (*.lic)|*.lic|All files (*.*)|*.*"
						If dlg.ShowDialog(licenseForm) = DialogResult.OK Then
							' Surrounding whitespace and line breaks from the file are trimmed
							' before the key is validated.
							tryActivate(IO.File.ReadAllText(dlg.FileName).Trim())
						End If
					End Using
				End Sub
			Dim btnPaste = ZenvinorUiTheme.CreateButton("Paste key...", False)
			AddHandler btnPaste.Click, Sub()
					Dim key = ZenvinorUiTheme.ShowTextPrompt(licenseForm, "License", "Paste the license key:", String.Empty)
					' A cancelled or blank prompt does nothing.
					If Not String.IsNullOrWhiteSpace(key) Then tryActivate(key)
				End Sub
			Dim btnCopyId = ZenvinorUiTheme.CreateButton("Copy machine ID", False)
			AddHandler btnCopyId.Click, Sub()
					Clipboard.SetText(LicenseService.GetMachineId())
					MessageBox.Show(licenseForm, "Machine ID copied:" & Environment.NewLine &
						LicenseService.GetMachineId() & Environment.NewLine & Environment.NewLine &
						"Paste it in 'Machine ID (optional)' of the License Generator to bind the license to this computer.",
						"License", MessageBoxButtons.OK, MessageBoxIcon.Information)
				End Sub
			Dim btnUnregister = ZenvinorUiTheme.CreateButton("Remove license", False)
			AddHandler btnUnregister.Click, Sub()
					' Removal is only offered when a license file exists.
					If Not IO.File.Exists(LicenseService.GetLicenseFile()) Then
						MessageBox.Show(licenseForm, "No license is activated on this computer.", "License", MessageBoxButtons.OK, MessageBoxIcon.Information)
						Return
					End If
					' Button2 (No) is the default, so pressing Enter does not remove the license.
					If MessageBox.Show(licenseForm, "Remove the license from this computer?" & Environment.NewLine & Environment.NewLine &
						"The program continues in Free mode (" & LicenseService.FreeMaxProjects.ToString() & " projects, " &
						LicenseService.FreeMaxEplanVersions.ToString() & " EPLAN versions); there is no new trial. Settings, logs and backups are not deleted. " &
						"Keep the .lic file to activate it again.", "License", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
						MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
						Try
							LicenseService.Unregister()
						Catch ex As Exception
							MessageBox.Show(licenseForm, "The license could not be removed: " & ex.Message, "License",
								MessageBoxButtons.OK, MessageBoxIcon.Error)
						End Try
						' Runs whether removal succeeded or threw, so the display reflects what is
						' actually on disk.
						showState()
					End If
				End Sub
			' Signed status: offline import or online refresh, offered through a menu.
			Dim btnStatus = ZenvinorUiTheme.CreateButton("License status...", False)
			Dim statusMenu As New ContextMenuStrip()
			statusMenu.Items.Add("Import signed offline status...", Nothing,
				Sub()
					' Version.ToString(3) passes major.minor.build, for example 1.4.2 from
					' 1.4.2.0.
					LicensePolicy.ShowStatusImport(licenseForm, LicenseService.GetLicenseFile(), "Auto Backup",
						GetType(LicenseService).Assembly.GetName().Version.ToString(3), LicenseService.GetMachineId())
					' Refreshes the display after the import, because the import can change the
					' stored status.
					showState()
				End Sub)
			statusMenu.Items.Add("Refresh online status...", Nothing,
				Sub() LicensePolicy.ShowOnlineStatus(licenseForm, LicenseService.GetLicenseFile(), "Auto Backup",
					GetType(LicenseService).Assembly.GetName().Version.ToString(3), LicenseService.GetMachineId()))
			ZenvinorUiTheme.StyleMenu(statusMenu)
			' Opens the menu directly below the button, aligned with its left edge.
			AddHandler btnStatus.Click, Sub() statusMenu.Show(btnStatus, New Point(0, btnStatus.Height))
			Dim tips As New ToolTip
			tips.SetToolTip(btnStatus, "Import signed offline activation/status, or refresh online when a host is configured")
			tips.SetToolTip(btnFile, "Activate a license file (*.lic) made with the ZenviNor License Generator")
			tips.SetToolTip(btnPaste, "Activate a license key pasted from the License Generator")
			tips.SetToolTip(btnCopyId, "Copy this computer's machine ID, for a license bound to this computer")
			tips.SetToolTip(btnUnregister, "Remove the license from this computer (Free mode afterwards)")

			licenseForm.Controls.Add(ZenvinorUiTheme.CreateFooter(btnClose, btnFile, btnPaste, btnCopyId, btnUnregister, btnStatus))

			licenseForm.CancelButton = btnClose
			' The file button has focus when the window opens.
			licenseForm.ActiveControl = btnFile

			' Fills the view before the window is shown, so it never appears empty.
			showState()
			licenseForm.ShowDialog(owner)
		End Using
	End Sub

End Class
