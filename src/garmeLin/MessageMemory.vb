' Message storage choices SM, ME, MT and BM, valued 0 to 3; ME needs brackets because Me is a
' Visual Basic keyword.
Namespace garmeLin
Public Enum MessageMemory
    SM
    [ME]
    MT
    BM
End Enum
End Namespace
