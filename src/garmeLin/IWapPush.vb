' A WAP push message with a destination, text, URL, action level, created time and expiry. It is
' sent at once or queued, and IsLengthOK is exposed as a read-only check.
Namespace garmeLin
Public Interface IWapPush
    Property Destination() As String
    Property Text() As String
    Property URL() As String
    Property Action() As WapPushAction
    Property Created() As DateTime
    ''' <summary>
    ''' Expiry is a String while Created is a DateTime, so the two cannot be compared directly.
    ''' </summary>
    Property Expiry() As String
    Function Send() As String
    Function SendToQueue() As String
    Function SendToQueue(ByVal Priority As QueuePriority) As String
    ReadOnly Property IsLengthOK() As Boolean
End Interface
End Namespace
