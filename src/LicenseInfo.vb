''' <summary>The states LicenseService can report.</summary>
Public Enum LicenseState
    Free
    Trial
    Licensed
    Expired
    Blocked
End Enum

''' <summary>The license or trial state of this computer, as LicenseService fills it in.</summary>
Public Class LicenseInfo
    Public Property State As LicenseState = LicenseState.Free
    Public Property LicenseId As String = String.Empty
    Public Property Product As String = String.Empty
    Public Property Username As String = String.Empty
    Public Property Company As String = String.Empty
    Public Property MachineId As String = String.Empty
    Public Property LifecycleStatus As String = String.Empty
    Public Property Problem As String = String.Empty
    ''' <summary>UTC.</summary>
    Public Property IssuedAt As Nullable(Of DateTime)
    ''' <summary>UTC; no value means a permanent license.</summary>
    Public Property ExpiresAt As Nullable(Of DateTime)
    Public Property GraceDays As Integer
    Public Property MaxProjects As Integer
    Public Property MaxEplanVersions As Integer
    Public Property TrialDaysLeft As Integer

    ''' <summary>A license whose expiry has passed, but less than GraceDays ago: it keeps working until the grace period ends.</summary>
    Public ReadOnly Property InGrace As Boolean
        Get
            Return State = LicenseState.Licensed AndAlso ExpiresAt.HasValue AndAlso ExpiresAt.Value < DateTime.UtcNow AndAlso
                DateTime.UtcNow < ExpiresAt.Value.AddDays(GraceDays)
        End Get
    End Property

    ''' <summary>Service and scheduled task need a license (grace included) or an active trial.</summary>
    Public ReadOnly Property AllowsUnattended As Boolean
        Get
            Return State = LicenseState.Trial OrElse
                (State = LicenseState.Licensed AndAlso (Not ExpiresAt.HasValue OrElse ExpiresAt.Value > DateTime.UtcNow OrElse InGrace))
        End Get
    End Property

    ''' <summary>One line naming the state and its limits.</summary>
    Public Function Describe() As String
        Dim limits As String = String.Format(" ({0} projects, {1} EPLAN versions)", MaxProjects, MaxEplanVersions)
        Select Case State
            Case LicenseState.Trial
                Return "Trial, " & TrialDaysLeft.ToString() & " day(s) left" & limits
            Case LicenseState.Licensed
                Dim holder As String = String.Join(", ", {Username, Company}.Where(Function(part) part.Length > 0))
                Dim expiry As String =
                    If(Not ExpiresAt.HasValue, "permanent",
                    If(InGrace, "License expired " & ExpiresAt.Value.ToLocalTime().ToString("yyyy-MM-dd") & ", grace period until " & ExpiresAt.Value.AddDays(GraceDays).ToLocalTime().ToString("yyyy-MM-dd"),
                    If(ExpiresAt.Value > DateTime.UtcNow, "valid until " & ExpiresAt.Value.ToLocalTime().ToString("yyyy-MM-dd"),
                       "License expired " & ExpiresAt.Value.ToLocalTime().ToString("yyyy-MM-dd"))))
                Return "Licensed" & If(holder.Length > 0, " to " & holder, String.Empty) & ", " & expiry & limits
            Case LicenseState.Expired
                Return "Trial ended: Free mode" & limits
            Case LicenseState.Blocked
                Return "NOT LICENSED: the license is blocked" & limits
            Case Else
                Return "Free mode" & limits
        End Select
    End Function
End Class
