''' <summary>How the scheduled backups are started; the values are the indexes of the 'Run as' combo box.</summary>
Public Enum RunModeKind
    Service
    Task
    Window
End Enum

''' <summary>The account a service or scheduled task runs as; the values are the indexes of the 'Account' combo box.</summary>
Public Enum TaskAccountKind
    CurrentUser
    LocalSystem
    SpecificUser
End Enum

''' <summary>The backup method, in the order of SettingsForm.MethodTexts.</summary>
Public Enum BackupMethodKind
    EplanThenZip
    EplanOnly
    ZipOnly
End Enum

''' <summary>Which EPLAN makes the backup: per project ("Per project") or one fixed EPLAN.exe ("Fixed:").</summary>
Public Enum EplanSelectionKind
    Automatic
    Fixed
End Enum

''' <summary>The kind of an activity log line, which decides its colour and level.</summary>
Public Enum ActivityKind
    Normal
    [Error]
    Warning
    Success
    Zip
    Section
    Detail
End Enum

''' <summary>The activity log level, in the order of ActivityLog.LevelTexts; a line shows when its level is at or below the chosen one.</summary>
Public Enum ActivityLevel
    Errors
    Warnings
    Normal
    Detailed
End Enum
