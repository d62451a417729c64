Namespace garmeLin

''' <summary>
''' Event arguments. The engine and the queue build them positionally; callers only read them.
''' </summary>
Public Class NewMessageReceivedEventArgs
    Inherits System.EventArgs
    Implements INewMessageEventArgs
    ''' <summary>
    ''' Each property is a read-only auto-property, which VB lets this class assign only in its
    ''' constructor. Once built, the object never changes, and every handler that receives it sees
    ''' the same values.
    ''' </summary>
    Public ReadOnly Property Phone As String Implements INewMessageEventArgs.Phone
    Public ReadOnly Property TextMessage As String Implements INewMessageEventArgs.TextMessage
    Public ReadOnly Property SMSC As String Implements INewMessageEventArgs.SMSC
    ''' <summary>
    ''' TimeStamp and TimeZone come in as separate arguments and are stored side by side. This class
    ''' does not apply the zone value to the DateTime, so a reader that needs both must combine them
    ''' itself.
    ''' </summary>
    Public ReadOnly Property TimeStamp As DateTime Implements INewMessageEventArgs.TimeStamp
    ''' <summary>
    ''' TimeStampRFC is a String kept apart from TimeStamp. Each is copied from its own argument,
    ''' and nothing here checks that the two agree.
    ''' </summary>
    Public ReadOnly Property TimeStampRFC As String Implements INewMessageEventArgs.TimeStampRFC
    Public ReadOnly Property TimeZone As Integer Implements INewMessageEventArgs.TimeZone
    ''' <summary>
    ''' TotalParts, ReferenceNumber and SequenceNumber are copied unchanged. Any range they keep
    ''' comes from the code that builds this object, not from anything in this class.
    ''' </summary>
    Public ReadOnly Property TotalParts As Integer Implements INewMessageEventArgs.TotalParts
    Public ReadOnly Property ReferenceNumber As Integer Implements INewMessageEventArgs.ReferenceNumber
    Public ReadOnly Property SequenceNumber As Integer Implements INewMessageEventArgs.SequenceNumber

    ''' <summary>
    ''' Friend, so only code inside this assembly can create these arguments. The order is phone,
    ''' textMessage, smsc, the two time values, the zone, then the three part counters. The first
    ''' three are all Strings and the last four all Integers, so swapping two of them at a call site
    ''' still compiles and only shows up as wrong values in the handler.
    ''' </summary>
    Friend Sub New(ByVal phone As String, ByVal textMessage As String, ByVal smsc As String, ByVal timeStamp As Date, ByVal timeStampRFC As String, ByVal timeZone As Integer, ByVal totalParts As Integer, ByVal referenceNumber As Integer, ByVal sequenceNumber As Integer)
        ' Me. is needed on every left-hand side. VB names are case-insensitive, so each parameter
        ' hides the property of the same name. Without Me. the assignment would write to the
        ' parameter and leave the property at its default.
        Me.Phone = phone : Me.TextMessage = textMessage : Me.SMSC = smsc
        Me.TimeStamp = timeStamp : Me.TimeStampRFC = timeStampRFC : Me.TimeZone = timeZone
        Me.TotalParts = totalParts : Me.ReferenceNumber = referenceNumber : Me.SequenceNumber = sequenceNumber
    End Sub
End Class

Public Class NewDeliveryReportEventArgs
    Inherits System.EventArgs
    Implements IDeliveryReportEventArgs
    ''' <summary>
    ''' MessageReference is an Integer here, while the queue Sent arguments below carry their
    ''' MessageReference as a String. Matching a delivery report to a queued send therefore needs a
    ''' conversion.
    ''' </summary>
    Public ReadOnly Property MessageReference As Integer Implements IDeliveryReportEventArgs.MessageReference
    Public ReadOnly Property Phone As String Implements IDeliveryReportEventArgs.Phone
    ''' <summary>
    ''' Status is a plain Boolean, so this class keeps no delivery state finer than True or False.
    ''' </summary>
    Public ReadOnly Property Status As Boolean Implements IDeliveryReportEventArgs.Status
    Public ReadOnly Property DeliveryTimeStamp As DateTime Implements IDeliveryReportEventArgs.DeliveryTimeStamp
    Public ReadOnly Property DeliveryTimeZone As Integer Implements IDeliveryReportEventArgs.DeliveryTimeZone
    Public ReadOnly Property SentTimeStamp As DateTime Implements IDeliveryReportEventArgs.SentTimeStamp
    Public ReadOnly Property SentTimeZone As Integer Implements IDeliveryReportEventArgs.SentTimeZone

    ''' <summary>
    ''' The two time pairs come last, delivery first and then sent, each as a Date followed by an
    ''' Integer zone. Both pairs have the same types, so swapping them at a call site compiles
    ''' without warning.
    ''' </summary>
    Friend Sub New(ByVal messageReference As Integer, ByVal phone As String, ByVal status As Boolean, ByVal deliveryTimeStamp As Date, ByVal deliveryTimeZone As Integer, ByVal sentTimeStamp As Date, ByVal sentTimeZone As Integer)
        Me.MessageReference = messageReference : Me.Phone = phone : Me.Status = status
        Me.DeliveryTimeStamp = deliveryTimeStamp : Me.DeliveryTimeZone = deliveryTimeZone
        Me.SentTimeStamp = sentTimeStamp : Me.SentTimeZone = sentTimeZone
    End Sub
