' Data bits per serial character, where each member's value is the count itself, from 4 to 8.
Namespace garmeLin
Public Enum DataBits
    Four = 4
    Five = 5
    Six = 6
    Seven = 7
    Eight = 8
End Enum
End Namespace
