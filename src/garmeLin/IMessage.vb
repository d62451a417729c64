' A read-only view of one stored message, with its index, phone, text, timestamps, time zone and
' SMSC, and a Delete call that returns Boolean.
Namespace garmeLin
Public Interface IMessage
    ReadOnly Property Index() As Integer
    ReadOnly Property Phone() As String
    ReadOnly Property Text() As String
    ReadOnly Property TimeStamp() As DateTime
    ReadOnly Property TimeStampRFC() As String
    ReadOnly Property TimeZone() As Integer
    ReadOnly Property SMSC() As String
    Function Delete() As Boolean
End Interface
End Namespace