End Class

Public Class NewIncomingCallEventArgs
    Inherits System.EventArgs
    Implements IIncomingCallEventArgs
    ''' <summary>
    ''' CallerID is stored exactly as passed, including Nothing or an empty string; no formatting is
    ''' applied.
    ''' </summary>
    Public ReadOnly Property CallerID As String Implements IIncomingCallEventArgs.CallerID

    Friend Sub New(ByVal callerID As String)
        Me.CallerID = callerID
    End Sub
End Class

Public Class NewUSSDReceivedEventArgs
    Inherits System.EventArgs
    Implements INewUSSDEventArgs
    Public ReadOnly Property Message As String Implements INewUSSDEventArgs.Message
    Public ReadOnly Property Status As USSDStatus Implements INewUSSDEventArgs.Status

    ''' <summary>
    ''' status arrives as an Integer and is stored as USSDStatus. CType to an enum accepts any
    ''' Integer, so a value with no named USSDStatus member is kept as that number and raises no
    ''' exception. A Select Case over Status without Case Else simply falls through for such values.
    ''' </summary>
    Friend Sub New(ByVal message As String, ByVal status As Integer)
        Me.Message = message : Me.Status = CType(status, USSDStatus)
    End Sub
End Class

#Region "Queue"

''' <summary>
''' The six Sending classes share one shape: key, destination and priority. Each implements its own
''' interface, so handlers for different message kinds get distinct argument types.
''' </summary>
Public Class QueueSMSSendingEventArgs
    Inherits System.EventArgs
    Implements IQueueSMSSendingEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueSMSSendingEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueSMSSendingEventArgs.DestinationNumber
    ''' <summary>
    ''' Priority is already typed as QueuePriority here, so unlike the USSD status no Integer
    ''' conversion happens in the constructor.
    ''' </summary>
    Public ReadOnly Property Priority As QueuePriority Implements IQueueSMSSendingEventArgs.Priority

    ''' <summary>
    ''' queueMessageKey and destinationNumber are both Strings, so the compiler does not catch them
    ''' being passed in the wrong order.
    ''' </summary>
    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal priority As QueuePriority)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.Priority = priority
    End Sub
End Class

Public Class QueueWapPushSendingEventArgs
    Inherits System.EventArgs
    Implements IQueueWapPushSendingEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueWapPushSendingEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueWapPushSendingEventArgs.DestinationNumber
    Public ReadOnly Property Priority As QueuePriority Implements IQueueWapPushSendingEventArgs.Priority

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal priority As QueuePriority)
        ' The same three assignments as the SMS sending arguments; only the implemented interface
        ' differs.
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.Priority = priority
    End Sub
End Class

Public Class QueueVCardSendingEventArgs
    Inherits System.EventArgs
    Implements IQueueVCardSendingEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueVCardSendingEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueVCardSendingEventArgs.DestinationNumber
    Public ReadOnly Property Priority As QueuePriority Implements IQueueVCardSendingEventArgs.Priority

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal priority As QueuePriority)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.Priority = priority
    End Sub
End Class

Public Class QueueVCalendarSendingEventArgs
    Inherits System.EventArgs
    Implements IQueueVCalendarSendingEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueVCalendarSendingEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueVCalendarSendingEventArgs.DestinationNumber
    Public ReadOnly Property Priority As QueuePriority Implements IQueueVCalendarSendingEventArgs.Priority

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal priority As QueuePriority)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.Priority = priority
    End Sub
End Class

Public Class QueueSmartMessageSendingEventArgs
    Inherits System.EventArgs
    Implements IQueueSmartMessageSendingEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueSmartMessageSendingEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueSmartMessageSendingEventArgs.DestinationNumber
    Public ReadOnly Property Priority As QueuePriority Implements IQueueSmartMessageSendingEventArgs.Priority

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal priority As QueuePriority)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.Priority = priority
    End Sub
End Class

Public Class QueuePictureSMSSendingEventArgs
    Inherits System.EventArgs
    Implements IQueuePictureSMSSendingEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueuePictureSMSSendingEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueuePictureSMSSendingEventArgs.DestinationNumber
    Public ReadOnly Property Priority As QueuePriority Implements IQueuePictureSMSSendingEventArgs.Priority

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal priority As QueuePriority)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.Priority = priority
    End Sub
End Class

''' <summary>
''' The six Sent classes add the send outcome to the Sending shape: a Boolean result, a String
''' reference, a Long error code and a text description.
''' </summary>
Public Class QueueSMSSentEventArgs
    Inherits System.EventArgs
    Implements IQueueSMSSentEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueSMSSentEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueSMSSentEventArgs.DestinationNumber
    ''' <summary>
    ''' SendResult is stored independently of ErrorCode and ErrorDescription. This class does not
    ''' derive one from the other, so each value is exactly what the queue supplied.
    ''' </summary>
    Public ReadOnly Property SendResult As Boolean Implements IQueueSMSSentEventArgs.SendResult
    Public ReadOnly Property MessageReference As String Implements IQueueSMSSentEventArgs.MessageReference
    Public ReadOnly Property ErrorCode As Long Implements IQueueSMSSentEventArgs.ErrorCode
    Public ReadOnly Property ErrorDescription As String Implements IQueueSMSSentEventArgs.ErrorDescription

    ''' <summary>
    ''' The order is key, destination, result, reference, code, description. Four of the six are
    ''' Strings, so key, destination, reference and description can be swapped at a call site with
    ''' no compiler error.
    ''' </summary>
    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal sendResult As Boolean, ByVal messageReference As String, ByVal errorCode As Long, ByVal errorDescription As String)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.SendResult = sendResult
        Me.MessageReference = messageReference : Me.ErrorCode = errorCode : Me.ErrorDescription = errorDescription
    End Sub
