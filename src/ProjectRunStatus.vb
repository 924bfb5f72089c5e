Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Life time state of one project during an unattended run. Written by the detached
''' worker process, read by the visible UI so double-click-started runs display their
''' progress too (the worker shares no memory with the UI).
''' </summary>
Public Class ProjectRunStatus
    Public Const Pending As String = "Pending"
    Public Const Checking As String = "Checking"
    Public Const InUse As String = "InUse"
    Public Const Confirming As String = "Confirming"
    Public Const BackingUp As String = "BackingUp"
    ''' <summary>
    ''' Success is stored as "OK", not as its constant name. The file is shared between processes,
    ''' so changing any of these values breaks reading files written by the other side.
    ''' </summary>
    Public Const Succeeded As String = "OK"
    Public Const Failed As String = "Failed"
    Public Const Skipped As String = "Skipped"
    Public Const NotFound As String = "NotFound"
    Public Const Stopped As String = "Stopped"
    Public Const NotLicensed As String = "NotLicensed"

    Public Property ProjectFile As String = String.Empty
    Public Property State As String = Pending
    Public Property Time As Date
    Public Property Detail As String = String.Empty

    ''' <summary>
    ''' Pending, Checking, InUse, Confirming and BackingUp are the only states that are not final.
    ''' </summary>
    Public Function IsFinal() As Boolean
        Return State = Succeeded OrElse State = Failed OrElse State = Skipped _
            OrElse State = NotFound OrElse State = Stopped OrElse State = NotLicensed
    End Function

    Public Shared Function GetStatusFile() As String
        Return Path.Combine(BackupSettings.GetDataFolder(), "ProjectStatus.ini")
    End Function

    ''' <summary>
    ''' The trailing "End=1" marks a complete file; the writer always writes the whole
    ''' file in one shot, but a reader may still catch it while it is being rewritten -
    ''' readers treat a file without the marker as not yet there.
    ''' </summary>
    Public Shared Sub SaveAll(statuses As IEnumerable(Of ProjectRunStatus))
        Dim lines As New StringBuilder()
        For Each status In statuses
            ' One status per line, fields split on "|". Newlines and "|" in Detail are replaced so
            ' they cannot break the line or shift fields. Time is written in invariant culture so
            ' a reader in any culture parses it back.
            lines.AppendLine("Project=" & status.ProjectFile & "|" & status.State & "|" & status.Time.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "|" & (If(status.Detail, String.Empty)).Replace(Environment.NewLine, " ").Replace("|", "/"))
        Next
        lines.AppendLine("End=1")

        ' Up to four attempts, 100 ms apart, with no wait after the last. If all four fail, this
        ' save is dropped without an error.
        For attempt = 0 To 3
            Try
                Directory.CreateDirectory(BackupSettings.GetDataFolder())
                ' FileMode.Create truncates the old content. FileShare.ReadWrite lets the UI keep
                ' its reader open meanwhile.
                Using fs As New FileStream(GetStatusFile(), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    Dim bytes = Encoding.UTF8.GetBytes(lines.ToString())
                    fs.Write(bytes, 0, bytes.Length)
                End Using
                Return
            Catch
                If attempt < 3 Then Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing whenever the file is missing, unreadable, or just being rewritten
    ''' (no trailing "End=1") - the caller simply keeps its previous display then.
    ''' </summary>
    Public Shared Function LoadAll() As Dictionary(Of String, ProjectRunStatus)
        Try
            If Not File.Exists(GetStatusFile()) Then
                Return Nothing
            End If
            Dim content As String
            Using fs As New FileStream(GetStatusFile(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using sr As New StreamReader(fs, Encoding.UTF8)
                    content = sr.ReadToEnd()
                End Using
            End Using
            If Not content.Contains("End=1") Then
                Return Nothing
            End If

            ' Project keys ignore case. If a project appears twice, the later line wins.
            Dim result As New Dictionary(Of String, ProjectRunStatus)(StringComparer.OrdinalIgnoreCase)
            Using reader As New StringReader(content)
                Dim line = reader.ReadLine()
                While line IsNot Nothing
                    If line.StartsWith("Project=", StringComparison.Ordinal) Then
                        Dim parts = line.Substring("Project=".Length).Split("|"c)
                        ' Lines with fewer than four fields are skipped. Anything after the fourth
                        ' field is ignored.
                        If parts.Length >= 4 Then
                            Dim parsedTime As Date
                            ' A time that does not parse leaves Time at Date.MinValue instead of
                            ' dropping the line.
                            Date.TryParseExact(parts(2), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedTime)
                            result(parts(0)) = New ProjectRunStatus() With {.ProjectFile = parts(0), .State = parts(1), .Time = parsedTime, .Detail = parts(3)}
                        End If
                    End If
                    line = reader.ReadLine()
                End While
            End Using
            Return result
        Catch
            Return Nothing
        End Try
    End Function
End Class
