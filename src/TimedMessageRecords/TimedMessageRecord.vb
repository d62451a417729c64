Namespace TimedMessageRecords
Friend Class TimedMessageRecord
    Friend Index As Integer
    Friend Length As Integer
    Friend Phone As String
    Friend Text As String
    Friend TimeStamp As DateTime
    Friend Smsc As String
    Friend TimeZone As Integer
    Friend Sender As String
    Friend TotalParts As Integer
    Friend ReferenceNumber As Integer
    Friend SequenceNumber As Integer
    ''' <summary>
    ''' This is the only field beyond MessageRecord's, and the two classes share no base type.
    ''' </summary>
    Friend ReceivedTimeStamp As DateTime
End Class
End Namespace