End Class

Public Class QueueWapPushSentEventArgs
    Inherits System.EventArgs
    Implements IQueueWapPushSentEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueWapPushSentEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueWapPushSentEventArgs.DestinationNumber
    Public ReadOnly Property SendResult As Boolean Implements IQueueWapPushSentEventArgs.SendResult
    Public ReadOnly Property MessageReference As String Implements IQueueWapPushSentEventArgs.MessageReference
    Public ReadOnly Property ErrorCode As Long Implements IQueueWapPushSentEventArgs.ErrorCode
    Public ReadOnly Property ErrorDescription As String Implements IQueueWapPushSentEventArgs.ErrorDescription

    ''' <summary>
    ''' The fields and constructor order match the SMS Sent arguments, so the same call-site
    ''' ordering rule holds; only the interface differs.
    ''' </summary>
    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal sendResult As Boolean, ByVal messageReference As String, ByVal errorCode As Long, ByVal errorDescription As String)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.SendResult = sendResult
        Me.MessageReference = messageReference : Me.ErrorCode = errorCode : Me.ErrorDescription = errorDescription
    End Sub
End Class

Public Class QueueVCardSentEventArgs
    Inherits System.EventArgs
    Implements IQueueVCardSentEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueVCardSentEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueVCardSentEventArgs.DestinationNumber
    Public ReadOnly Property SendResult As Boolean Implements IQueueVCardSentEventArgs.SendResult
    Public ReadOnly Property MessageReference As String Implements IQueueVCardSentEventArgs.MessageReference
    Public ReadOnly Property ErrorCode As Long Implements IQueueVCardSentEventArgs.ErrorCode
    Public ReadOnly Property ErrorDescription As String Implements IQueueVCardSentEventArgs.ErrorDescription

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal sendResult As Boolean, ByVal messageReference As String, ByVal errorCode As Long, ByVal errorDescription As String)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.SendResult = sendResult
        Me.MessageReference = messageReference : Me.ErrorCode = errorCode : Me.ErrorDescription = errorDescription
    End Sub
