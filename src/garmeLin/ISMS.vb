' The central modem contract. It configures a serial link (port, line settings and timeouts),
' connects and disconnects, reads device and network details, and sends SMS, smart messages, USSD
' and raw AT commands, either directly or through a priority queue. Factory functions return the
' helper objects for WAP push, vCard, vCalendar, picture SMS, licensing, the queue and the inbox.
' Events report incoming messages, calls, USSD replies and delivery reports, and mark when each
' queued item starts sending and when it has been sent. Besides return values, ErrorCode,
' ErrorDescription and IsError expose the error state.
Namespace garmeLin
Public Interface ISMS
    Function WapPush() As WapPush
    Function vCard() As vCard
    Function vCalendar() As vCalendar
    Function PictureSMS() As PictureSMS
    Function License() As License
    Function Queue() As Queue
    Function inbox() As Inbox
    ''' <summary>
    ''' inbox is overloaded: with no argument it returns the whole Inbox, and with an index it
    ''' returns a single Message.
    ''' </summary>
    Function inbox(ByVal Index As Integer) As Message
    ReadOnly Property About() As String
    Property Port() As String
    ''' <summary>
    ''' The line settings use this namespace's enums. For example, BaudRate.BaudRate_9600 carries
    ''' the integer 9600, while StopBits.OnePointFive carries 3, not 1.5.
    ''' </summary>
    Property BaudRate() As BaudRate
    Property Parity() As Parity
    Property DataBits() As DataBits
    Property StopBits() As StopBits
    Property FlowControl() As FlowControl
    ''' <summary>
    ''' Timeout is a Long, while ReadIntervalTimeout, ThreadLockTimeout and ModemCommandDelay are
    ''' Integers, so moving a value between them may need a conversion.
    ''' </summary>
    Property Timeout() As Long
    Property ReadIntervalTimeout() As Integer
    Property ThreadLockTimeout() As Integer
    Property ModemCommandDelay() As Integer
    Function Connect() As Boolean
    Function Disconnect() As Boolean
    ReadOnly Property IsConnected() As Boolean
    ''' <summary>
    ''' MessageMemory chooses among SM, ME, MT and BM, which have implicit values 0 to 3.
    ''' </summary>
    Property MessageMemory() As MessageMemory
    ReadOnly Property Manufacturer() As String
    ReadOnly Property Model() As String
    ReadOnly Property IMEI() As String
    ReadOnly Property IMSI() As String
    ReadOnly Property Revision() As String
    ReadOnly Property SignalStrength() As Integer
    ReadOnly Property SignalStrengthDB() As Integer
    Property SMSC() As String
    ReadOnly Property Network() As String
    Property Validity() As String
    ''' <summary>
    ''' LongMessage chooses among Truncate, SimpleSplit, FormattedSplit and Concatenate.
    ''' </summary>
    Property LongMessage() As LongMessage
    Property DisableCheckPIN() As Boolean
    ''' <summary>
    ''' PIN is write-only, so a PIN cannot be read back through this interface once it is set.
    ''' </summary>
    WriteOnly Property PIN() As String
    Property DelayAfterPIN() As Integer
    Property SendDelay() As Integer
    Property SendRetry() As Integer
    Property Encoding() As Encoding
    Function CancelUSSDSession() As Boolean
    Function SendUSSD(ByVal USSD_Command As String) As Boolean
    ''' <summary>
    ''' The send functions return a String, while Connect, Disconnect and the USSD calls return
    ''' Boolean.
    ''' </summary>
    Function SendSMS(ByVal DestinationNumber As String, ByVal TextMessage As String) As String
    Function SendSMS(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal AlertMessage As Boolean) As String
    Function SendSmartMessage(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer) As String
    Function SendSmartMessage(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal SourcePort As Integer) As String
    Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer) As String
    Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal SourcePort As Integer) As String
    ''' <summary>
    ''' This overload and the one above differ only in the type of the fourth argument. A plain
    ''' Integer such as 5000 binds to SourcePort by exact match, while QueuePriority.Low binds here,
    ''' because an exact enum match beats the widening to Integer.
    ''' </summary>
    Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal Priority As QueuePriority) As String
    Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal SourcePort As Integer, ByVal Priority As QueuePriority) As String
    Function SendSMSToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String) As String
    Function SendSMSToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal Priority As QueuePriority) As String
    ''' <summary>
    ''' Here Priority comes before AlertMessage, whereas SendSMS takes AlertMessage as its third
    ''' argument.
    ''' </summary>
    Function SendSMSToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal Priority As QueuePriority, ByVal AlertMessage As Boolean) As String
    ReadOnly Property BatteryLevel() As Integer
    ReadOnly Property OwnNumber() As String
    Property DebugMode() As Boolean
    Property LogType() As LogType
    Property LogFolderPath() As String
    ReadOnly Property LogSize() As Long
    Function ClearLog() As Boolean
    Function ClearLog(ByVal KeepLinesInLog As Integer) As Boolean
    Function IsError() As Boolean
    ''' <summary>
    ''' The IsError overloads add an optional message-box flag and then a title for that box.
    ''' </summary>
    Function IsError(ByVal ShowMsgBox As Boolean) As Boolean
    Function IsError(ByVal ShowMsgBox As Boolean, ByVal MsgBoxTitle As String) As Boolean
    ReadOnly Property ErrorCode() As Long
    ReadOnly Property ErrorDescription() As String
    Property ModemInitString() As String
    Function Command(ByVal ATCommand As String) As String
    Property DeliveryReport() As Boolean
    Property NewMessageIndication() As Boolean
    Property NewUSSDIndication() As Boolean
    Property NewMessageConcatenate() As Boolean
    Property AutoDeleteNewMessage() As Boolean
    Property IncomingCallIndication() As Boolean
    Property ReconnectOnSendError() As Boolean
    ''' <summary>
    ''' The event handler delegate types are nested in SMS, so any implementer must use those exact
    ''' types.
    ''' </summary>
    Event NewMessageReceived As SMS.NewMessageReceivedEventHandler
    Event NewDeliveryReport As SMS.NewDeliveryReportEventHandler
    Event NewIncomingCall As SMS.NewIncomingCallEventHandler
    Event NewUSSDReceived As SMS.NewUSSDReceivedEventhandler
    ''' <summary>
    ''' Each queued content kind has one Sent event and one Sending event, which makes twelve queue
    ''' events across the six kinds.
    ''' </summary>
    Event QueueSMSSent As SMS.QueueSMSSentEventHandler
    Event QueueWapPushSent As SMS.QueueWapPushSentEventHandler
    Event QueueVCardSent As SMS.QueueVCardSentEventHandler
    Event QueueVCalendarSent As SMS.QueueVCalendarSentEventHandler
    Event QueueSmartMessageSent As SMS.QueueSmartMessageSentEventHandler
    Event QueuePictureSMSSent As SMS.QueuePictureSMSSentEventHandler
    Event QueueSMSSending As SMS.QueueSMSSendingEventHandler
    Event QueueWapPushSending As SMS.QueueWapPushSendingEventHandler
    Event QueueVCardSending As SMS.QueueVCardSendingEventHandler
    Event QueueVCalendarSending As SMS.QueueVCalendarSendingEventHandler
    Event QueueSmartMessageSending As SMS.QueueSmartMessageSendingEventHandler
    Event QueuePictureSMSSending As SMS.QueuePictureSMSSendingEventHandler
End Interface
End Namespace
