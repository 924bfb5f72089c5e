Partial Class ProjectSearchDialog

    Private ReadOnly m_DriveList As New CheckedListBox()
    Private ReadOnly m_ResultList As New CheckedListBox()
    Private ReadOnly m_ProgressLabel As Label
    Private ReadOnly m_SelectionLabel As Label
    Private ReadOnly m_PrimaryButton As Button
    Private ReadOnly m_StopButton As Button
    Private ReadOnly m_SelectAllButton As Button
    Private ReadOnly m_SelectNoneButton As Button

    Private ReadOnly m_Timer As New System.Windows.Forms.Timer() With {.Interval = 250}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            m_Timer.Dispose()
            If m_Cancel IsNot Nothing Then m_Cancel.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
