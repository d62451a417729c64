Namespace TimedMessageRecords
''' <summary>
''' Carries the same eleven values as MessageRecord plus a time of receipt that is set on
''' construction.
''' </summary>
Friend Class TimedMessageRecord
    Friend Index As Integer
    Friend Length As Integer
    Friend Phone As String
    Friend Text As String
    Friend TimeStamp As DateTime
    Friend TimeStampRFC As String
    Friend TimeZone As Integer
    Friend Smsc As String
    Friend ReferenceNumber As Integer
    Friend TotalParts As Integer
    Friend SequenceNumber As Integer
    ''' <summary>
    ''' This is the only field beyond MessageRecord's, and the two classes share no base type.
    ''' </summary>
    Friend ReceivedTimeStamp As DateTime

    ''' <summary>
    ''' The signature matches MessageRecord's constructor, so callers cannot supply the receipt
    ''' time.
    ''' </summary>
    Friend Sub New(ByVal Index As Integer, ByVal Length As Integer, ByVal Phone As String, ByVal Text As String, ByVal TimeStamp As DateTime, ByVal TimeStampRFC As String, _
                   ByVal TimeZone As Integer, ByVal Smsc As String, ByVal ReferenceNumber As Integer, ByVal TotalParts As Integer, ByVal SequenceNumber As Integer)
        ' Me. is required because the parameters shadow the same-named fields.
        Me.Index = Index : Me.Length = Length : Me.Phone = Phone : Me.Text = Text : Me.TimeStamp = TimeStamp : Me.TimeStampRFC = TimeStampRFC
        Me.TimeZone = TimeZone : Me.Smsc = Smsc : Me.ReferenceNumber = ReferenceNumber : Me.TotalParts = TotalParts : Me.SequenceNumber = SequenceNumber
        ' Taken from the local clock when the object is built, not from the TimeStamp argument; as
        ' a Friend field it can still be overwritten later.
        ReceivedTimeStamp = DateTime.Now
    End Sub
End Class
End Namespace
