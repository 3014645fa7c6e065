''' <summary>WriteLog levels: a line is written when its level is at most the session's logging level.</summary>
Public Enum LogLevel
    Warn = 1
    Info = 2
    Verbose = 3
    Debug = 4
End Enum
