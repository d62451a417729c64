' Six event-data interfaces, one for each queued content kind (SMS, vCard, vCalendar, WAP push,
' smart message and picture SMS), each exposing the same three read-only members: the queue key,
' the destination number and the priority. ISMS declares a matching Queue…Sending event for each
' kind.
Namespace garmeLin
Public Interface IQueueSMSSendingEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ''' <summary>
    ''' Priority is a QueuePriority, where a smaller number means a higher priority: High is 1 and
    ''' Low is 3.
    ''' </summary>
    ReadOnly Property Priority() As QueuePriority
End Interface
''' <summary>
''' Its members are the same as IQueueSMSSendingEventArgs, but the interfaces are separate,
''' unrelated types, so code that handles several kinds cannot treat them through one shared
''' interface.
''' </summary>
Public Interface IQueueVCardSendingEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property Priority() As QueuePriority
End Interface
Public Interface IQueueVCalendarSendingEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property Priority() As QueuePriority
End Interface
Public Interface IQueueWapPushSendingEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property Priority() As QueuePriority
End Interface
Public Interface IQueueSmartMessageSendingEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property Priority() As QueuePriority
End Interface
Public Interface IQueuePictureSMSSendingEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property Priority() As QueuePriority
End Interface
End Namespace
