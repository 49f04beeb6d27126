''' <summary>
''' Numbers log levels: LocalLogOnly 0, Information 1, Warning 2, SystemError 3.
''' </summary>
Public Enum intServerEventLogLevel
    LocalLogOnly
    Information
    Warning
    SystemError
End Enum
