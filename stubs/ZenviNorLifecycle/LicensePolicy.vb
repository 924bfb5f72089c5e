' Stand-in for ZenviNor's ZenviNorLifecycle library: the licence check. There is no licence
' issuer for this installation, so every key and every signed status is refused with the reason.
Imports System.IO

''' <summary>What a verified licence grants; the stand-in never hands one out.</summary>
Public Class LicenseEntitlements
    Public Property LicenseId As String = String.Empty
    Public Property Product As String = String.Empty
    Public Property Username As String = String.Empty
    Public Property Company As String = String.Empty
    Public Property MachineId As String = String.Empty
    Public Property IssuedAt As Nullable(Of DateTime)
    Public Property ExpiresAt As Nullable(Of DateTime)
    Public Property GraceDays As Integer
    Public Property MaxProjects As Integer
    Public Property MaxEplanVersions As Integer
    Public Property Status As String = String.Empty
End Class

Public NotInheritable Class LicensePolicy
    Private Const Refusal As String = "the license was not accepted: no ZenviNor license issuer is configured for this installation, so no key or signed status can be verified here."

    Private Sub New()
    End Sub

    ''' <summary>Always refuses: throws with the reason.</summary>
    Public Shared Function Validate(key As String, product As String, version As String, machineId As String, licenseFolder As String, installed As Boolean, options As Object) As LicenseEntitlements
        Throw New InvalidOperationException(Refusal)
    End Function

    ''' <summary>Always refuses: throws with the reason.</summary>
    Public Shared Sub CheckUpdateRights(entitlements As LicenseEntitlements, update As Dictionary(Of String, Object))
        Throw New InvalidOperationException(Refusal)
    End Sub

    ''' <summary>Lets the user choose a signed status file and reports that it is not accepted.</summary>
    Public Shared Sub ShowStatusImport(owner As IWin32Window, licenseFile As String, product As String, version As String, machineId As String)
        Using dialog As New OpenFileDialog() With {.Title = "Signed license status", .Filter = "All files (*.*)|*.*"}
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return
            Try
                Validate(File.ReadAllText(dialog.FileName).Trim(), product, version, machineId, Path.GetDirectoryName(licenseFile), True, Nothing)
            Catch ex As Exception
                MessageBox.Show(owner, "The status file was not imported: " & ex.Message, product, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Public Shared Sub ShowOnlineStatus(owner As IWin32Window, licenseFile As String, product As String, version As String, machineId As String)
        MessageBox.Show(owner, "No license host is configured for this installation, so the online status cannot be refreshed.", product, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
