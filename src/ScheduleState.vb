Imports System.Globalization
Imports System.IO

''' <summary>The state of the shared schedule, kept in State.ini in the data folder.</summary>
Public NotInheritable Class ScheduleState
    Private Sub New()
    End Sub

    ''' <summary>The start of the shared schedule's last run; MinValue when the file or its value is missing or unreadable.</summary>
    Public Shared Function LoadLastRunStart() As Date
        Try
            For Each line As String In File.ReadAllLines(BackupSettings.GetStateFile())
                Dim parsed As Date
                If line.StartsWith("LastRunStart=", StringComparison.OrdinalIgnoreCase) AndAlso
                   Date.TryParseExact(line.Substring("LastRunStart=".Length).Trim(), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
                    Return parsed
                End If
            Next
        Catch
        End Try
        Return Date.MinValue
    End Function
End Class
