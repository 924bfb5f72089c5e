Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' State of the current or last backup run. Written by whichever process runs (service, task,
''' window, /runnow) and read by the settings window every second, so it lives in a file of the
''' data folder. Like ProjectRunStatus, the file ends with "End=1" when it is complete.
''' </summary>
Public Class RunProgress
    Private Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss"

    Public Property Running As Boolean
    Public Property Mode As String = String.Empty
    Public Property ProcessId As Integer
    Public Property StartedAt As Date
    Public Property Deadline As Date
    Public Property LogFile As String = String.Empty
    Public Property Total As Integer
    Public Property Done As Integer
    Public Property Succeeded As Integer
    Public Property NotBackedUp As Integer
    Public Property CurrentProject As String = String.Empty
    Public Property Phase As String = String.Empty
    Public Property PhaseStartedAt As Date
    Public Property SubDone As Integer
    Public Property SubTotal As Integer
    Public Property NextCheckAt As Date
    Public Property FinishedAt As Date
    Public Property Result As String = String.Empty
    Public Property UpdatedAt As Date

    Public Shared Function GetProgressFile() As String
        Return Path.Combine(BackupSettings.GetDataFolder(), "RunProgress.ini")
    End Function

    ''' <summary>
    ''' Writes the whole file. A busy file is tried again up to <paramref name="retries"/> more
    ''' times, 100 ms apart; after that this save is dropped without an error.
    ''' </summary>
    Public Sub Save(retries As Integer)
        Dim time As Func(Of Date, String) = Function(value) value.ToString(TimeFormat, CultureInfo.InvariantCulture)
        Dim line As Func(Of String, String) = Function(value) If(value, String.Empty).Replace(vbCr, " ").Replace(vbLf, " ")
        Dim text As New StringBuilder()
        text.AppendLine("Running=" & If(Running, "1", "0")).AppendLine("Mode=" & line(Mode)).AppendLine("ProcessId=" & ProcessId.ToString())
        text.AppendLine("StartedAt=" & time(StartedAt)).AppendLine("Deadline=" & time(Deadline)).AppendLine("LogFile=" & line(LogFile))
        text.AppendLine("Total=" & Total.ToString()).AppendLine("Done=" & Done.ToString()).AppendLine("Succeeded=" & Succeeded.ToString())
        text.AppendLine("NotBackedUp=" & NotBackedUp.ToString()).AppendLine("CurrentProject=" & line(CurrentProject)).AppendLine("Phase=" & line(Phase))
        text.AppendLine("PhaseStartedAt=" & time(PhaseStartedAt)).AppendLine("SubDone=" & SubDone.ToString()).AppendLine("SubTotal=" & SubTotal.ToString())
        text.AppendLine("NextCheckAt=" & time(NextCheckAt)).AppendLine("FinishedAt=" & time(FinishedAt)).AppendLine("Result=" & line(Result))
        text.AppendLine("UpdatedAt=" & time(UpdatedAt))
        text.AppendLine("End=1")
        For attempt As Integer = 0 To retries
            Try
                Directory.CreateDirectory(BackupSettings.GetDataFolder())
                Using stream As New FileStream(GetProgressFile(), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(text.ToString())
                    stream.Write(bytes, 0, bytes.Length)
                End Using
                Return
            Catch
                If attempt < retries Then Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>Nothing when the file is missing, unreadable or not complete.</summary>
    Public Shared Function Load() As RunProgress
        Try
            Dim content As String
            Using stream As New FileStream(GetProgressFile(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete),
                  reader As New StreamReader(stream, Encoding.UTF8)
                content = reader.ReadToEnd()
            End Using
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In content.Split(New String() {Environment.NewLine, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim splitAt As Integer = line.IndexOf("="c)
                If splitAt > 0 Then values(line.Substring(0, splitAt)) = line.Substring(splitAt + 1).TrimEnd(ControlChars.Cr)
            Next
            If Not values.ContainsKey("End") Then Return Nothing
            Dim number As Func(Of String, Integer) = Function(key) Integer.Parse(values(key), CultureInfo.InvariantCulture)
            Dim time As Func(Of String, Date) = Function(key) Date.ParseExact(values(key), TimeFormat, CultureInfo.InvariantCulture)
            Return New RunProgress() With {
                .Running = values("Running") = "1", .Mode = values("Mode"), .ProcessId = number("ProcessId"),
                .StartedAt = time("StartedAt"), .Deadline = time("Deadline"), .LogFile = values("LogFile"),
                .Total = number("Total"), .Done = number("Done"), .Succeeded = number("Succeeded"), .NotBackedUp = number("NotBackedUp"),
                .CurrentProject = values("CurrentProject"), .Phase = values("Phase"), .PhaseStartedAt = time("PhaseStartedAt"),
                .SubDone = number("SubDone"), .SubTotal = number("SubTotal"), .NextCheckAt = time("NextCheckAt"),
                .FinishedAt = time("FinishedAt"), .Result = values("Result"), .UpdatedAt = time("UpdatedAt")}
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>A progress that still says Running although its process no longer runs.</summary>
    Public Function IsInterrupted() As Boolean
        If Not Running Then Return False
        Try
            Return Process.GetProcessById(ProcessId).HasExited
        Catch
            Return True
        End Try
    End Function

    ''' <summary>0 to 1: the finished projects plus the part of the current one, over the total.</summary>
    Public Function GetFraction() As Double
        If Total <= 0 Then Return 0.0
        Dim current As Double = If(SubTotal > 0, CDbl(SubDone) / SubTotal, 0.0)
        Return Math.Max(0.0, Math.Min(1.0, (Done + current) / Total))
    End Function
End Class
