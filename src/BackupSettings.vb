' Holds the auto backup configuration and moves it between memory and a flat key=value text file
' in a data folder that an environment variable can redirect. Load reads that file through
' FromIniText, which applies each line through ApplyValue on top of the defaults. Save serialises
' the settings with ToIniText and swaps a temporary file into place. Schedules, run days, dates
' and clock times are stored as text and interpreted on demand by the parsing helpers. The SMTP
' password is kept only in machine-scoped DPAPI form, and a helper locates the newest installed
' copy of the external program under Program Files.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Persisted configuration of the auto backup, stored as an INI file in the data folder.</summary>
Public Class BackupSettings
    Public Const ProgramTitle As String = "Auto Backup"
    Public Const ServiceName As String = "CalnoVikAtNight"
    Public Const ServiceDisplayName As String = "CalnoVik"
    Public Const ServiceDescription As String = "Backs up EPLAN multi-user projects at night as soon as no user has them open anymore. Created by ZenviNor."
    Public Const DefaultVariant As String = "Electric P8"

    ''' <summary>
    ''' Maps the run mode to its label; any value other than Task or Window, including Service, gets
    ''' the service label.
    ''' </summary>
    Public Shared Function DescribeRunMode(ByVal mode As RunModeKind) As String
        Select Case mode
            Case RunModeKind.Task : Return "Scheduled task"
            Case RunModeKind.Window : Return "This window"
            Case Else : Return "Windows service"
        End Select
    End Function

    ' --- General ---
    Public Property Projects As List(Of String) = New List(Of String)()
    Public Property DestinationFolder As String = String.Empty
    Public Property SubfolderPerProject As Boolean = True
    ''' <summary>
    ''' Clamped to 0..9999 only when read from the file; an entry that is not an integer keeps the
    ''' previous value.
    ''' </summary>
    Public Property KeepBackups As Integer = 30
    Public Property SameFileName As Boolean = False
    ''' <summary>
    ''' Read strictly: a value outside 0..10080 or not an integer makes the whole load throw instead
    ''' of falling back.
    ''' </summary>
    Public Property RepeatMinutes As Integer = 0
    ' --- Schedule ---
    Public Property ProjectSchedules As List(Of ProjectSchedule) = New List(Of ProjectSchedule)()
    ' --- Backup method ---
    Public Property BackupMethod As BackupMethodKind = BackupMethodKind.EplanThenZip
    Public Property IncludeExternalDocuments As Boolean = True
    Public Property IncludeImages As Boolean = True
    Public Property EplanSelection As EplanSelectionKind = EplanSelectionKind.Automatic
    Public Property EplanExecutable As String = String.Empty
    Public Property EplanVariant As String = DefaultVariant
    ''' <summary>
    ''' Clamped to 5..600 on load.
    ''' </summary>
    Public Property EplanTimeoutMinutes As Integer = 60
    ' --- Run ---
    Public Property RunMode As RunModeKind = RunModeKind.Service
    Public Property TaskAccount As TaskAccountKind = TaskAccountKind.CurrentUser
    Public Property RunAsUser As String = String.Empty
    Public Property TaskWakeToRun As Boolean = False
    ''' <summary>
    ''' Text in yyyy-MM-dd form or blank; read through GetFirstRunDay.
    ''' </summary>
    Public Property FirstRunDate As String = String.Empty
    ''' <summary>
    ''' Text of day names or prefixes; read through GetRunDays, where blank means every day.
    ''' </summary>
    Public Property RunDays As String = String.Empty
    ''' <summary>
    ''' Clock times kept as text and parsed by TryParseTime in H:mm or HH:mm form.
    ''' </summary>
    Public Property StartTime As String = "22:00"
    Public Property StopWaitingAt As String = "06:00"
    ''' <summary>
    ''' Clamped to 1..240 on load; ConfirmSeconds below is clamped to 0..3600.
    ''' </summary>
    Public Property RetryIntervalMinutes As Integer = 15
    Public Property ConfirmSeconds As Integer = 60
    ' --- Mail ---
    Public Property MailEnabled As Boolean = False
    Public Property MailOnSuccess As Boolean = True
    Public Property SmtpServer As String = String.Empty
    ''' <summary>
    ''' Clamped to 1..65535 on load.
    ''' </summary>
    Public Property SmtpPort As Integer = 25
    Public Property SmtpSsl As Boolean = False
    Public Property SmtpUser As String = String.Empty
    ''' <summary>
    ''' Holds the Base64 of the DPAPI-protected bytes, never the plain password; convert with
    ''' GetSmtpPassword and SetSmtpPassword.
    ''' </summary>
    Public Property SmtpPasswordProtected As String = String.Empty
    Public Property MailFrom As String = String.Empty
    Public Property MailTo As String = String.Empty

    ''' <summary>
    ''' Extra entropy passed to both Protect and Unprotect; the same bytes must be used on both
    ''' sides or decryption fails.
    ''' </summary>
    Private Shared ReadOnly PasswordEntropy As Byte() = Encoding.UTF8.GetBytes("ZenviNor.AutoBackupAtNight.Smtp")

