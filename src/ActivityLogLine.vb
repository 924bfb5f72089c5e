''' <summary>One line in the Activity log with its kind.</summary>
Public Class ActivityLogLine
    Public Property Text As String = String.Empty
    Public Property Kind As ActivityKind = ActivityKind.Normal

    ''' <summary>
    ''' The filter level is derived from Kind alone. Success, Zip, Section and Normal all map to the
    ''' Normal level.
    ''' </summary>
    Public ReadOnly Property Level As ActivityLevel
        Get
            Select Case Kind
                Case ActivityKind.Error
                    Return ActivityLevel.Errors
                Case ActivityKind.Warning
                    Return ActivityLevel.Warnings
                Case ActivityKind.Detail
                    Return ActivityLevel.Detailed
                Case Else
                    Return ActivityLevel.Normal
            End Select
        End Get
    End Property
End Class
