Option Infer Off
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization

''' <summary>
'''     Per-project backup scheduling engine: resolves the effective settings for
'''     each project and gives every project its own schedule, run retry state
'''     and deadline on its own settings.
''' </summary>
Public NotInheritable Class ProjectScheduler
    Private Sub New()
    End Sub

    ''' <summary>
    '''     The effective settings for one project: its per-project schedule override
    '''     when it has one, otherwise the shared daily settings.
    ''' </summary>
    Public Shared Function EffectiveSettings(settings As BackupSettings, projectFile As String) As BackupSettings
        ' Paths are compared in full form and ignoring case, so a relative or differently cased
        ' entry still finds its override.
        Dim schedule As ProjectSchedule = settings.ProjectSchedules.FirstOrDefault(Function(item) String.Equals(Path.GetFullPath(item.ProjectFile), Path.GetFullPath(projectFile), StringComparison.OrdinalIgnoreCase))
        If schedule IsNot Nothing Then
            Return schedule.ToSettings()
        End If
        Return settings
    End Function

    ''' <summary>
    '''     A schedule is kept when it names a project file and its timing is valid,
    '''     so a saved settings file always loads again.
    ''' </summary>
    Public Shared Function IsUseful(schedule As ProjectSchedule) As Boolean
        Return Not String.IsNullOrWhiteSpace(schedule.ProjectFile) AndAlso ProjectSchedule.Validate(schedule.ToSettings()).Length = 0
    End Function

    ''' <summary>
    '''     The persisted per-project run states. Empty when none were saved, for
    '''     example before the first scheduled run.
    ''' </summary>
    Public Shared Function LoadState() As List(Of ProjectScheduleState)
        Dim stateFile As String = Path.Combine(BackupSettings.GetDataFolder(), "ProjectScheduleState.xml")
        If Not File.Exists(stateFile) Then
            Return New List(Of ProjectScheduleState)()
        End If
        ' Delete sharing lets a save replace or remove the file while it is still open here.
        Using stream As New FileStream(stateFile, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete)
            Dim serializer As New XmlSerializer(GetType(List(Of ProjectScheduleState)))
            Return DirectCast(serializer.Deserialize(stream), List(Of ProjectScheduleState))
        End Using
    End Function

    Public Shared Sub SaveState(states As List(Of ProjectScheduleState))
        Directory.CreateDirectory(BackupSettings.GetDataFolder())

        Dim stateFile As String = Path.Combine(BackupSettings.GetDataFolder(), "ProjectScheduleState.xml")
        ' A fresh name on every save, opened with CreateNew, means two saves never write into the
        ' same temporary file.
        Dim tempFile As String = stateFile & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using stream As New FileStream(tempFile, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Dim serializer As New XmlSerializer(GetType(List(Of ProjectScheduleState)))
                serializer.Serialize(stream, states)
            End Using

            ' File.Replace needs an existing target, so the first save moves the file into place
            ' instead. Either way readers see the old or the new file, never a half-written one.
            If File.Exists(stateFile) Then
                File.Replace(tempFile, stateFile, Nothing)
            Else
                File.Move(tempFile, stateFile)
            End If
        Finally
            ' The temporary file only remains when serializing, replacing or moving failed, so it
            ' is removed here.
            If File.Exists(tempFile) Then
                File.Delete(tempFile)
            End If
        End Try
    End Sub

    ''' <summary>
    '''     The run plan of every project. A project whose schedule changed since its
    '''     saved state starts a fresh state; a project in retry keeps its saved slot
    '''     and attempt deadline.
    ''' </summary>
    Public Shared Function GetPlans(settings As BackupSettings, states As List(Of ProjectScheduleState), now As DateTime) As Dictionary(Of String, RunPlan)
        Dim plans As New Dictionary(Of String, RunPlan)(StringComparer.OrdinalIgnoreCase)
        ' Paths are made full before Distinct, so the same project listed twice is planned once.
        For Each projectFile As String In settings.Projects.Select(Function(path) System.IO.Path.GetFullPath(path)).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim projectSettings As BackupSettings = EffectiveSettings(settings, projectFile)
            Dim problem As String = ProjectSchedule.Validate(projectSettings)
            ' One invalid project stops planning for all projects, not just itself.
            If problem.Length > 0 Then
                Throw New InvalidDataException(projectFile & ": " & problem)
            End If
            Dim signature As String = ProjectSchedule.FromSettings(projectFile, projectSettings).ToSetting()

            ' A saved state counts only when its signature matches the current schedule. After a
            ' schedule change no state is found and planning starts fresh.
            Dim state As ProjectScheduleState = states.FirstOrDefault(Function(item) String.Equals(item.ProjectFile, projectFile, StringComparison.OrdinalIgnoreCase) AndAlso item.Signature = signature)
            Dim plan As RunPlan
            ' An unfinished state is a retry: the saved slot, next attempt and deadline are kept
            ' as they are.
            If state IsNot Nothing AndAlso Not state.Completed Then
                plan = New RunPlan() With {.WindowStart = state.Slot, .RunDay = state.Slot.Date, .RunAt = state.NextAttempt, .Deadline = state.Deadline}
            Else
                ' A completed state resumes after its slot. A project with its own schedule and no
                ' state has never run under it, so MinValue. Other projects fall back to the
                ' shared schedule's last run start.
                Dim lastStart As DateTime = If(state IsNot Nothing, state.Slot, If(settings.ProjectSchedules.Any(Function(item) String.Equals(Path.GetFullPath(item.ProjectFile), projectFile, StringComparison.OrdinalIgnoreCase)), DateTime.MinValue, ScheduleState.LoadLastRunStart()))
                plan = RunPlan.GetNext(projectSettings, lastStart, now)
            End If
            ' Projects for which RunPlan.GetNext gives Nothing are left out of the result.
            If plan IsNot Nothing Then
                plans(projectFile) = plan
            End If
        Next
        Return plans
    End Function

    ''' <summary>
    '''     The earliest planned run over all projects, or Nothing when no project can
    '''     be scheduled.
    ''' </summary>
    Public Shared Function GetNext(settings As BackupSettings, now As DateTime) As RunPlan
        Return GetPlans(settings, LoadState(), now).Values.OrderBy(Function(plan) plan.RunAt).FirstOrDefault()
    End Function

    ''' <summary>
    '''     Records that a project run is starting: the project's running, retrying or
    '''     completed state of an earlier slot is replaced by the new one, while
    '''     unrelated projects keep theirs.
    ''' </summary>
    Public Shared Function Claim(settings As BackupSettings, states As List(Of ProjectScheduleState), projectFile As String, plan As RunPlan, now As DateTime) As ProjectScheduleState
        ' Every state of this project is dropped, whatever its signature, so only one state per
        ' project remains.
        states.RemoveAll(Function(item) String.Equals(item.ProjectFile, projectFile, StringComparison.OrdinalIgnoreCase))
        ' The next attempt is now plus the retry interval, capped at the deadline. For example,
        ' now 01:00, interval 30 and deadline 01:20 give 01:20.
        Dim state As New ProjectScheduleState() With {.ProjectFile = projectFile, .Signature = ProjectSchedule.FromSettings(projectFile, EffectiveSettings(settings, projectFile)).ToSetting(), .Slot = plan.WindowStart, .Deadline = plan.Deadline, .NextAttempt = If(now.AddMinutes(settings.RetryIntervalMinutes) < plan.Deadline, now.AddMinutes(settings.RetryIntervalMinutes), plan.Deadline)}
        states.Add(state)
        Return state
    End Function
End Class
