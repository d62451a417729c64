' Serial handshaking choices: none, hardware RTS/CTS or software Xon/Xoff, valued 0 to 2.
Namespace garmeLin
Public Enum FlowControl
    None
    RTS_CTS
    Xon_Xoff
End Enum
End Namespace
