Namespace Buffers
Friend Class MessageBuckets
    Friend ReceivedText As String
    Friend PendingUssdReply As String
    Friend MessageIndications As Collection
    Friend ReceivedPdus As Collection
    Friend DeliveryReportPdus As Collection
    Friend StoredReportIndications As Collection
    Friend IncomingCalls As Collection
    Friend DecodedReports As Collection
    Friend UssdReplies As Collection

    ''' <summary>
    ''' All collections start empty and ReceivedText and PendingUssdReply start as empty strings, so no member is
    ''' Nothing after construction.
    ''' </summary>
    Friend Sub New()
        ReceivedText = ""
        PendingUssdReply = String.Empty
        MessageIndications = New Collection
        ReceivedPdus = New Collection
        DeliveryReportPdus = New Collection
        StoredReportIndications = New Collection
        IncomingCalls = New Collection
        DecodedReports = New Collection
        UssdReplies = New Collection

    End Sub
End Class
End Namespace
