' Three signal levels numbered from 1: SignalLow is 1 and SignalHigh is 3, and no member has the
' value zero.
Namespace garmeLin
Public Enum WapPushAction
    SignalLow = 1
    SignalMedium = 2
    SignalHigh = 3
End Enum
End Namespace