End Class

Public Class QueueVCalendarSentEventArgs
    Inherits System.EventArgs
    Implements IQueueVCalendarSentEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueVCalendarSentEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueVCalendarSentEventArgs.DestinationNumber
    Public ReadOnly Property SendResult As Boolean Implements IQueueVCalendarSentEventArgs.SendResult
    Public ReadOnly Property MessageReference As String Implements IQueueVCalendarSentEventArgs.MessageReference
    Public ReadOnly Property ErrorCode As Long Implements IQueueVCalendarSentEventArgs.ErrorCode
    Public ReadOnly Property ErrorDescription As String Implements IQueueVCalendarSentEventArgs.ErrorDescription

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal sendResult As Boolean, ByVal messageReference As String, ByVal errorCode As Long, ByVal errorDescription As String)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.SendResult = sendResult
        Me.MessageReference = messageReference : Me.ErrorCode = errorCode : Me.ErrorDescription = errorDescription
    End Sub
End Class

Public Class QueueSmartMessageSentEventArgs
    Inherits System.EventArgs
    Implements IQueueSmartMessageSentEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueueSmartMessageSentEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueueSmartMessageSentEventArgs.DestinationNumber
    Public ReadOnly Property SendResult As Boolean Implements IQueueSmartMessageSentEventArgs.SendResult
    Public ReadOnly Property MessageReference As String Implements IQueueSmartMessageSentEventArgs.MessageReference
    Public ReadOnly Property ErrorCode As Long Implements IQueueSmartMessageSentEventArgs.ErrorCode
    Public ReadOnly Property ErrorDescription As String Implements IQueueSmartMessageSentEventArgs.ErrorDescription

    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal sendResult As Boolean, ByVal messageReference As String, ByVal errorCode As Long, ByVal errorDescription As String)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.SendResult = sendResult
        Me.MessageReference = messageReference : Me.ErrorCode = errorCode : Me.ErrorDescription = errorDescription
    End Sub
End Class

Public Class QueuePictureSMSSentEventArgs
    Inherits System.EventArgs
    Implements IQueuePictureSMSSentEventArgs
    Public ReadOnly Property QueueMessageKey As String Implements IQueuePictureSMSSentEventArgs.QueueMessageKey
    Public ReadOnly Property DestinationNumber As String Implements IQueuePictureSMSSentEventArgs.DestinationNumber
    Public ReadOnly Property SendResult As Boolean Implements IQueuePictureSMSSentEventArgs.SendResult
    Public ReadOnly Property MessageReference As String Implements IQueuePictureSMSSentEventArgs.MessageReference
    Public ReadOnly Property ErrorCode As Long Implements IQueuePictureSMSSentEventArgs.ErrorCode
    Public ReadOnly Property ErrorDescription As String Implements IQueuePictureSMSSentEventArgs.ErrorDescription

    ''' <summary>
    ''' Like the other Sent classes, this one keeps only what the queue passed in and does no
    ''' lookups of its own.
    ''' </summary>
    Friend Sub New(ByVal queueMessageKey As String, ByVal destinationNumber As String, ByVal sendResult As Boolean, ByVal messageReference As String, ByVal errorCode As Long, ByVal errorDescription As String)
        Me.QueueMessageKey = queueMessageKey : Me.DestinationNumber = destinationNumber : Me.SendResult = sendResult
        Me.MessageReference = messageReference : Me.ErrorCode = errorCode : Me.ErrorDescription = errorDescription
    End Sub
End Class

#End Region

End Namespace
