Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
''' <summary>
''' Builds the backup report - both the plain text version and a self-contained HTML version of the same content.
''' The backup runner collects the data while it works. This class turns it into a mail that reads like a report and
''' renders in every mail client (Outlook, Gmail, iOS Mail) the same way: tables, inline styles, no CSS classes, no
''' images, no external resources. All design values are kept as constants at the top of the class, so a visual change
''' means touching this one file only.
''' </summary>
Public Class ReportMail

    ' One row of the run report - everything that really happened to one project.
    Public Class ProjectRow
        Public Property ProjectFile As String = String.Empty
        ''' <summary>The runner's state for this project: OK, Skipped, InUse, Failed, NotFound, NotLicensed or Stopped.</summary>
        Public Property State As String = String.Empty
        ''' <summary>The runner's outcome text for this project - same wording as in the run log.</summary>
        Public Property Detail As String = String.Empty
        ''' <summary>The .zw1 / .zip that was written - the file that may really have landed in the backup folder.</summary>
        Public Property ArchiveFile As String = String.Empty
        ''' <summary>
        ''' A value of -1 means the size is unknown. FormatSize returns an empty string for it, and
        ''' the "written" tile only sums positive sizes.
        ''' </summary>
        Public Property ArchiveBytes As Long = -1
        ''' <summary>The newest existing backup of this project, scanned after the run - Nothing when there is none.</summary>
        Public Property NewestBackup As Date = Nothing
        ''' <summary>Exception text or compare errors - empty for a clean result.</summary>
        Public Property ErrorText As String = String.Empty
    End Class

    ' Everything the report needs, collected while the backup runs.
    Public Class RunReport
        Public Property IsTest As Boolean
        Public Property AllSucceeded As Boolean
        Public Property Computer As String = String.Empty
        Public Property Account As String = String.Empty
        Public Property Mode As String = String.Empty
        Public Property ProgramVersion As String = String.Empty
        Public Property Destination As String = String.Empty
        Public Property MethodText As String = String.Empty
        Public Property LicenseText As String = String.Empty
        Public Property LogFile As String = String.Empty
        ''' <summary>
        ''' Defaults to the time the report object is created; the runner is expected to overwrite
        ''' it.
        ''' </summary>
        Public Property StartedAt As Date = Date.Now
        Public Property FinishedAt As Date = Date.Now
        Public Property Rows As New List(Of ProjectRow)
        ''' <summary>Every warning and error of the run - shown in a yellow box.</summary>
        Public Property Messages As New List(Of String)
    End Class

    ' One line of the report list - what happened to one project.
    Private Enum ResultKind
        ''' <summary>
        ''' The numeric values of this enumeration index KindBarColors, KindTextColors,
        ''' KindBackColors and KindLegend, and the color bar lists kinds in this declaration order.
        ''' Adding or moving a member means changing all four arrays at the same position.
        ''' </summary>
        OkEplan
        OkZip
        InUse
        Failed
        NotLicensed
        Other
    End Enum

    ' The design values of the report - the single place to change the look.
    Private Const HeaderColor As String = "#007ACC"
    Private Const PageColor As String = "#F3F4F6"
    Private Const CardColor As String = "#FFFFFF"
    Private Const LineColor As String = "#E3E5E8"
    Private Const TextColor As String = "#1F2328"
    Private Const MutedColor As String = "#6B7280"
    Private Const FontFamily As String = "'Segoe UI', Arial, Helvetica, sans-serif"

    ' Stoplight and status colors in the order of the ResultKind enumeration - accessible, not red/green alone.
    Private Shared ReadOnly KindBarColors As String() = {"#3FA055", "#2BA89A", "#E8B856", "#E05252", "#9E9E9E", "#B8BCC2"}
    Private Shared ReadOnly KindTextColors As String() = {"#1E7B34", "#0F7B6C", "#8A5A00", "#B42318", "#555555", "#555555"}
    Private Shared ReadOnly KindBackColors As String() = {"#E3F4E6", "#DDF3EF", "#FCF1D9", "#FDE7E5", "#EEEEEE", "#EEEEEE"}
    Private Shared ReadOnly KindLegend As String() = {"EPLAN backup (.zw1)", "ZIP copy", "Skipped: still in use", "Failed / not found", "Not licensed", "Not finished"}

    ''' <summary>Maps the runner's state to a display kind. A ZIP backup is recognized by the written archive, not by a matching text.</summary>
    Private Shared Function GetKind(item As ProjectRow) As ResultKind
        Select Case item.State
            Case "OK"
                ' Any OK row whose archive does not end in .zip counts as an EPLAN backup,
                ' including one with an empty ArchiveFile.
                Return If(item.ArchiveFile.EndsWith(".zip", StringComparison.OrdinalIgnoreCase), ResultKind.OkZip, ResultKind.OkEplan)
            ' "Stopped" and any other unlisted state fall through to Other, so the legend counts
            ' them as "Not finished" while the badge still says "Stopped".
            Case "Skipped", "InUse"
                Return ResultKind.InUse
            Case "Failed", "NotFound"
                Return ResultKind.Failed
            Case "NotLicensed"
                Return ResultKind.NotLicensed
            Case Else
                Return ResultKind.Other
        End Select
    End Function

    ''' <summary>The short status label of one project: OK including kind, everything else as a short phrase.</summary>
    Private Shared Function GetBadgeText(item As ProjectRow, isTest As Boolean) As String
        If isTest Then Return "Test: not backed up"
        Select Case item.State
            Case "OK"
                Return If(GetKind(item) = ResultKind.OkZip, "OK - ZIP copy", "OK - EPLAN backup")
            Case "Skipped", "InUse"
                Return "Skipped - in use"
            Case "Failed"
                Return "Failed"
            Case "NotFound"
                Return "Not found"
            Case "NotLicensed"
                Return "Not licensed"
            Case "Stopped"
                Return "Stopped"
            Case Else
                Return "Not finished"
        End Select
    End Function

    Private Shared Function IsOk(item As ProjectRow) As Boolean
        Return item.State = "OK"
    End Function

    ''' <summary>The failure reason of one project - the exception text wins, otherwise the outcome text.</summary>
    Private Shared Function GetReason(item As ProjectRow) As String
        ' ErrorText must not be Nothing; the default empty string keeps Length valid.
        If item.ErrorText.Length > 0 Then Return item.ErrorText
        Return item.Detail
    End Function

    Private Shared Function Encode(text As String) As String
        ' Nothing is written as an empty string instead of failing.
        Return WebUtility.HtmlEncode(If(text, String.Empty))
    End Function

    ''' <summary>Formats a byte count size-dependently.</summary>
    Public Shared Function FormatSize(bytes As Long) As String
        If bytes < 0 Then Return String.Empty
        ' Sizes below 1 MiB are shown in KB with a floor of 1 for any data, so 300 bytes read "1 KB"
        ' and 0 bytes "0 KB". Number formatting follows the current culture.
        If bytes < 1024 * 1024 Then Return $"{If(bytes = 0, 0.0, Math.Max(1.0, bytes / 1024.0)):N0} KB"
        ' For example, 5,242,880 bytes reads "5.0 MB".
        If bytes < 1024L * 1024 * 1024 Then Return $"{bytes / 1024.0 / 1024.0:N1} MB"
        Return $"{bytes / 1024.0 / 1024 / 1024:N2} GB"
    End Function

    Private Shared Function FormatDuration(span As TimeSpan) As String
        ' Negative spans, where FinishedAt is before StartedAt, are clamped to "0 s".
        If span.TotalMinutes < 1 Then Return $"{Math.Max(0, CInt(span.TotalSeconds))} s"
        If span.TotalHours < 1 Then Return $"{CInt(Math.Floor(span.TotalMinutes))} min"
        ' Hours are floored and minutes are padded, so 2 h 5 min reads "2 h 05 min".
        Return $"{CInt(Math.Floor(span.TotalHours))} h {span.Minutes:00} min"
    End Function

    ''' <summary>A backup date as age in words - the report answers "did the backup run happen today", not "at which second".</summary>
    Private Shared Function FormatAge(moment As Date, reference As Date) As String
        ' Only calendar dates are compared, so a backup at 23:50 checked at 00:10 reads
        ' "yesterday". A backup dated after the reference reads "today".
        Dim days = CInt(Math.Floor((reference.Date - moment.Date).TotalDays))
        If days <= 0 Then Return "today"
        If days = 1 Then Return "yesterday"
        Return $"{days} days ago"
    End Function

    ''' <summary>The stoplight color of an age - up to one day old green, up to one week old orange, older or no backup red.</summary>
    Private Shared Function GetAgeColor(moment As Date, reference As Date) As String
        ' No backup at all gets the same red as a very old one.
        If moment = Nothing Then Return KindTextColors(CInt(ResultKind.Failed))
        Dim days = (reference.Date - moment.Date).TotalDays
        ' One day old still counts as green, so "yesterday" is green. Ages of 2 to 6 days are
        ' orange and 7 or more are red.
        If days <= 1 Then Return KindTextColors(CInt(ResultKind.OkEplan))
        If days < 7 Then Return KindTextColors(CInt(ResultKind.InUse))
        Return KindTextColors(CInt(ResultKind.Failed))
    End Function

    Private Shared Function GetTypeText(projectFile As String) As String
        ' The extension is lower-cased so the type label reads the same whatever case the file
        ' name uses.
        Return BackupEngine.GetProjectTypeName(projectFile) & " (" & Path.GetExtension(projectFile).ToLowerInvariant & ")"
    End Function

    ''' <summary>The headline of the report - everything OK or something needs attention, in one sentence.</summary>
    Private Shared Function GetHeadline(runReport As RunReport) As String
        Dim ok = runReport.Rows.Where(Function(item) IsOk(item)).Count
        ' Every row that is not OK counts as failed here, including skipped and not licensed
        ' projects.
        Dim failed = runReport.Rows.Count - ok
        If runReport.Rows.Count = 0 Then Return "No project was backed up"
        ' Separates run-level errors from project failures when every single row is OK.
        If failed = 0 AndAlso Not runReport.AllSucceeded Then Return $"{ok} project(s) backed up, but the run reported errors"
        If failed = 0 Then Return If(ok = 1, "The project is backed up", $"All {ok} projects are backed up")
        Return $"{ok} of {runReport.Rows.Count} projects backed up - {failed} need{If(failed = 1, "s", String.Empty)} attention"
    End Function

    ''' <summary>Sorts the rows for display: what needs attention first, then by display name.</summary>
    Private Shared Function SortRows(rows As IEnumerable(Of ProjectRow)) As List(Of ProjectRow)
        ' Kinds missing from this array would sort first because IndexOf returns -1. Rows of the
        ' same kind are ordered by display name, ignoring case.
        Dim severity As ResultKind() = {ResultKind.Failed, ResultKind.InUse, ResultKind.Other, ResultKind.NotLicensed, ResultKind.OkZip, ResultKind.OkEplan}
        Return rows.OrderBy(Function(item) Array.IndexOf(severity, GetKind(item))).ThenBy(Function(item) BackupEngine.GetDisplayName(item.ProjectFile), StringComparer.OrdinalIgnoreCase).ToList
    End Function

    ''' <summary>
    ''' Builds the plain text version of the mail - a real report, not the log spilled out: project status at a glance
    ''' ordered worst first, human-readable sizes and clear reasons. The complete log stays attached.
    ''' </summary>
    Public Shared Function BuildPlainText(runReport As RunReport) As String
        Dim text As New StringBuilder
        Dim ok = runReport.Rows.Where(Function(item) IsOk(item)).Count
        ' Headline and meta block - object first, details after.
        text.AppendLine(If(runReport.IsTest, "TEST MAIL - this is how the report after each backup run looks. Nothing was backed up.", GetHeadline(runReport)))
        text.AppendLine()
        text.AppendLine($"Computer:  {runReport.Computer} ({runReport.Account}, {runReport.Mode})")
        ' Only the start date is printed, so a run that crosses midnight shows just the finishing
        ' time of the next day.
        text.AppendLine($"Run:       {runReport.StartedAt:yyyy-MM-dd HH:mm} - {runReport.FinishedAt:HH:mm} ({FormatDuration(runReport.FinishedAt - runReport.StartedAt)})")
        text.AppendLine($"Result:    {ok} of {runReport.Rows.Count} project(s) backed up")
        text.AppendLine()
        ' The result list - problems first, each with its reason.
        For Each item In SortRows(runReport.Rows)
            ' The badge is padded to 22 characters, which is longer than any badge text, so the
            ' names line up in a fixed-width font.
            text.AppendLine($"{GetBadgeText(item, runReport.IsTest),-22} {BackupEngine.GetDisplayName(item.ProjectFile)}")
            If IsOk(item) Then
                text.AppendLine("    " & Path.GetFileName(item.ArchiveFile) & "  " & FormatSize(item.ArchiveBytes))
            ElseIf Not runReport.IsTest AndAlso GetReason(item).Length > 0 Then
                text.AppendLine("    " & GetReason(item))
            End If
            ' The plain text shows the newest backup only for projects that need attention. The
            ' HTML table shows it for every row.
            If Not IsOk(item) Then
                text.AppendLine("    Newest backup: " & If(item.NewestBackup = Nothing, "none", item.NewestBackup.ToString("yyyy-MM-dd HH:mm") & " (" & FormatAge(item.NewestBackup, runReport.FinishedAt) & ")"))
            End If
        Next
        If runReport.Messages.Count > 0 Then
            text.AppendLine()
            text.AppendLine("Warnings and errors:")
            For Each message In runReport.Messages
                text.AppendLine("  " & message)
            Next
        End If
        text.AppendLine()
        If Not runReport.IsTest Then text.AppendLine("The complete log is attached." & If(runReport.LogFile.Length > 0, " Log file on the computer: " & runReport.LogFile, String.Empty))
        text.AppendLine("Created by ZenviNor")
        Return text.ToString
    End Function

    ''' <summary>The HTML report - a complete, mail-safe HTML document with inline styles, built from the RunReport.</summary>
    Public Shared Function BuildHtml(runReport As RunReport) As String
        Dim html As New StringBuilder
        Dim ok = runReport.Rows.Where(Function(item) IsOk(item)).Count
        Dim failed = runReport.Rows.Count - ok
        ' The run level reuses ResultKind only to pick a color set. A test gets teal (OkZip), a
        ' full success with at least one row gets green (OkEplan), a run where some projects
        ' succeeded gets orange (InUse), and anything else gets red (Failed). AllSucceeded with
        ' zero rows therefore shows red, and all rows OK without AllSucceeded shows orange.
        Dim level As ResultKind = If(runReport.IsTest, ResultKind.OkZip, If(runReport.AllSucceeded AndAlso runReport.Rows.Count > 0, ResultKind.OkEplan, If(ok > 0, ResultKind.InUse, ResultKind.Failed)))
        ' One symbol per level, so the band does not rely on color alone. Every level that is not
        ' test, orange or green gets the last symbol.
        Dim mark As String = If(runReport.IsTest, "&#9993;", If(level = ResultKind.InUse, "&#9888;", If(level = ResultKind.OkEplan, "&#10004;", "&#10006;")))
        Dim headline As String = If(runReport.IsTest, "Test mail: this is how the report after each backup run looks", GetHeadline(runReport))
        ' The invariant culture keeps the weekday name in English whatever the machine's culture
        ' is.
        Dim summaryLine As String = If(runReport.IsTest, "Nothing was backed up. The projects below show their newest existing backup.", String.Format(CultureInfo.InvariantCulture, "Run {0:dddd yyyy-MM-dd} from {0:HH:mm} to {1:HH:mm} ({2}), {3}", runReport.StartedAt, runReport.FinishedAt, FormatDuration(runReport.FinishedAt - runReport.StartedAt), runReport.Mode))
        ' Document frame - inline styles only, no CSS classes.
        html.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""><meta name=""viewport"" content=""width=device-width, initial-scale=1""><title>CalnoVik</title></head>")
        html.Append($"<body style=""margin:0;padding:0;background:{PageColor};font-family:{FontFamily};color:{TextColor};"">")
        html.Append($"<table role=""presentation"" width=""100%"" cellpadding=""0"" cellspacing=""0"" border=""0"" bgcolor=""{PageColor}"" style=""background:{PageColor};""><tr><td align=""center"" style=""padding:20px 10px;"">")
        ' The width attribute serves clients that ignore CSS, and max-width lets the card shrink
        ' on narrow screens.
        html.Append($"<table role=""presentation"" width=""720"" cellpadding=""0"" cellspacing=""0"" border=""0"" style=""width:100%;max-width:720px;background:{CardColor};border:1px solid {LineColor};"">")
        ' Header band.
        html.Append($"<tr><td bgcolor=""{HeaderColor}"" style=""background:{HeaderColor};padding:16px 24px;color:#FFFFFF;"">")
        html.Append($"<div style=""font-size:20px;font-weight:bold;font-family:{FontFamily};"">CalnoVik</div>")
        html.Append($"<div style=""font-size:13px;opacity:0.9;font-family:{FontFamily};"">Backup report &middot; {Encode(runReport.Computer)} &middot; {runReport.FinishedAt:yyyy-MM-dd HH:mm}</div>")
        html.Append("</td></tr>")
        ' Headline band in the traffic light color of the run - green assured, orange needs attention, red everything broke.
        html.Append($"<tr><td bgcolor=""{KindBackColors(CInt(level))}"" style=""background:{KindBackColors(CInt(level))};border-left:6px solid {KindBarColors(CInt(level))};padding:16px 24px;"">")
        html.Append($"<div style=""font-size:20px;font-weight:bold;color:{KindTextColors(CInt(level))};font-family:{FontFamily};"">{mark}&nbsp; {Encode(headline)}</div>")
        html.Append($"<div style=""font-size:13px;color:{MutedColor};padding-top:4px;font-family:{FontFamily};"">{Encode(summaryLine)}</div>")
        html.Append("</td></tr>")
        ' At a real run: the quantity tiles - backed up projects, not backed up, written data, duration.
        If Not runReport.IsTest Then
            html.Append("<tr><td style=""padding:16px 18px 4px 18px;""><table role=""presentation"" width=""100%"" cellpadding=""0"" cellspacing=""0"" border=""0""><tr>")
            AppendTile(html, ok.ToString, "backed up", KindTextColors(CInt(ResultKind.OkEplan)))
            AppendTile(html, failed.ToString, "not backed up", If(failed = 0, MutedColor, KindTextColors(CInt(ResultKind.Failed))))
            ' Only successful rows with a known size are summed.
            AppendTile(html, FormatSize(runReport.Rows.Where(Function(item) IsOk(item) AndAlso item.ArchiveBytes > 0).Sum(Function(item) item.ArchiveBytes)), "written", TextColor)
            AppendTile(html, FormatDuration(runReport.FinishedAt - runReport.StartedAt), "duration", TextColor)
            html.Append("</tr></table></td></tr>")
        End If
        ' The color bar - the traffic light at a glance, each kind with its count.
        If runReport.Rows.Count > 0 AndAlso Not runReport.IsTest Then
            Dim shares As New List(Of KeyValuePair(Of ResultKind, Integer))
            ' Kinds with a count of zero get no segment and no legend entry.
            For Each entry In [Enum].GetValues(GetType(ResultKind))
                Dim entryKind As ResultKind = CType(entry, ResultKind)
                Dim count = runReport.Rows.Where(Function(item) GetKind(item) = entryKind).Count
                If count > 0 Then shares.Add(New KeyValuePair(Of ResultKind, Integer)(entryKind, count))
            Next
            html.Append("<tr><td style=""padding:12px 24px 4px 24px;"">")
            html.Append("<table role=""presentation"" width=""100%"" cellpadding=""0"" cellspacing=""0"" border=""0"" style=""border-collapse:collapse;""><tr>")
            For Each share In shares
                ' Each share is rounded to a whole percent with a minimum of 1, so the widths need
                ' not add up to 100. For example, three kinds with one row each give 33% + 33% +
                ' 33% = 99%.
                Dim percent As Integer = Math.Max(1, CInt(100.0 * share.Value / runReport.Rows.Count))
                ' The non-breaking space and 1px font keep the empty cell at exactly 14px high.
                html.Append($"<td width=""{percent}%"" bgcolor=""{KindBarColors(CInt(share.Key))}"" style=""background:{KindBarColors(CInt(share.Key))};height:14px;font-size:1px;line-height:14px;"">&nbsp;</td>")
            Next
            html.Append("</tr></table>")
            html.Append($"<div style=""font-size:12px;color:{MutedColor};padding-top:8px;font-family:{FontFamily};"">")
            For Each share In shares
                html.Append($"<span style=""white-space:nowrap;margin-right:16px;""><span style=""display:inline-block;width:10px;height:10px;background:{KindBarColors(CInt(share.Key))};""></span>&nbsp;{Encode(KindLegend(CInt(share.Key)))}: <b style=""color:{TextColor};"">{share.Value}</b></span> ")
            Next
            html.Append("</div></td></tr>")
        End If
        ' The project list: object first, result with reason and the right number.
        html.Append($"<tr><td style=""padding:16px 24px 8px 24px;""><div style=""font-size:15px;font-weight:bold;color:{HeaderColor};padding-bottom:8px;font-family:{FontFamily};"">Projects</div>")
        html.Append($"<table role=""presentation"" width=""100%"" cellpadding=""0"" cellspacing=""0"" border=""0"" style=""border-collapse:collapse;font-family:{FontFamily};font-size:13px;"">")
        html.Append($"<tr bgcolor=""{PageColor}"" style=""background:{PageColor};"">")
        For Each head In {"Project", "Result", "Backup / reason", "Newest backup"}
            html.Append($"<td style=""padding:8px;border-bottom:1px solid {LineColor};font-size:11px;font-weight:bold;color:{MutedColor};text-transform:uppercase;"">{head}</td>")
        Next
        html.Append("</tr>")
        If runReport.Rows.Count = 0 Then html.Append($"<tr><td colspan=""4"" style=""padding:12px 8px;color:{MutedColor};"">No projects in this run.</td></tr>")
        For Each item In SortRows(runReport.Rows)
            ' In a test every badge uses the grey Other colors, whatever the real state is.
            Dim kind As ResultKind = If(runReport.IsTest, ResultKind.Other, GetKind(item))
            html.Append("<tr>")
            html.Append($"<td valign=""top"" style=""padding:9px 8px;border-bottom:1px solid {LineColor};""><div style=""font-weight:bold;color:{TextColor};"">{Encode(BackupEngine.GetDisplayName(item.ProjectFile))}</div><div style=""font-size:11px;color:{MutedColor};"">{Encode(GetTypeText(item.ProjectFile) & " - " & Path.GetDirectoryName(item.ProjectFile))}</div></td>")
            html.Append($"<td valign=""top"" style=""padding:9px 8px;border-bottom:1px solid {LineColor};white-space:nowrap;""><span style=""display:inline-block;padding:3px 8px;background:{KindBackColors(CInt(kind))};color:{KindTextColors(CInt(kind))};font-weight:bold;font-size:12px;border:1px solid {KindBarColors(CInt(kind))};"">{Encode(GetBadgeText(item, runReport.IsTest))}</span></td>")
            If IsOk(item) Then
                html.Append($"<td valign=""top"" style=""padding:9px 8px;border-bottom:1px solid {LineColor};""><div style=""color:{TextColor};"">{Encode(Path.GetFileName(item.ArchiveFile))}</div><div style=""font-size:11px;color:{MutedColor};"">{Encode(FormatSize(item.ArchiveBytes))}</div></td>")
            Else
                ' In a test the reason column shows "-" instead of the runner's outcome.
                html.Append($"<td valign=""top"" style=""padding:9px 8px;border-bottom:1px solid {LineColor};color:{If(runReport.IsTest, MutedColor, KindTextColors(CInt(kind)))};font-size:12px;"">{Encode(If(runReport.IsTest, "-", GetReason(item)))}</td>")
            End If
            ' A project without any backup shows "none" with no exact date underneath.
            Dim age As String = If(item.NewestBackup = Nothing, "none", FormatAge(item.NewestBackup, runReport.FinishedAt))
            Dim exact As String = If(item.NewestBackup = Nothing, String.Empty, item.NewestBackup.ToString("yyyy-MM-dd HH:mm"))
            html.Append($"<td valign=""top"" style=""padding:9px 8px;border-bottom:1px solid {LineColor};white-space:nowrap;""><div style=""font-weight:bold;color:{GetAgeColor(item.NewestBackup, runReport.FinishedAt)};"">{Encode(age)}</div><div style=""font-size:11px;color:{MutedColor};"">{Encode(exact)}</div></td>")
            html.Append("</tr>")
        Next
        html.Append("</table></td></tr>")
        ' All warnings and errors of the run are shown in a yellow box.
        If runReport.Messages.Count > 0 Then
            html.Append($"<tr><td style=""padding:12px 24px 4px 24px;""><table role=""presentation"" width=""100%"" cellpadding=""0"" cellspacing=""0"" border=""0""><tr><td bgcolor=""{KindBackColors(CInt(ResultKind.InUse))}"" style=""background:{KindBackColors(CInt(ResultKind.InUse))};border-left:4px solid {KindBarColors(CInt(ResultKind.InUse))};padding:10px 14px;font-family:{FontFamily};"">")
            html.Append($"<div style=""font-weight:bold;color:{KindTextColors(CInt(ResultKind.InUse))};font-size:13px;padding-bottom:4px;"">Warnings and errors</div>")
            For Each message In runReport.Messages
                html.Append($"<div style=""font-size:12px;color:{TextColor};padding:2px 0;"">{Encode(message)}</div>")
            Next
            html.Append("</td></tr></table></td></tr>")
        End If
        ' Footer - where the run wrote, with which account and method, and where the log lies.
        html.Append($"<tr><td style=""padding:16px 24px 20px 24px;font-size:12px;color:{MutedColor};font-family:{FontFamily};border-top:1px solid {LineColor};"">")
        html.Append("<table role=""presentation"" cellpadding=""0"" cellspacing=""0"" border=""0"" style=""font-size:12px;"">")
        AppendFooterLine(html, "Destination", runReport.Destination)
        AppendFooterLine(html, "Method", runReport.MethodText)
        AppendFooterLine(html, "Account", runReport.Account)
        AppendFooterLine(html, "License", runReport.LicenseText)
        ' The log line only appears for a real run; a test mail has no log attached.
        If Not runReport.IsTest Then AppendFooterLine(html, "Log", If(runReport.LogFile.Length > 0, runReport.LogFile & " (also attached)", "attached to this mail"))
        html.Append("</table>")
        html.Append($"<div style=""padding-top:12px;color:#9AA0A6;font-size:11px;"">CalnoVik {Encode(runReport.ProgramVersion)} &middot; Created by ZenviNor</div>")
        html.Append("</td></tr>")
        html.Append("</table></td></tr></table></body></html>")
        Return html.ToString
    End Function

    Private Shared Sub AppendTile(html As StringBuilder, value As String, caption As String, valueColor As String)
        html.Append($"<td width=""25%"" align=""center"" valign=""top"" style=""padding:6px;""><table role=""presentation"" width=""100%"" cellpadding=""0"" cellspacing=""0"" border=""0""><tr><td align=""center"" bgcolor=""{PageColor}"" style=""background:{PageColor};border:1px solid {LineColor};padding:12px 4px;"">")
        html.Append($"<div style=""font-size:24px;font-weight:bold;color:{valueColor};font-family:{FontFamily};"">{Encode(value)}</div>")
        html.Append($"<div style=""font-size:12px;color:{MutedColor};font-family:{FontFamily};"">{Encode(caption)}</div>")
        html.Append("</td></tr></table></td>")
    End Sub

    Private Shared Sub AppendFooterLine(html As StringBuilder, label As String, value As String)
        ' Blank, whitespace-only or Nothing values produce no footer row at all.
        If String.IsNullOrWhiteSpace(value) Then Return
        html.Append($"<tr><td style=""padding:1px 12px 1px 0;color:{MutedColor};white-space:nowrap;"" valign=""top"">{Encode(label)}</td><td style=""padding:1px 0;color:{TextColor};"">{Encode(value)}</td></tr>")
    End Sub

    ''' <summary>The subject line - at a test always recognizably a test mail, at a real run the result is compressed into one sentence.</summary>
    Public Shared Function BuildSubject(runReport As RunReport) As String
        ' A test subject ignores the rows, so it never claims a result.
        If runReport.IsTest Then Return "[CalnoVik] Test mail - " & runReport.Computer
        Dim ok = runReport.Rows.Where(Function(item) IsOk(item)).Count
        Dim failed = runReport.Rows.Count - ok
        ' OK or ATTENTION follows AllSucceeded, not the counts, so a run-level error can read
        ' "ATTENTION ... 3 OK, 0 not backed up".
        Return $"[CalnoVik] {If(runReport.AllSucceeded, "OK", "ATTENTION")} - {runReport.Computer}: {ok} OK, {failed} not backed up"
    End Function

End Class
