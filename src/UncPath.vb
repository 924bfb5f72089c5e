Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
'''   Helpers to translate Windows network-drive letters (V: etc.) into real
'''   UNC paths, so that a path also works in a session that does not see
'''   the drive mapping.
''' </summary>
Public NotInheritable Class UncPath

	<DllImport("mpr.dll", EntryPoint:="WNetGetConnection", CharSet:=CharSet.Unicode)>
	Private Shared Function WNetGetConnection(ByVal localName As String, ByVal remoteName As StringBuilder, ByRef length As Integer) As Integer
	End Function

	Private Sub New()
	End Sub

	''' <summary>
	'''   Translates a path <c>X:rest\of\path</c> on a mapped drive to
	'''   <c>\\server\share\rest\of\path</c>. Returns the original string
	'''   unchanged for local paths (<c>C:\Eplan\...</c>), relative paths and
	'''   empty input -- only actually mapped drives are translated.
	'''
	'''   Errors from <c>WNetGetConnection</c> (drive not mapped, network
	'''   unreachable) are swallowed and the original string is returned.
	''' </summary>
	Public Shared Function FromMappedDrive(ByVal path As String) As String
		Try
			' Only a drive letter followed by ':' goes on to the lookup. UNC, relative and empty
			' paths come back unchanged.
			If String.IsNullOrEmpty(path) OrElse path.Length < 2 OrElse path(1) <> ":"c Then
				Return path
			End If
			' Buffer of 512 characters for the UNC name.
			Dim sb As New StringBuilder(512)
			' The length goes in as the buffer size, and the API may change it.
			Dim remoteNameLength As Integer = sb.Capacity
			' Only the drive part "X:" is looked up. The rest of the path is appended afterwards.
			Dim rc As Integer = WNetGetConnection(path.Substring(0, 2), sb, remoteNameLength)
			If rc = 0 Then
				' The trailing backslash is trimmed to avoid a doubled one, and one is added where the
				' rest has none. For example, "\\server\share\" with "V:\data\a.elk" or "V:data\a.elk"
				' gives "\\server\share\data\a.elk".
				Return sb.ToString().TrimEnd("\"c) & If(path.Length > 2 AndAlso path(2) <> "\"c AndAlso path(2) <> "/"c, "\", String.Empty) & path.Substring(2)
			End If
		Catch
			' Robust: any drive-letter lookup issue must not crash the backup.
		End Try
		' A non-zero code, which covers local drives, unmapped letters and errors, falls through
		' to the original path.
		Return path
	End Function

End Class
