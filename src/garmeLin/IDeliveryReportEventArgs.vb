' A read-only view of one delivery report: a message reference, the phone number and a Boolean
' status, plus delivery and sent times that each carry their own time-zone integer.
Namespace garmeLin
Public Interface IDeliveryReportEventArgs
    ReadOnly Property MessageReference() As Integer
    ReadOnly Property Phone() As String
    ReadOnly Property Status() As Boolean
    ReadOnly Property DeliveryTimeStamp() As DateTime
    ReadOnly Property DeliveryTimeZone() As Integer
    ReadOnly Property SentTimeStamp() As DateTime
    ReadOnly Property SentTimeZone() As Integer
End Interface
End Namespace
