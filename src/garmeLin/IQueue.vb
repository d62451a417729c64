' Queue control: an Enabled switch, a Clear call that returns Boolean, and a read-only Count.
Namespace garmeLin
Public Interface IQueue
    Property Enabled() As Boolean
    Function Clear() As Boolean
    ReadOnly Property Count() As Integer
End Interface
End Namespace
