''' <summary>Job 13: the license state, refused activation, the machine ID and removing the license.</summary>
Public Class LicenseTests
    <Fact>
    Public Sub AFreshTrialAllowsServiceAndTaskAndAMadeUpKeyIsRefused()
        NewDataFolder()
        Dim license As LicenseInfo = LicenseService.GetLicense(True)
        Assert.Equal(LicenseState.Trial, license.State)
        Assert.True(license.AllowsUnattended)
        ' A trial allows 5 projects. The Free mode checked in the next test allows 3.
        Assert.Equal(5, license.MaxProjects)
        Assert.StartsWith("Trial, ", license.Describe())

        Dim problem As String = String.Empty
        ' A made-up key in the same two-part, dot-separated form is refused. Problem gets a
        ' reason, and no license file is written for it.
        Assert.False(LicenseService.Activate("eyJQcm9kdWN0IjoiQXV0byBCYWNrdXAifQ.c2lnbmF0dXJl", problem))
        Assert.Contains("not accepted", problem)
        Assert.False(File.Exists(LicenseService.GetLicenseFile()))
        ' A key of only whitespace is refused with its own message. That message replaces the one
        ' left in problem by the previous call.
        Assert.False(LicenseService.Activate("  ", problem))
        Assert.Equal("The license key is empty.", problem)

        Dim machineId As String = LicenseService.GetMachineId()
        ' The ID is 64 lowercase hex characters. A second call must give the same value.
        Assert.Matches("^[0-9a-f]{64}$", machineId)
        Assert.Equal(machineId, LicenseService.GetMachineId())
    End Sub

    <Fact>
    Public Sub RemovingTheLicenseLeadsToFreeModeAndABlockedLicenseStays()
        Dim data As String = NewDataFolder()
        ' The first lookup starts the trial for this data folder. Unregister then removes it, so
        ' the next lookup finds the trial used.
        LicenseService.GetLicense(True)
        LicenseService.Unregister()
        ' The trial of this computer has been used, so no new trial starts.
        Dim license As LicenseInfo = LicenseService.GetLicense(True)
        Assert.Equal(LicenseState.Expired, license.State)
        Assert.False(license.AllowsUnattended)
        Assert.Equal("Trial ended: Free mode (3 projects, 2 EPLAN versions)", license.Describe())
        ' RequireUnattended throws rather than returning a flag, so unattended work stops in Free
        ' mode.
        Assert.Throws(Of InvalidOperationException)(Sub() LicenseService.RequireUnattended())

        ' A license file removed by hand, not through the dialog, blocks instead of falling back.
        Dim blocked As String = NewDataFolder()
        ' Only license.receipt is written, with neither the license file nor the removal flag.
        ' This is the "removed by hand" case.
        Directory.CreateDirectory(LicenseService.GetLicenseFolder())
        File.WriteAllText(Path.Combine(LicenseService.GetLicenseFolder(), "license.receipt"), "key")
        license = LicenseService.GetLicense(True)
        Assert.Equal(LicenseState.Blocked, license.State)
        ' A blocked license allows zero projects, below the 3 of Free mode.
        Assert.Equal(0, license.MaxProjects)
        Assert.StartsWith("NOT LICENSED", license.Describe())
        ' Unregister throws while blocked, so Free mode cannot be reached from this state.
        Assert.Throws(Of InvalidOperationException)(Sub() LicenseService.Unregister())
        ' An installed key that cannot be verified blocks too, with the reason.
        File.WriteAllText(LicenseService.GetLicenseFile(), "key")
        ' With the unverifiable text now in the license file itself, the license stays blocked and
        ' Problem carries the verification reason.
        Assert.Contains("not accepted", LicenseService.GetLicense(True).Problem)
    End Sub

    <Fact>
    Public Sub ALicenseWorksThroughItsGracePeriodOnly()
        ' ExpiresAt is 2 days back and GraceDays is 7, so 2 ≤ 7 keeps it in grace. Unattended runs
        ' still work, and Describe reports the expiry.
        Dim inGrace As New LicenseInfo() With {.State = LicenseState.Licensed, .ExpiresAt = DateTime.UtcNow.AddDays(-2), .GraceDays = 7, .MaxProjects = 50, .MaxEplanVersions = 5}
        Assert.True(inGrace.InGrace)
        Assert.True(inGrace.AllowsUnattended)
        Assert.Contains("License expired", inGrace.Describe())
        ' 8 days back exceeds the 7 grace days, so InGrace and AllowsUnattended are both false.
        Dim over As New LicenseInfo() With {.State = LicenseState.Licensed, .ExpiresAt = DateTime.UtcNow.AddDays(-8), .GraceDays = 7}
        Assert.False(over.InGrace)
        Assert.False(over.AllowsUnattended)
        ' A licensed state with no expiry given allows unattended runs. An expired state does not.
        Assert.True(New LicenseInfo() With {.State = LicenseState.Licensed}.AllowsUnattended)
        Assert.False(New LicenseInfo() With {.State = LicenseState.Expired}.AllowsUnattended)
        Assert.StartsWith("Trial ended", New LicenseInfo() With {.State = LicenseState.Expired}.Describe())
    End Sub
End Class
