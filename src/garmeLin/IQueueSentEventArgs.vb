' Six result interfaces for queued sends, one for each content kind, each giving the queue key,
' the destination, a Boolean result, a message reference as a String, and a Long error code with
' its description. The member sets match, but the order differs: the vCard, vCalendar and WAP push
' interfaces list MessageReference first.
Namespace garmeLin
Public Interface IQueueSMSSentEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property SendResult() As Boolean
    ''' <summary>
    ''' MessageReference is a String here, while IDeliveryReportEventArgs exposes it as an Integer,
    ''' so matching a queued result to a delivery report needs a conversion.
    ''' </summary>
    ReadOnly Property MessageReference() As String
    ''' <summary>
    ''' ErrorCode is a Long, the same type as ISMS.ErrorCode, so codes from direct sends and queued
    ''' sends compare without conversion.
    ''' </summary>
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
End Interface
''' <summary>
''' It has the same members as IQueueSMSSentEventArgs in a different order, and as a separate
''' interface it shares no common base type with the others.
''' </summary>
Public Interface IQueueVCardSentEventArgs
    ReadOnly Property MessageReference() As String
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property SendResult() As Boolean
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
End Interface
Public Interface IQueueVCalendarSentEventArgs
    ReadOnly Property MessageReference() As String
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property SendResult() As Boolean
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
End Interface
Public Interface IQueueWapPushSentEventArgs
    ReadOnly Property MessageReference() As String
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property SendResult() As Boolean
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
End Interface
Public Interface IQueueSmartMessageSentEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property SendResult() As Boolean
    ReadOnly Property MessageReference() As String
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
End Interface
Public Interface IQueuePictureSMSSentEventArgs
    ReadOnly Property QueueMessageKey() As String
    ReadOnly Property DestinationNumber() As String
    ReadOnly Property SendResult() As Boolean
    ReadOnly Property MessageReference() As String
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
End Interface
End Namespace
