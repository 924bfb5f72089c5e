''' <summary>
'''   Dialog for the backup schedule of one project: "Use default schedule" is on by default,
'''   then no own schedule is returned. Switching the checkbox off enables the fields, which are
'''   prefilled with the current values, to define an individual schedule for this project only.
'''   An individual project schedule only carries the timing values.
''' </summary>
Public Class ProjectScheduleDialog
	Inherits Form

	''' <summary>
	''' Kept so that ApplySchedule can bind the resulting schedule to this project.
	''' </summary>
	Private ReadOnly m_ProjectFile As String
	Private ReadOnly m_Inherit As New CheckBox
	Private ReadOnly m_First As New TextBox
	Private ReadOnly m_Start As New TextBox
	Private ReadOnly m_Stop As New TextBox
	Private ReadOnly m_Interval As New NumericUpDown
	Private ReadOnly m_Unit As New ComboBox
	Private ReadOnly m_Days As New List(Of CheckBox)
	''' <summary>
	''' Holds every editable row. It is disabled whenever "Use default schedule" is checked.
	''' </summary>
	Private ReadOnly m_Fields As New TableLayoutPanel
	Private ReadOnly m_Tips As New ToolTip

	' Nothing with "Use default schedule" on (no own schedule), otherwise the
	' schedule to apply to the settings window.
	Public Property Result As ProjectSchedule

	''' <summary>
	''' Every field is prefilled from the settings passed in. The inherit argument sets the initial
	''' state of the checkbox.
	''' </summary>
	Public Sub New(projectFile As String, settings As BackupSettings, inherit As Boolean)
		MyBase.New()
		m_ProjectFile = projectFile

		ZenvinorUiTheme.ApplyDialogBase(Me, "Project schedule - " & BackupEngine.GetDisplayName(projectFile), 620, 410)

		m_Fields.Dock = DockStyle.Fill
		m_Fields.Padding = New Padding(20, 12, 20, 8)
		m_Fields.ColumnCount = 2
		m_Fields.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
		m_Fields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

		m_First.Text = settings.FirstRunDate
		m_Start.Text = settings.StartTime
		m_Stop.Text = settings.StopWaitingAt

		' Default 0: the project runs directly on every selected day.
		m_Interval.Minimum = 0
		' 7 * 24 * 60 = 10080, one week in minutes.
		m_Interval.Maximum = 7 * 24 * 60
		m_Interval.Width = 90
		m_Unit.DropDownStyle = ComboBoxStyle.DropDownList
		m_Unit.Items.AddRange(New String() {"minutes", "hours"})
		' Hours are chosen only for a positive whole number of hours. 120 minutes shows as 2
		' hours, 90 stays as 90 minutes, and 0 stays as 0 minutes.
		m_Unit.SelectedIndex = If(settings.RepeatMinutes > 0 AndAlso settings.RepeatMinutes Mod 60 = 0, 1, 0)
		m_Unit.Width = 110
		' Set after the unit and the range so the shown number fits the unit. A value outside
		' 0..10080 makes NumericUpDown throw ArgumentOutOfRangeException.
		m_Interval.Value = If(m_Unit.SelectedIndex = 1, settings.RepeatMinutes \ 60, settings.RepeatMinutes)

		' Day checkboxes, one per day of the week.
		Dim dayRow As New FlowLayoutPanel
		dayRow.AutoSize = True
		dayRow.WrapContents = False
		For Each weekDay As DayOfWeek In {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
			DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}

			Dim day As New CheckBox
			' The caption is the first two letters of the enum name, for example "Mo". The Tag
			' keeps the DayOfWeek for ApplySchedule.
			day.Text = weekDay.ToString().Substring(0, 2)
			day.Tag = weekDay
			day.AutoSize = True
			day.Checked = settings.GetRunDays().Contains(weekDay)
			day.ForeColor = ZenvinorUiTheme.TextColor
			day.Margin = New Padding(0, 6, 5, 0)
			m_Days.Add(day)
			dayRow.Controls.Add(day)
		Next

		Dim intervalRow As New FlowLayoutPanel
		intervalRow.AutoSize = True
		intervalRow.WrapContents = False
		intervalRow.Controls.Add(m_Interval)
		intervalRow.Controls.Add(m_Unit)

		' AddRow fills rows 0 to 4, which is why the hint goes into row 5.
		AddRow("First run", m_First)
		AddRow("Run on", dayRow)
		AddRow("Start at (HH:mm)", m_Start)
		AddRow("Stop at (HH:mm)", m_Stop)
		AddRow("Repeat (0 = once)", intervalRow)

		Dim hint = ZenvinorUiTheme.CreateMutedLabel("Repeats within the start/stop window; equal times = 24 hours." &
			Environment.NewLine & "Open projects retry until the next interval or stop time.")
		hint.Dock = DockStyle.Top
		hint.Height = 40
		m_Fields.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
		m_Fields.Controls.Add(hint, 0, 5)
		m_Fields.SetColumnSpan(hint, 2)

		m_Inherit.Text = "Use default schedule"
		m_Inherit.ForeColor = ZenvinorUiTheme.TextColor
		m_Inherit.Dock = DockStyle.Top
		m_Inherit.Height = 36
		m_Inherit.Padding = New Padding(20, 0, 0, 0)
		m_Inherit.Checked = inherit
		' Syncs the initial enabled state here. The handler keeps it in sync afterwards.
		m_Fields.Enabled = Not inherit
		AddHandler m_Inherit.CheckedChanged, Sub() m_Fields.Enabled = Not m_Inherit.Checked

		Dim btnCancel = ZenvinorUiTheme.CreateButton("Cancel", False)
		btnCancel.DialogResult = DialogResult.Cancel
		Dim btnOk = ZenvinorUiTheme.CreateButton("Apply", True)
		' The Apply button has no DialogResult, so the dialog stays open while validation fails.
		' ApplySchedule closes it.
		AddHandler btnOk.Click, AddressOf ApplySchedule

		m_Tips.SetToolTip(btnCancel, "Discard schedule changes (Esc)")
		m_Tips.SetToolTip(btnOk, "Apply this project schedule to the settings window; Save there to persist it (Enter)")
		m_Tips.SetToolTip(m_First, "yyyy-MM-dd or empty")
		m_Tips.SetToolTip(m_Interval, "0 = once per selected day; otherwise repeat within the selected start/stop window")

		' Fill is added before the Top checkbox so the checkbox docks first and the fields take
		' the rest.
		Controls.Add(m_Fields)
		Controls.Add(m_Inherit)
		Controls.Add(ZenvinorUiTheme.CreateFooter(btnCancel, btnOk))

		AcceptButton = btnOk
		CancelButton = btnCancel
	End Sub

	Private Sub AddRow(caption As String, field As Control)
		' The new row's index is the current row count, so each call appends a caption and field
		' pair below the previous one.
		Dim row = m_Fields.RowStyles.Count
		m_Fields.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
		m_Fields.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill,
			.TextAlign = Drawing.ContentAlignment.MiddleLeft, .ForeColor = ZenvinorUiTheme.TextColor}, 0, row)
		field.Anchor = AnchorStyles.Left Or AnchorStyles.Right
		ZenvinorUiTheme.StyleInput(field)
		m_Fields.Controls.Add(field, 1, row)
	End Sub

	Private Sub ApplySchedule(sender As Object, e As EventArgs)
		' Reset first, so an inherited schedule returns Nothing even if an earlier Apply had set a
		' value.
		Result = Nothing
		If Not m_Inherit.Checked Then
			Dim settings = New BackupSettings() With {
				.FirstRunDate = m_First.Text.Trim(),
				.StartTime = m_Start.Text.Trim(),
				.StopWaitingAt = m_Stop.Text.Trim()}
			' Hours are stored as minutes, for example 3 hours gives 180.
			settings.RepeatMinutes = Convert.ToInt32(m_Interval.Value) *
				If(m_Unit.SelectedIndex = 1, 60, 1)
			' When no day is checked, the literal "None" is stored instead of a formatted list.
			settings.RunDays = If(m_Days.Any(Function(check) check.Checked),
				BackupSettings.FormatRunDays(m_Days.Where(Function(check) check.Checked).Select(Function(check) CType(check.Tag, DayOfWeek))), "None")
			Dim problem = ProjectSchedule.Validate(settings)
			' Any problem text blocks the apply and leaves the dialog open for correction.
			If problem.Length > 0 Then
				MessageBox.Show(Me, problem, "Auto Backup", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
				Return
			End If
			Result = ProjectSchedule.FromSettings(m_ProjectFile, settings)
		End If
		' Closes with OK in both cases. The caller tells inherit from own schedule by whether
		' Result is Nothing.
		DialogResult = DialogResult.OK
		Close()
	End Sub

End Class
