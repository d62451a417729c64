' A readable message store, where Refresh loads the messages and returns Boolean, and
' Message(Index) fetches one entry, with Count, HasMessages and IsEmpty reporting its size.
Namespace garmeLin
Public Interface IInbox
    Function Message(ByVal Index As Integer) As Message
    Property Concatenate() As Boolean
    ''' <summary>
    ''' The Refresh overloads add, in turn, a MessageType filter and a CleanUpMemory flag, and each
    ''' overload returns Boolean.
    ''' </summary>
    Function Refresh() As Boolean
    Function Refresh(ByVal ReadMessageType As garmeLin.MessageType) As Boolean
    Function Refresh(ByVal ReadMessageType As garmeLin.MessageType, ByVal CleanUpMemory As Boolean) As Boolean
    ReadOnly Property HasMessages() As Boolean
    ReadOnly Property IsEmpty() As Boolean
    ReadOnly Property Count() As Integer
    Function Clear() As Boolean
End Interface
End Namespace
