' Logging levels, with implicit values 0 to 2, from no log to logging both errors and events.
Namespace garmeLin
Public Enum LogType
    NoLog
    ErrorLog
    ErrorEventLog
End Enum
End Namespace
