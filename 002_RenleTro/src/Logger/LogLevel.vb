Namespace Logger
''' <summary>
''' The type of level of logs. Used to display information in the log file.
''' </summary>
Public Enum LogLevel
    ''' <summary>
    ''' Default. Bare minimum.
    ''' </summary>
    None
    Critical
    ''' <summary>
    ''' Brackets let the reserved word Error serve as a name.
    ''' </summary>
    [Error]
    Warning
    Information
    Configuration
    ''' <summary>
    ''' Diagnostic detail, the most verbose level.
    ''' </summary>
    Debug
End Enum
End Namespace
