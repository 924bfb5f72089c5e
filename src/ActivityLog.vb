' Sorts activity log lines into kinds and renders them as colored text. Classify strips an
' optional service tag and a timestamp, then tests keyword lists in a fixed priority order:
' section, error, success or zip, warning, detail, and finally normal. GetColor maps each kind to
' a theme color. ToRtf reuses that mapping and looks each color up in its own palette, so the \cf
' index it writes matches the color table it emits. Lines without a timestamp inherit the previous
' line's kind, so callers must classify lines in order.
Imports System.Text
Imports System.Drawing
Imports System.Text.RegularExpressions

''' <summary>
''' Classification of Activity log lines into levels. The matching
''' levels for a chosen threshold:
''' Errors only        -   Errors
''' Warnings and err.  -   Warnings and errors
''' Normal            -   OKs and files only, plus errors and warnings
''' Detailed          -   Normal, details, process steps
''' </summary>
Public NotInheritable Class ActivityLog

    ''' <summary>Marks a tray log line that originates from the service
    ''' and the scheduled task (Service.log).</summary>
    Public Const ServiceTag As String = "[service] "

    ''' <summary>Option list for the level, in increasing order.</summary>
    Public Shared ReadOnly LevelTexts As String() = {
        "Errors only",
        "Warnings and errors",
        "Normal",
        "Detailed (debug)"}

    ''' <summary>Timestamp at the start of a line (local date and time).</summary>
    Private Shared ReadOnly TimestampPattern As New Regex(
        "^\[\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\] ")

    ''' <summary>End exit code of an EPLAN process; 0 is success, anything
    ''' but 0 is a warning level hint.</summary>
    Private Shared ReadOnly FailedExitPattern As New Regex("exited with code -?[1-9]")

    ''' <summary>Technical detail texts.</summary>
    Private Shared ReadOnly DetailStarts As String() = {
        "Computer / account",
        "Settings file:",
        "Log file:",
        "EPLAN installations",
        "Service running; next run",
        "SMTP login",
        "Incomplete file removed",
        "Service command",
        "Report mail skipped",
        "Sending report mail",
        "No user has the project open",
        "Mail error details",
        "Next mail attempt"}

    ''' <summary>
    ''' Unlike DetailStarts, these parts may appear anywhere in the text. The warning test runs
    ''' first, so a line matching both a warning and a detail text is a warning.
    ''' </summary>
    Private Shared ReadOnly DetailParts As String() = {
        ": checking again in ",
        ": old backup removed",
        ": starting EPLAN backup: ",
        ": starting ZIP copy of ",
        ": No user has the project open",
        " exited with code 0 "}

    ''' <summary>Texts that indicate notes.</summary>
    Private Shared ReadOnly WarningParts As String() = {
        "WARNING",
        ": In use",
        "Still in use",
        "aborted",
        "Stop waiting at",
        "did not succeed",
        "stays pending",
        "Could not verify",
        ": no EPLAN backup - ",
        "ZIP copy stopped",
        "Service stopped",
        "Not finished",
        "skipped (no access)",
        "NOT LICENSED",
        "License expired",
        "Trial ended",
        "Free mode"}

    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Classifies a line's text based on timestamp, the [service] tag,
    ''' and keywords. Lines that only continue a code block (no timestamp)
    ''' inherit the kind of the previous line.
    ''' </summary>
    Public Shared Function Classify(line As String, previousKind As ActivityKind) As ActivityKind
        ' A null line is treated as empty. Empty text has no timestamp and no dash prefix, so it
        ' returns previousKind.
        Dim text As String = If(line, String.Empty)
        ' The tag is removed before the timestamp match because the pattern is anchored at the
        ' start of the text.
        If text.StartsWith(ServiceTag, StringComparison.Ordinal) Then
            text = text.Substring(ServiceTag.Length)
        End If
        Dim timestamp As Match = TimestampPattern.Match(text)
        If timestamp.Success Then
            text = text.Substring(timestamp.Length)
        ElseIf Not text.StartsWith("-----", StringComparison.Ordinal) Then
            Return previousKind
        End If

        ' Dividers are checked first, so a divider containing "ERROR" still counts as a section.
        If text.StartsWith("===", StringComparison.Ordinal) OrElse
           text.StartsWith("---", StringComparison.Ordinal) Then
            Return ActivityKind.Section
        End If
        ' Errors are tested before successes, so an "OK ..." line that contains "ERROR" is an
        ' error. Contains is case-sensitive.
        If text.Contains("ERROR") OrElse
           text.StartsWith("FAILED", StringComparison.Ordinal) OrElse
           text.Contains("NOT backed up") OrElse
           text.Contains("NOT all projects") OrElse
           text.Contains(" did not finish") Then
            Return ActivityKind.Error
        End If
        ' For example, "OK x.zip" and "OK x.ZIP" become Zip, while "OK x.zw1" becomes Success.
        If text.StartsWith("OK ", StringComparison.Ordinal) Then
            Return If(text.EndsWith(".zip", StringComparison.OrdinalIgnoreCase),
                ActivityKind.Zip, ActivityKind.Success)
        End If
        If text.Contains(": ZIP backup file: ") Then
            Return ActivityKind.Zip
        End If
        If text.Contains(": EPLAN backup file: ") OrElse
           text.StartsWith("RESULT: all", StringComparison.Ordinal) OrElse
           text.StartsWith("Report mail sent", StringComparison.Ordinal) OrElse
           text.StartsWith("Scheduled task run finished: all", StringComparison.Ordinal) Then
            Return ActivityKind.Success
        End If
        ' FailedExitPattern requires the first digit to be nonzero, so "code 3" and "code -1" are
        ' warnings. "code 0 " does not match here and falls through to the detail part " exited
        ' with code 0 ".
        If text.StartsWith("SKIPPED", StringComparison.Ordinal) OrElse
           FailedExitPattern.IsMatch(text) OrElse
           WarningParts.Any(Function(part) text.Contains(part)) Then
            Return ActivityKind.Warning
        End If
        ' Detail is tested after the warning and error tests, so it only applies to lines that
        ' match nothing more severe.
        If DetailStarts.Any(Function(start) text.StartsWith(start, StringComparison.Ordinal)) OrElse
           DetailParts.Any(Function(part) text.Contains(part)) Then
            Return ActivityKind.Detail
        End If
        ' Any timestamped or divider-prefixed text that matches no list ends up here.
        Return ActivityKind.Normal
    End Function

    ''' <summary>Returns the color for a given kind of activity log</summary>
    Public Shared Function GetColor(kind As ActivityKind) As Color
        ' Normal, and any kind without its own case, uses the plain text color.
        Select Case kind
            Case ActivityKind.Error
                Return ZenvinorUiTheme.ErrorColor
            Case ActivityKind.Warning
                Return ZenvinorUiTheme.WarningColor
            Case ActivityKind.Success
                Return ZenvinorUiTheme.SuccessColor
            Case ActivityKind.Zip
                Return ZenvinorUiTheme.InfoColor
            Case ActivityKind.Section
                Return ZenvinorUiTheme.AccentHoverColor
            Case ActivityKind.Detail
                Return ZenvinorUiTheme.MutedTextColor
            Case Else
                Return ZenvinorUiTheme.TextColor
        End Select
    End Function

    ''' <summary>Color and meaning of the levels for the legend.</summary>
    Public Shared Function GetLegend() As List(Of Tuple(Of Color, String, String))
        ' HighlightColor belongs to no kind; ToRtf uses it for the service tag, and this entry
        ' explains that color.
        Return New List(Of Tuple(Of Color, String, String))() From {
            Tuple.Create(ZenvinorUiTheme.ErrorColor, "Error", "Errors and failed backups (level: Errors only)"),
            Tuple.Create(ZenvinorUiTheme.WarningColor, "Warning", "Warnings, projects in use, skipped projects, EPLAN fallback to ZIP (level: Warnings and errors)"),
            Tuple.Create(ZenvinorUiTheme.SuccessColor, "OK .zw1", "EPLAN backup (.zw1) made, run result OK (level: Normal)"),
            Tuple.Create(ZenvinorUiTheme.InfoColor, "OK .zip", "ZIP copy made instead of an EPLAN backup (level: Normal)"),
            Tuple.Create(ZenvinorUiTheme.TextColor, "Info", "Normal progress messages (level: Normal)"),
            Tuple.Create(ZenvinorUiTheme.MutedTextColor, "Detail", "Details: file checks, command lines, heartbeats, cleanup (level: Detailed)"),
            Tuple.Create(ZenvinorUiTheme.HighlightColor, "[service]", "Lines from the service and the scheduled task (Service.log)")}
    End Function

    ''' <summary>Builds an RTF document with colour, timestamp and
    ''' [service] marker formatting. The timestamp and the
    ''' [service] marker appear slightly muted.</summary>
    Public Shared Function ToRtf(lines As IEnumerable(Of ActivityLogLine), fontName As String, fontSize As Single) As String
        ' RTF palette, indexes are set in the line index (1-based, 0 = auto)
        Dim rtfPalette As Color() = {
            ZenvinorUiTheme.TextColor,
            ZenvinorUiTheme.MutedTextColor,
            ZenvinorUiTheme.ErrorColor,
            ZenvinorUiTheme.WarningColor,
            ZenvinorUiTheme.SuccessColor,
            ZenvinorUiTheme.InfoColor,
            ZenvinorUiTheme.AccentHoverColor,
            ZenvinorUiTheme.HighlightColor}

        ' The color table starts with an empty entry (index 0, auto), so palette item i becomes
        ' \cf(i+1).
        Dim rtf As New StringBuilder()
        rtf.Append("{\rtf1\ansi\deff0{\fonttbl{\f0\fmodern ").Append(fontName).Append(";}}{\colortbl ;")
        For Each paletteColor As Color In rtfPalette
            rtf.AppendFormat("\red{0}\green{1}\blue{2};", paletteColor.R, paletteColor.G, paletteColor.B)
        Next
        ' \fs is measured in half-points, so a size of 9 gives \fs18. CInt rounds, so 9.25 gives
        ' 18.5, which rounds to 18.
        rtf.Append("}\f0\fs").Append(CInt(fontSize * 2.0F)).Append(" ")

        For Each line As ActivityLogLine In lines
            Dim text As String = line.Text
            ' If a kind's color were not in the palette, IndexOf would return -1 and the index
            ' would become 0, the auto color.
            Dim colorIndex As Integer = Array.IndexOf(rtfPalette, GetColor(line.Kind)) + 1
            If text.StartsWith(ServiceTag, StringComparison.Ordinal) Then
                ' Index 8 is HighlightColor and index 2 is MutedTextColor, following the palette
                ' order plus one.
                AppendRtfText(rtf, 8, ServiceTag)
                text = text.Substring(ServiceTag.Length)
            End If
            Dim timestamp As Match = TimestampPattern.Match(text)
            If timestamp.Success Then
                AppendRtfText(rtf, 2, timestamp.Value)
                text = text.Substring(timestamp.Length)
            End If
            AppendRtfText(rtf, colorIndex, text)
            ' Each log line becomes one RTF paragraph; its own line breaks were removed in
            ' AppendRtfText.
            rtf.Append("\par ")
        Next
        rtf.Append("}")
        Return rtf.ToString()
    End Function

    Private Shared Sub AppendRtfText(rtf As StringBuilder, colorIndex As Integer, text As String)
        ' The space ends the control word and is not printed.
        rtf.Append("\cf").Append(colorIndex).Append(" ")
        For Each c As Char In text
            Select Case c
                ' CR and LF are dropped so that line breaks come only from the \par written per
                ' line.
                Case ChrW(10), ChrW(13)
                    Continue For
                ' Backslash and braces are RTF syntax and must be escaped to appear literally.
                Case "\"c, "{"c, "}"c
                    rtf.Append("\").Append(c)
                Case ChrW(9)
                    rtf.Append("\tab ")
                Case Else
                    If AscW(c) < 128 Then
                        rtf.Append(c)
                    Else
                        rtf.Append("\u").Append(CShort(AscW(c) - If(AscW(c) > 32767, 65536, 0))).Append("?")
                    End If
            End Select
        Next
    End Sub

End Class
