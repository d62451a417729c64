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

    Friend Sub New(ByVal Index As Integer, ByVal Length As Integer, ByVal Phone As String, ByVal Text As String, ByVal TimeStamp As DateTime, ByVal Smsc As String, _
                   ByVal TimeZone As Integer, ByVal Sender As String, ByVal TotalParts As Integer, ByVal ReferenceNumber As Integer, ByVal SequenceNumber As Integer)
        Me.Index = Index : Me.Length = Length : Me.Phone = Phone : Me.Text = Text : Me.TimeStamp = TimeStamp : Me.Smsc = Smsc
        Me.TimeZone = TimeZone : Me.Sender = Sender : Me.TotalParts = TotalParts : Me.ReferenceNumber = ReferenceNumber : Me.SequenceNumber = SequenceNumber
    End Sub
End Class
End Namespace
