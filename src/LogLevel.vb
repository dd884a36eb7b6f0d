' Integer-backed levels, -1 through 2, passed with each LogEntry call.
Imports System.io

Public Enum LogLevel As Integer
    BaseLevelLog = -1
    LowLevelLog = 0
    MediumLevelLog = 1
    HighLevelLog = 2
End Enum