#Region "File locations"

    ''' <summary>
    ''' Every path helper calls this anew, so an override set in the environment variable takes
    ''' effect on the next call. The override is trimmed, and a blank value falls back to a fixed
    ''' folder under the common application data folder.
    ''' </summary>
    Public Shared Function GetDataFolder() As String
        Dim overridden As String = Environment.GetEnvironmentVariable("ZENVINOR_AUTOBACKUP_DATA")
        If Not String.IsNullOrWhiteSpace(overridden) Then Return overridden.Trim()
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZenviNor", "AutoBackupAtNightService")
    End Function

    Public Shared Function GetSettingsFile() As String
        Return Path.Combine(GetDataFolder(), "AutoBackupAtNight.ini")
    End Function

    Public Shared Function GetStateFile() As String
        Return Path.Combine(GetDataFolder(), "State.ini")
    End Function

    Public Shared Function GetLogFolder() As String
        Return Path.Combine(GetDataFolder(), "Logs")
    End Function

    Public Shared Function GetRunLockFile() As String
        Return Path.Combine(GetDataFolder(), "Run.lock")
    End Function

    Public Shared Function GetServiceCommandResultFile() As String
        Return Path.Combine(GetDataFolder(), "LastServiceCommand.txt")
    End Function

#End Region

#Region "Load / save"

    ''' <summary>
    ''' A missing file yields plain defaults. A read error, an invalid RepeatMinutes or a duplicate
    ''' schedule surfaces as an exception.
    ''' </summary>
    Public Shared Function Load() As BackupSettings
        Dim settingsFile As String = GetSettingsFile()
        If Not File.Exists(settingsFile) Then Return New BackupSettings()
        Return FromIniText(File.ReadAllText(settingsFile))
    End Function

    Public Sub Save()
        ' The folder may not exist yet on the first save.
        Directory.CreateDirectory(GetDataFolder())
        ' Writing to a side file first means a reader polling the settings file sees either the
        ' old or the new content, never a half-written one.
        Dim tempFile As String = GetSettingsFile() & ".tmp"
        File.WriteAllText(tempFile, ToIniText(), New UTF8Encoding(False))
        If File.Exists(GetSettingsFile()) Then
            ' File.Replace swaps in the new file in one step, and Nothing means no backup copy of
            ' the old file is kept. File.Move covers the first save, because Replace needs an
            ' existing target.
            File.Replace(tempFile, GetSettingsFile(), Nothing)
        Else
            File.Move(tempFile, GetSettingsFile())
        End If
    End Sub

#End Region

#Region "INI text"

    ''' <summary>
    ''' Emits one key=value line per setting after two comment lines, with Project and
    ''' ProjectSchedule repeated once per item. Booleans become 1 or 0, integers use invariant
    ''' digits and enums their names, which is exactly the form ApplyValue reads back.
    ''' </summary>
    Public Function ToIniText() As String
        Dim builder As New StringBuilder()
        builder.AppendLine("; CalnoVik settings - Created by ZenviNor")
        builder.AppendLine("; Edit with CalnoVik.exe (settings window). The service reloads this file every minute.")
        For Each project In Projects
            AppendValue(builder, "Project", project)
        Next
        AppendValue(builder, "DestinationFolder", DestinationFolder)
        AppendValue(builder, "SubfolderPerProject", FormatBoolean(SubfolderPerProject))
        AppendValue(builder, "KeepBackups", FormatInteger(KeepBackups))
        AppendValue(builder, "SameFileName", FormatBoolean(SameFileName))
        AppendValue(builder, "RepeatMinutes", FormatInteger(RepeatMinutes))
        ' Sorting by project file ignoring case gives the same output for the same schedules
        ' regardless of list order.
        For Each schedule In ProjectSchedules.OrderBy(Function(item) item.ProjectFile, StringComparer.OrdinalIgnoreCase)
            AppendValue(builder, "ProjectSchedule", schedule.ToSetting())
        Next
        AppendValue(builder, "BackupMethod", BackupMethod.ToString())
        AppendValue(builder, "IncludeExternalDocuments", FormatBoolean(IncludeExternalDocuments))
        AppendValue(builder, "IncludeImages", FormatBoolean(IncludeImages))
        AppendValue(builder, "EplanSelection", EplanSelection.ToString())
        AppendValue(builder, "EplanExecutable", EplanExecutable)
        AppendValue(builder, "EplanVariant", EplanVariant)
        AppendValue(builder, "EplanTimeoutMinutes", FormatInteger(EplanTimeoutMinutes))
        AppendValue(builder, "RunMode", RunMode.ToString())
        AppendValue(builder, "TaskAccount", TaskAccount.ToString())
        AppendValue(builder, "RunAsUser", RunAsUser)
        AppendValue(builder, "TaskWakeToRun", FormatBoolean(TaskWakeToRun))
        AppendValue(builder, "FirstRunDate", FirstRunDate)
        AppendValue(builder, "RunDays", RunDays)
        AppendValue(builder, "StartTime", StartTime)
        AppendValue(builder, "StopWaitingAt", StopWaitingAt)
        AppendValue(builder, "RetryIntervalMinutes", FormatInteger(RetryIntervalMinutes))
        AppendValue(builder, "ConfirmSeconds", FormatInteger(ConfirmSeconds))
        AppendValue(builder, "MailEnabled", FormatBoolean(MailEnabled))
        AppendValue(builder, "MailOnSuccess", FormatBoolean(MailOnSuccess))
        AppendValue(builder, "SmtpServer", SmtpServer)
        AppendValue(builder, "SmtpPort", FormatInteger(SmtpPort))
        AppendValue(builder, "SmtpSsl", FormatBoolean(SmtpSsl))
        AppendValue(builder, "SmtpUser", SmtpUser)
        ' The key drops the Protected suffix, but the value written is the protected Base64 text.
        AppendValue(builder, "SmtpPassword", SmtpPasswordProtected)
        AppendValue(builder, "MailFrom", MailFrom)
        AppendValue(builder, "MailTo", MailTo)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Starts from a fresh default instance, so keys missing from the text keep their defaults.
    ''' Blank lines and lines starting with ; are skipped. Every other line splits at its first =,
    ''' so a value may itself contain =, and a line with nothing before = is ignored. Example:
    ''' 'KeepBackups = 45' applies key KeepBackups with value 45.
    ''' </summary>
    Public Shared Function FromIniText(ByVal text As String) As BackupSettings
        Dim settings As New BackupSettings()
        ' Null text is read as empty, which gives plain defaults.
        Using reader As New StringReader(If(text, String.Empty))
            Dim line As String = reader.ReadLine()
            Do While line IsNot Nothing
                Dim trimmed As String = line.Trim()
                If trimmed.Length > 0 AndAlso Not trimmed.StartsWith(";", StringComparison.Ordinal) Then
                    Dim splitAt As Integer = trimmed.IndexOf("="c)
                    If splitAt > 0 Then
                        settings.ApplyValue(trimmed.Substring(0, splitAt).Trim(), trimmed.Substring(splitAt + 1).Trim())
                    End If
                End If
                line = reader.ReadLine()
            Loop
        End Using
        Return settings
    End Function

    ''' <summary>
    ''' Keys match ignoring case, and unknown keys fall through the Select Case silently. For scalar
    ''' keys a later line overrides an earlier one. The current value serves as the fallback, so an
    ''' unparsable boolean or integer keeps the default or the earlier line's value.
    ''' </summary>
    Private Sub ApplyValue(ByVal key As String, ByVal value As String)
        Select Case key.ToUpperInvariant()
            Case "PROJECT"
                If value.Length > 0 Then
                    ' Blank values are skipped, and a project repeated in another case is dropped,
                    ' keeping the first spelling.
                    If Not Projects.Contains(value, StringComparer.OrdinalIgnoreCase) Then Projects.Add(value)
                End If
            Case "DESTINATIONFOLDER" : DestinationFolder = value
            Case "SUBFOLDERPERPROJECT" : SubfolderPerProject = ParseBoolean(value, SubfolderPerProject)
            Case "KEEPBACKUPS" : KeepBackups = ParseInteger(value, KeepBackups, 0, 9999)
            Case "SAMEFILENAME" : SameFileName = ParseBoolean(value, SameFileName)
            Case "REPEATMINUTES"
                Dim repeat As Integer
                If Integer.TryParse(value, repeat) AndAlso repeat >= 0 AndAlso repeat <= 10080 Then
                    RepeatMinutes = repeat
                Else
                    Throw New InvalidDataException("RepeatMinutes must be 0..10080.")
                End If
            Case "PROJECTSCHEDULE"
                Dim schedule As ProjectSchedule = ProjectSchedule.FromSetting(value)
                ' Unlike projects, a repeated schedule for the same file aborts the whole load.
                If ProjectSchedules.Any(Function(item) String.Equals(item.ProjectFile, schedule.ProjectFile, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidDataException("Duplicate project schedule: " & schedule.ProjectFile)
                End If
                ProjectSchedules.Add(schedule)
            Case "BACKUPMETHOD"
                Dim method As BackupMethodKind
                ' Enum values are matched by name ignoring case; an unknown name leaves the
                ' current value.
                If [Enum].TryParse(value, True, method) Then BackupMethod = method
            Case "INCLUDEEXTERNALDOCUMENTS" : IncludeExternalDocuments = ParseBoolean(value, IncludeExternalDocuments)
            Case "INCLUDEIMAGES" : IncludeImages = ParseBoolean(value, IncludeImages)
            Case "EPLANSELECTION"
                Dim selection As EplanSelectionKind
                If [Enum].TryParse(value, True, selection) Then EplanSelection = selection
            Case "EPLANEXECUTABLE" : EplanExecutable = value
            Case "EPLANVARIANT" : EplanVariant = value
            Case "EPLANTIMEOUTMINUTES" : EplanTimeoutMinutes = ParseInteger(value, EplanTimeoutMinutes, 5, 600)
            Case "RUNMODE"
                Dim mode As RunModeKind
                If [Enum].TryParse(value, True, mode) Then RunMode = mode
            Case "TASKACCOUNT"
                Dim account As TaskAccountKind
                If [Enum].TryParse(value, True, account) Then TaskAccount = account
            Case "RUNASUSER" : RunAsUser = value
            Case "TASKWAKETORUN" : TaskWakeToRun = ParseBoolean(value, TaskWakeToRun)
            Case "FIRSTRUNDATE" : FirstRunDate = value
            Case "RUNDAYS" : RunDays = value
            Case "STARTTIME" : StartTime = value
            Case "STOPWAITINGAT" : StopWaitingAt = value
            Case "RETRYINTERVALMINUTES" : RetryIntervalMinutes = ParseInteger(value, RetryIntervalMinutes, 1, 240)
            Case "CONFIRMSECONDS" : ConfirmSeconds = ParseInteger(value, ConfirmSeconds, 0, 3600)
            Case "MAILENABLED" : MailEnabled = ParseBoolean(value, MailEnabled)
            Case "MAILONSUCCESS" : MailOnSuccess = ParseBoolean(value, MailOnSuccess)
            Case "SMTPSERVER" : SmtpServer = value
            Case "SMTPPORT" : SmtpPort = ParseInteger(value, SmtpPort, 1, 65535)
            Case "SMTPSSL" : SmtpSsl = ParseBoolean(value, SmtpSsl)
            Case "SMTPUSER" : SmtpUser = value
            Case "SMTPPASSWORD" : SmtpPasswordProtected = value
            Case "MAILFROM" : MailFrom = value
            Case "MAILTO" : MailTo = value
        End Select
    End Sub

#End Region

#Region "SMTP password"

    ''' <summary>
    ''' Reverses SetSmtpPassword by decoding the Base64, then unprotecting with LocalMachine scope
    ''' and the shared entropy. Text that is not Base64, or that was protected on another machine,
    ''' throws instead of returning empty.
    ''' </summary>
    Public Function GetSmtpPassword() As String
        If String.IsNullOrEmpty(SmtpPasswordProtected) Then Return String.Empty
        Dim data As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(SmtpPasswordProtected), PasswordEntropy, DataProtectionScope.LocalMachine)
        Return Encoding.UTF8.GetString(data)
    End Function

    ''' <summary>
    ''' Null or empty clears the stored value, so GetSmtpPassword returns empty. LocalMachine scope
    ''' lets any account on this machine decrypt the value, but the result cannot be decrypted on
    ''' another machine.
    ''' </summary>
    Public Sub SetSmtpPassword(ByVal password As String)
        If String.IsNullOrEmpty(password) Then
            SmtpPasswordProtected = String.Empty
        Else
            Dim data As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(password), PasswordEntropy, DataProtectionScope.LocalMachine)
            SmtpPasswordProtected = Convert.ToBase64String(data)
        End If
    End Sub

#End Region

#Region "Parsing helpers"

    ''' <summary>
    ''' Accepts 24-hour times with one or two hour digits after trimming, such as 7:05 or 22:00.
    ''' Input such as 24:00, a time with seconds or an AM/PM suffix fails. The date part is
    ''' discarded and only the time of day is returned.
    ''' </summary>
    Public Shared Function TryParseTime(ByVal value As String, ByRef time As TimeSpan) As Boolean
        Dim parsed As DateTime
        If DateTime.TryParseExact(If(value, String.Empty).Trim(), New String() {"HH:mm", "H:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            time = parsed.TimeOfDay
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Blank input counts as success and returns DateTime.MinValue, meaning no date is set.
    ''' Anything else must match yyyy-MM-dd exactly, with leading zeros, and only the date part is
    ''' kept.
    ''' </summary>
    Public Shared Function TryParseDate(ByVal value As String, ByRef day As DateTime) As Boolean
        day = DateTime.MinValue
        If String.IsNullOrWhiteSpace(value) Then Return True
        Dim parsed As DateTime
        If DateTime.TryParseExact(value.Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            day = parsed.Date
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A blank FirstRunDate and an unparsable one both give DateTime.MinValue.
    ''' </summary>
    Public Function GetFirstRunDay() As DateTime
        Dim day As DateTime
        If TryParseDate(FirstRunDate, day) Then Return day
        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Splits RunDays at commas, semicolons and spaces. Each token of at least two letters is
    ''' matched, ignoring case, as a prefix of an English day name. Example: 'mo;Th, sunday' gives
    ''' Monday, Thursday and Sunday in that order; 'T' alone matches nothing, while 'Tu' matches
    ''' only Tuesday. If nothing matches, including blank text, all seven days are returned.
    ''' </summary>
    Public Function GetRunDays() As List(Of DayOfWeek)
        Dim result As New List(Of DayOfWeek)()
        Dim tokens As String() = If(RunDays, String.Empty).Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
        For Each token As String In tokens
            For Each day As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))
                If day.ToString().StartsWith(token.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso token.Trim().Length >= 2 Then
                    If Not result.Contains(day) Then result.Add(day)
                End If
            Next
        Next
        If result.Count = 0 Then
            result.AddRange(CType([Enum].GetValues(GetType(DayOfWeek)), DayOfWeek()))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Inverse of GetRunDays. It orders the days Monday first by computing (day + 6) mod 7, which
    ''' turns Sunday 0 into 6 and Monday 1 into 0, and writes three-letter names. Example: Sunday
    ''' and Monday become Mon,Sun. All seven days give an empty string, which GetRunDays reads back
    ''' as every day.
    ''' </summary>
    Public Shared Function FormatRunDays(ByVal days As IEnumerable(Of DayOfWeek)) As String
        Dim ordered As List(Of DayOfWeek) = days.Distinct().OrderBy(Function(day) (CInt(day) + 6) Mod 7).ToList()
        If ordered.Count = 7 Then Return String.Empty
        Return String.Join(",", ordered.Select(Function(day) day.ToString().Substring(0, 3)))
    End Function

#End Region

#Region "EPLAN discovery"

    ''' <summary>
    ''' Looks for a Platform folder in the vendor folder under Program Files, both directly and one
    ''' level down. It then checks each version folder's Bin subfolder for the executable. The
    ''' candidate with the highest file version wins, compared field by field as a Version rather
    ''' than as text. Any error returns an empty string.
    ''' </summary>
    Public Shared Function FindEplanExecutable() As String
        Try
            Dim root As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "EPLAN")
            If Not Directory.Exists(root) Then Return String.Empty
            Dim candidates As New List(Of String)()
            For Each platformFolder As String In Directory.GetDirectories(root, "Platform", SearchOption.TopDirectoryOnly).Concat(Directory.GetDirectories(root).SelectMany(Function(folder) SafeGetDirectories(folder, "Platform")))
                For Each versionFolder As String In SafeGetDirectories(platformFolder, "*")
                    Dim executable As String = Path.Combine(versionFolder, "Bin", "EPLAN.exe")
                    If File.Exists(executable) Then candidates.Add(executable)
                Next
            Next
            Return candidates.OrderByDescending(Function(executable) GetFileVersion(executable)).FirstOrDefault()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty array instead of throwing, so one unreadable or vanished folder does not
    ''' abort the whole search.
    ''' </summary>
    Friend Shared Function SafeGetDirectories(ByVal folder As String, ByVal pattern As String) As String()
        Try
            Return Directory.GetDirectories(folder, pattern, SearchOption.TopDirectoryOnly)
        Catch
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' A file whose version cannot be read gets version 0.0, which sorts below any real version.
    ''' </summary>
    Private Shared Function GetFileVersion(ByVal executable As String) As Version
        Try
            Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(executable)
            Return New Version(info.FileMajorPart, info.FileMinorPart, info.FileBuildPart, info.FilePrivatePart)
        Catch
            Return New Version(0, 0)
        End Try
    End Function

#End Region

#Region "Small formatting helpers"

    ''' <summary>
    ''' Values are trimmed, matching the trimming FromIniText applies, and Nothing is written as an
    ''' empty value.
    ''' </summary>
    Private Shared Sub AppendValue(ByVal builder As StringBuilder, ByVal key As String, ByVal value As String)
        builder.AppendLine(key & "=" & If(value, String.Empty).Trim())
    End Sub

    Private Shared Function FormatBoolean(ByVal value As Boolean) As String
        Return If(value, "1", "0")
    End Function

    Private Shared Function FormatInteger(ByVal value As Integer) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Accepts 1/0, true/false, yes/no and on/off, ignoring case and surrounding spaces; anything
    ''' else, including blank, returns the fallback.
    ''' </summary>
    Private Shared Function ParseBoolean(ByVal value As String, ByVal fallback As Boolean) As Boolean
        Select Case If(value, String.Empty).Trim().ToUpperInvariant()
            Case "1", "TRUE", "YES", "ON"
                Return True
            Case "0", "FALSE", "NO", "OFF"
                Return False
            Case Else
                Return fallback
        End Select
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and clamps into minimum..maximum instead of rejecting.
    ''' Example with 0..9999: 12000 gives 9999, -5 gives 0, and 'abc' returns the fallback
    ''' unchanged.
    ''' </summary>
    Private Shared Function ParseInteger(ByVal value As String, ByVal fallback As Integer, ByVal minimum As Integer, ByVal maximum As Integer) As Integer
        Dim number As Integer
        If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
            Return Math.Max(minimum, Math.Min(maximum, number))
        End If
        Return fallback
    End Function

#End Region

End Class
