' Event data for an incoming call, which exposes only the caller ID string.
Namespace garmeLin
Public Interface IIncomingCallEventArgs
    ReadOnly Property CallerID() As String
End Interface
End Namespace
