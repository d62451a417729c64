' Event data for a received message, giving its phone, text, SMSC and timestamps, plus three
' integers for the total part count, the reference number and the sequence number.
Namespace garmeLin
Public Interface INewMessageEventArgs
    ReadOnly Property Phone() As String
    ReadOnly Property TextMessage() As String
    ReadOnly Property SMSC() As String
    ReadOnly Property TimeStamp() As DateTime
    ReadOnly Property TimeStampRFC() As String
    ReadOnly Property TimeZone() As Integer
    ReadOnly Property TotalParts() As Integer
    ReadOnly Property ReferenceNumber() As Integer
    ReadOnly Property SequenceNumber() As Integer
End Interface
End Namespace
