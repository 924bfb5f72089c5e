Imports System.Globalization
Imports System.IO

''' <summary>
''' One planned run: the slot it belongs to, when it starts and until when it waits for users.
''' </summary>
Public Class RunPlan
    ' Slots are searched this many days ahead of the first day that can hold one.
    Private Const SearchDays As Integer = 8

    ''' <summary>Start of the plan's own slot.</summary>
    Public Property WindowStart As Date
    Public Property RunDay As Date
    Public Property RunAt As Date
    Public Property Deadline As Date

    Public Function Describe() As String
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Return "on " & RunAt.ToString("ddd yyyy-MM-dd", culture) & " at " & RunAt.ToString("HH:mm", culture) &
            " and waits for users until " & Deadline.ToString("ddd HH:mm", culture)
    End Function

    ''' <summary>
    ''' The first moment after <paramref name="from"/> at the stop time of day. A stop time equal
    ''' to the time of day of <paramref name="from"/> gives 24 hours.
    ''' </summary>
    Public Shared Function ComputeDeadline(stopWaitingAt As String, from As Date) As Date
        Dim stopAt As TimeSpan
        If Not BackupSettings.TryParseTime(stopWaitingAt, stopAt) Then
            Throw New InvalidDataException("Stop waiting at must be HH:mm: " & stopWaitingAt)
        End If
        Dim deadline As Date = from.Date.Add(stopAt)
        If deadline <= from Then deadline = deadline.AddDays(1)
        Return deadline
    End Function

    ''' <summary>
    ''' The earliest slot later than <paramref name="lastStart"/> whose deadline is later than
    ''' <paramref name="now"/>. A window opens on each run day at the start time and closes at the
    ''' stop time; with RepeatMinutes a slot starts every interval within the window and waits
    ''' until the next slot or the close. A slot under way is due at once; slots that ended are
    ''' not replayed. Nothing when the times do not parse or no slot lies in the search days.
    ''' </summary>
    Public Shared Function GetNext(settings As BackupSettings, lastStart As Date, now As Date) As RunPlan
        Dim startAt As TimeSpan
        Dim stopAt As TimeSpan
        If Not BackupSettings.TryParseTime(settings.StartTime, startAt) OrElse
           Not BackupSettings.TryParseTime(settings.StopWaitingAt, stopAt) Then Return Nothing

        Dim runDays As List(Of DayOfWeek) = settings.GetRunDays()
        Dim firstDay As Date = settings.GetFirstRunDay()
        Dim fromDay As Date = If(firstDay > now.Date, firstDay, now.Date)
        ' The window of the day before may still be open after midnight.
        Dim day As Date = If(firstDay > now.Date.AddDays(-1), firstDay, now.Date.AddDays(-1))
        While day <= fromDay.AddDays(SearchDays)
            If runDays.Contains(day.DayOfWeek) Then
                Dim windowStart As Date = day.Add(startAt)
                Dim close As Date = ComputeDeadline(settings.StopWaitingAt, windowStart)
                Dim slot As Date = windowStart
                While slot < close
                    Dim nextSlot As Date = If(settings.RepeatMinutes > 0, slot.AddMinutes(settings.RepeatMinutes), close)
                    Dim deadline As Date = If(nextSlot < close, nextSlot, close)
                    If slot > lastStart AndAlso deadline > now Then
                        Return New RunPlan() With {.WindowStart = slot, .RunDay = slot.Date, .RunAt = slot, .Deadline = deadline}
                    End If
                    slot = nextSlot
                End While
            End If
            day = day.AddDays(1)
        End While
        Return Nothing
    End Function
End Class
