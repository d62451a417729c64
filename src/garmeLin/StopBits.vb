' OnePointFive is encoded as 3, so each value is an identifier rather than a stop-bit count.
Namespace garmeLin
Public Enum StopBits
    One = 1
    Two = 2
    OnePointFive = 3
End Enum
End Namespace
