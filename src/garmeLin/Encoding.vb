' Three text encodings for messages, with implicit values 0, 1 and 2 in declared order.
Namespace garmeLin
Public Enum Encoding
    GSM_Default_7Bit
    ANSI_8Bit
    Unicode_16Bit
End Enum
End Namespace
