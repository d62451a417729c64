' A picture message built from a bitmap file, a destination and text, which is sent at once or
' queued, and each send returns a String.
Namespace garmeLin
Public Interface IPictureSMS
    Property BitmapFile() As String
    Property Destination() As String
    Property Text() As String
    Function Send() As String
    Function SendToQueue() As String
    Function SendToQueue(ByVal Priority As QueuePriority) As String
End Interface
End Namespace
