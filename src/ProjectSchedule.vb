Imports System.Globalization
Imports System.IO

''' <summary>Backup schedule of a single project.</summary>
Public Class ProjectSchedule
    ''' <summary>
    ''' ProjectFile is the key of a schedule, and FromSetting rejects a value whose first field is
    ''' blank or whitespace.
    ''' </summary>
    Public Property ProjectFile As String = String.Empty
    Public Property FirstRunDate As String = String.Empty
    Public Property RunDays As String = String.Empty
    ''' <summary>
    ''' These defaults are what a new schedule carries until the caller or a parsed setting replaces
    ''' them. Validate accepts both as HH:mm times.
    ''' </summary>
    Public Property StartTime As String = "22:00"
    Public Property StopWaitingAt As String = "06:00"
    ''' <summary>Interval in minutes between backups (0..10080).</summary>
    Public Property RepeatMinutes As Integer

    ''' <summary>
    ''' Copies every field except ProjectFile into a BackupSettings. FromSetting relies on this so
    ''' that Validate can check a parsed schedule.
    ''' </summary>
    Public Function ToSettings() As BackupSettings
        Return New BackupSettings() With {
            .FirstRunDate = FirstRunDate,
            .RunDays = RunDays,
            .StartTime = StartTime,
            .StopWaitingAt = StopWaitingAt,
            .RepeatMinutes = RepeatMinutes}
    End Function

    ''' <summary>
    ''' This is the inverse of ToSettings: the project file is supplied separately because
    ''' BackupSettings carries no project file.
    ''' </summary>
    Public Shared Function FromSettings(ByVal projectFile As String, ByVal settings As BackupSettings) As ProjectSchedule
        Return New ProjectSchedule() With {
            .ProjectFile = projectFile,
            .FirstRunDate = settings.FirstRunDate,
            .RunDays = settings.RunDays,
            .StartTime = settings.StartTime,
            .StopWaitingAt = settings.StopWaitingAt,
            .RepeatMinutes = settings.RepeatMinutes}
    End Function

    ''' <summary>Serialized form, fields separated by "|".</summary>
    Public Function ToSetting() As String
        ' Writes six fields in the fixed order that FromSetting reads back by position. The value
        ' round-trips only while no field contains "|", since the reader demands exactly six
        ' parts. For example, "a.elk||Mon|22:00|06:00|60" stands for project a.elk, no first-run
        ' date and Monday only.
        Return String.Join("|", New String() {ProjectFile, FirstRunDate, RunDays, StartTime, StopWaitingAt, RepeatMinutes.ToString(CultureInfo.InvariantCulture)})
    End Function

    ''' <summary>
    ''' Parsing happens in three stages, each throwing InvalidDataException: the shape (six parts
    ''' and a non-blank project), a numeric interval, and then the same rules the settings use
    ''' through Validate.
    ''' </summary>
    Public Shared Function FromSetting(ByVal value As String) As ProjectSchedule
        Dim parts As String() = value.Split("|"c)
        If parts.Length <> 6 OrElse String.IsNullOrWhiteSpace(parts(0)) Then
            Throw New InvalidDataException("Invalid ProjectSchedule: " & value)
        End If
        Dim repeat As Integer
        If Not Integer.TryParse(parts(5), repeat) Then
            Throw New InvalidDataException("Invalid project interval: " & value)
        End If

        Dim schedule As New ProjectSchedule() With {
            .ProjectFile = parts(0),
            .FirstRunDate = parts(1),
            .RunDays = parts(2),
            .StartTime = parts(3),
            .StopWaitingAt = parts(4),
            .RepeatMinutes = repeat}

        Dim validationMessage As String = ProjectSchedule.Validate(schedule.ToSettings())
        If validationMessage.Length > 0 Then
            ' The message is prefixed with the project file so the failing entry can be
            ' identified.
            Throw New InvalidDataException(schedule.ProjectFile & ": " & validationMessage)
        End If

        Return schedule
    End Function


    ''' <summary>
    ''' Returns the message of the first failed check, in the order date, days, start time, stop
    ''' time and interval, or an empty string when all pass. Callers test the result's Length, so it
    ''' is never Nothing.
    ''' </summary>
    Public Shared Function Validate(ByVal settings As BackupSettings) As String
        Dim firstRun As Date
        If Not BackupSettings.TryParseDate(settings.FirstRunDate, firstRun) Then
            Return "First run must be yyyy-MM-dd or empty."
        End If
        ' The literal "None" (any case) counts as no days selected. An empty RunDays yields no
        ' tokens and passes.
        If String.Equals(settings.RunDays, "None", StringComparison.OrdinalIgnoreCase) Then
            Return "Select at least one day."
        End If
        For Each token As String In settings.RunDays.Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Each token must have at least two characters and be a case-insensitive prefix of a
            ' DayOfWeek name. So "Tu" or "tues" matches Tuesday, "Mon" matches Monday, "T" is
            ' rejected as too short, and "Xy" matches nothing.
            If token.Length < 2 OrElse Not [Enum].GetNames(GetType(System.DayOfWeek)).Any(Function(name) name.StartsWith(token, StringComparison.OrdinalIgnoreCase)) Then
                Return "Invalid run day: " & token
            End If
        Next
        Dim startAt As TimeSpan
        If Not BackupSettings.TryParseTime(settings.StartTime, startAt) Then
            Return "Start at must be HH:mm."
        End If
        Dim stopAt As TimeSpan
        If Not BackupSettings.TryParseTime(settings.StopWaitingAt, stopAt) Then
            Return "Stop waiting at must be HH:mm."
        End If
        ' 1440 * 7 = 10080 minutes, one week. The value 0 is accepted.
        If settings.RepeatMinutes < 0 OrElse settings.RepeatMinutes > 1440 * 7 Then
            Return "Interval must be 0..10080 minutes."
        End If
        Return String.Empty
    End Function
End Class

''' <summary>State of a project schedule.</summary>
Public Class ProjectScheduleState
    Public Property ProjectFile As String = String.Empty
    Public Property Signature As String = String.Empty
    Public Property Slot As Date
    Public Property Deadline As Date
    Public Property NextAttempt As Date
    Public Property Completed As Boolean
End Class
