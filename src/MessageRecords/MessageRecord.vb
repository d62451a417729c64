Namespace MessageRecords
''' <summary>
''' Friend, so only this assembly can create or read these records.
''' </summary>
Friend Class MessageRecord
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
End Class
End Namespace
