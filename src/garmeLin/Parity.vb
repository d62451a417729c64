' Serial parity modes, with implicit values from None at 0 to Space at 4.
Namespace garmeLin
Public Enum Parity
    None
    Odd
    Even
    Mark
    Space
End Enum
End Namespace
