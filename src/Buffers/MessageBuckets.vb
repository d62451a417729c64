Namespace Buffers
Friend Class MessageBuckets
    Friend Prefix As String
    Friend Suffix As String
    Friend Inbox As Collection
    Friend Outbox As Collection
    Friend DeliveryReports As Collection
    Friend UssdSessions As Collection
    Friend IncomingCalls As Collection
    Friend Contacts As Collection
    Friend Templates As Collection

    ''' <summary>
    ''' All collections start empty and Prefix and Suffix start as empty strings, so no member is
    ''' Nothing after construction.
    ''' </summary>
    Friend Sub New()
        Prefix = ""
        Suffix = String.Empty
        Inbox = New Collection
        Outbox = New Collection
        DeliveryReports = New Collection
        UssdSessions = New Collection
        IncomingCalls = New Collection
        Contacts = New Collection
        Templates = New Collection

    End Sub
End Class
End Namespace
