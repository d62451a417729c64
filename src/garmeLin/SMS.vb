#Region "Inherits directives"
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Resources2
Imports SerialDevice
Imports Diagnostics2
Imports MessageQueue


#End Region

Namespace garmeLin

''' <summary>
''' Represents the communication control object and provides all functionalities to send and receive SMS messages,
''' session basic data, errors and events
''' </summary>
''' <remarks>SMS Library .net</remarks>

Public Class SMS
    Implements ISMS, IDisposable

#Region "Events"

    ''' <summary>
    ''' Adds or removes the NewMessageReceived event handler
    ''' </summary>

    Public Event NewMessageReceived As NewMessageReceivedEventHandler Implements ISMS.NewMessageReceived

    ''' <summary>
    ''' Adds or removes the NewDeliveryReport event handler
    ''' </summary>

    Public Event NewDeliveryReport As NewDeliveryReportEventHandler Implements ISMS.NewDeliveryReport

    ''' <summary>
    ''' Adds or removes the NewIncomingCall event handler
    ''' </summary>

    Public Event NewIncomingCall As NewIncomingCallEventHandler Implements ISMS.NewIncomingCall

    ''' <summary>
    ''' Adds or removes the NewUSSDReceived event handler
    ''' </summary>
    Public Event NewUSSDReceived As NewUSSDReceivedEventhandler Implements ISMS.NewUSSDReceived

    ''' <summary>
    ''' Adds or removes the QueueSMSSent event handler
    ''' </summary>
    Public Event QueueSMSSent As QueueSMSSentEventHandler Implements ISMS.QueueSMSSent

    ''' <summary>
    ''' Adds or removes the QueueWapPushSent event handler
    ''' </summary>
    Public Event QueueWapPushSent As QueueWapPushSentEventHandler Implements ISMS.QueueWapPushSent

    ''' <summary>
    ''' Adds or removes the QueueVCardSent event handler
    ''' </summary>
    Public Event QueueVCardSent As QueueVCardSentEventHandler Implements ISMS.QueueVCardSent

    ''' <summary>
    ''' Adds or removes the QueueVCalendarSent event handler
    ''' </summary>
    Public Event QueueVCalendarSent As QueueVCalendarSentEventHandler Implements ISMS.QueueVCalendarSent

    ''' <summary>
    ''' Adds or removes the QueueSmartMessageSent event handler
    ''' </summary>
    Public Event QueueSmartMessageSent As QueueSmartMessageSentEventHandler Implements ISMS.QueueSmartMessageSent

    ''' <summary>
    ''' Adds or removes the QueuePictureSMSSent event handler
    ''' </summary>
    Public Event QueuePictureSMSSent As QueuePictureSMSSentEventHandler Implements ISMS.QueuePictureSMSSent

    ''' <summary>
    ''' Adds or removes the QueueSMSSending event handler
    ''' </summary>

    Public Event QueueSMSSending As QueueSMSSendingEventHandler Implements ISMS.QueueSMSSending

    ''' <summary>
    ''' Adds or removes the QueueWapPushSending event handler
    ''' </summary>

    Public Event QueueWapPushSending As QueueWapPushSendingEventHandler Implements ISMS.QueueWapPushSending

    ''' <summary>
    ''' Adds or removes the QueueVCardSending event handler
    ''' </summary>

    Public Event QueueVCardSending As QueueVCardSendingEventHandler Implements ISMS.QueueVCardSending

    ''' <summary>
    ''' Adds or removes the QueueVCalendarSending event handler
    ''' </summary>

    Public Event QueueVCalendarSending As QueueVCalendarSendingEventHandler Implements ISMS.QueueVCalendarSending

    ''' <summary>
    ''' Adds or removes the QueueSmartMessageSending event handler
    ''' </summary>

    Public Event QueueSmartMessageSending As QueueSmartMessageSendingEventHandler Implements ISMS.QueueSmartMessageSending

    ''' <summary>
    ''' Adds or removes the QueuePictureSMSSending event handler
    ''' </summary>

    Public Event QueuePictureSMSSending As QueuePictureSMSSendingEventHandler Implements ISMS.QueuePictureSMSSending

#End Region

    ''' <summary>
    ''' Engine.objComm is the serial port. Port settings are written to it directly, while modem
    ''' commands go through the pool callbacks.
    ''' </summary>
    Friend WithEvents Engine As SerialModem

    Friend WithEvents objQueue As garmeLin.Queue

    Friend _licenseInfo As License
    Friend _logWriter As FileLogWriter

    Friend _wapPushFeature As WapPush
    Friend _vCardFeature As vCard
    Friend _vCalendarFeature As vCalendar
    Friend _simStore As MessageQueueAdapter
    Friend _pictureSmsFeature As PictureSMS
    Friend _inbox As Inbox

#Region "Constructors"


    ''' <summary>
    ''' Initializes a new instance of the SMS class object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Sub New()

        MyBase.New()
        Create()

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the SMS class object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Sub New(ByVal License_Company As String, ByVal License_Type As String, ByVal License_Key As String)

        MyBase.New()
        Create()

        ' Create has already made a License and assigned it to Engine.License. The values set
        ' below therefore reach the same object the engine holds.
        If _licenseInfo Is Nothing Then _licenseInfo = New License(Me)
        Me._licenseInfo.Company = License_Company
        Me._licenseInfo.LicenseType = License_Type
        Me._licenseInfo.Key = License_Key

    End Sub

#End Region

    Private Sub Create()

        Me.Engine = New SerialModem
        Me.objQueue = New Queue(Me)

        Me._logWriter = New FileLogWriter(Me)
        Me._licenseInfo = New License(Me)
        Me._wapPushFeature = New WapPush(Me)
        Me._vCardFeature = New vCard(Me)
        Me._vCalendarFeature = New vCalendar(Me)
        Me._simStore = New MessageQueueAdapter(Me)
        Me._inbox = New Inbox(Me)

        ' Logger, License and SimStore must be assigned before the HashText calls below,
        ' because HashText writes its failures through Engine.Logger.
        Engine.Logger = _logWriter
        Engine.License = _licenseInfo
        Engine.SimStore = _simStore

        ' Five hashed values are built from StringTable entries, Engine.ModeSeed and
        ' XorWithRandomKey. In this class only their equality with BaseTag matters. BaseTag equal
        ' to BlockedAddress or DisabledStatus refuses queueing, smart messages and
        ' NewUSSDIndication. BaseTag equal to LastTag makes smart messages carry extra text.
        Engine.LastTag = HashText(Engine.XorWithRandomKey(StringTable.GetString(125608)) & Engine.ModeSeed & Engine.XorWithRandomKey(StringTable.GetString(125614)))
        Engine.DisabledStatus = HashText(Engine.XorWithRandomKey(StringTable.GetString(125620)) & Engine.ModeSeed & Engine.XorWithRandomKey(StringTable.GetString(125626)))
        Engine.AlternateUssdChannel = HashText(Engine.XorWithRandomKey(StringTable.GetString(125632)) & Engine.ModeSeed & Engine.XorWithRandomKey(StringTable.GetString(125638)))
        Engine.UssdChannel = HashText(Engine.XorWithRandomKey(StringTable.GetString(125644)) & Engine.ModeSeed & Engine.XorWithRandomKey(StringTable.GetString(125650)))
        Engine.BlockedAddress = HashText(Engine.XorWithRandomKey(StringTable.GetString(125656)) & Engine.ModeSeed & Engine.XorWithRandomKey(StringTable.GetString(125662)))

        ' BaseTag now equals LastTag. This class never assigns it again.
        Engine.BaseTag = Engine.LastTag

        ' Logging starts at level 0, with the folder taken from Engine._assemblyFolder.
        _logWriter.SetLevel(garmeLin.LogType.NoLog)
        _logWriter.SetFilePath(Engine._assemblyFolder)

        ' Engine and queue events are relayed through the On... handlers, so subscribers receive
        ' this SMS object as sender.
        AddHandler Engine.MessageReceived, AddressOf OnNewMessageReceived
        AddHandler Engine.DeliveryReportReceived, AddressOf OnNewDeliveryReport
        AddHandler Engine.IncomingCall, AddressOf OnNewIncomingCall
        AddHandler Engine.UssdReceived, AddressOf OnNewUssdReceived

        AddHandler objQueue.QueuedSmsSent, AddressOf OnQueueSmsSent
        AddHandler objQueue.QueuedWapPushSent, AddressOf OnQueueWapPushSent
        AddHandler objQueue.QueuedVCardSent, AddressOf OnQueueVCardSent
        AddHandler objQueue.QueuedVCalendarSent, AddressOf OnQueueVCalendarSent

        AddHandler objQueue.QueuedSmartMessageSent, AddressOf OnQueueSmartMessageSent
        AddHandler objQueue.QueuedPictureSmsSent, AddressOf OnQueuePictureSmsSent

        AddHandler objQueue.QueuedSmsSending, AddressOf OnQueueSmsSending
        AddHandler objQueue.QueuedWapPushSending, AddressOf OnQueueWapPushSending
        AddHandler objQueue.QueuedVCardSending, AddressOf OnQueueVCardSending
        AddHandler objQueue.QueuedVCalendarSending, AddressOf OnQueueVCalendarSending

        AddHandler objQueue.QueuedSmartMessageSending, AddressOf OnQueueSmartMessageSending
        AddHandler objQueue.QueuedPictureSmsSending, AddressOf OnQueuePictureSmsSending

        ' Every request waits on this signal, and each callback sets it again when done. This Set
        ' lets the first request through.
        Engine.ResponseSignal.Set()

    End Sub


    ''' <summary>
    ''' Provides access to the WapPush object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function WapPush() As WapPush Implements ISMS.WapPush

        ' Create already builds this object. The check matters only if the field has been cleared.
        If _wapPushFeature Is Nothing Then _wapPushFeature = New WapPush(Me)
        Return (_wapPushFeature)

    End Function

    ''' <summary>
    ''' Provides access to the vCard object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function vCard() As vCard Implements ISMS.vCard

        If _vCardFeature Is Nothing Then _vCardFeature = New vCard(Me)
        Return (_vCardFeature)

    End Function

    ''' <summary>
    ''' Provides access to the vCalendar object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function vCalendar() As vCalendar Implements ISMS.vCalendar

        If _vCalendarFeature Is Nothing Then _vCalendarFeature = New vCalendar(Me)
        Return (_vCalendarFeature)

    End Function

    ''' <summary>
    ''' Provides access to the PictureSMS object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function PictureSMS() As PictureSMS Implements ISMS.PictureSMS

        ' PictureSMS is the one feature object not built in Create. It is made on first access and
        ' kept afterwards.
        If _pictureSmsFeature Is Nothing Then _pictureSmsFeature = New PictureSMS(Me)
        Return (_pictureSmsFeature)

    End Function

    ''' <summary>
    ''' Provides access to the License object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function License() As License Implements ISMS.License

        If _licenseInfo Is Nothing Then _licenseInfo = New License(Me)
        Return (_licenseInfo)

    End Function

    ''' <summary>
    ''' Provides access to the Queue object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function Queue() As garmeLin.Queue Implements ISMS.Queue

        If objQueue Is Nothing Then objQueue = New Queue(Me)
        Return (objQueue)

    End Function

    ''' <summary>
    ''' Provides access to the inbox object
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function inbox() As Inbox Implements ISMS.inbox

        ' Create builds both objects, and the Port setter replaces both when the port changes. The
        ' Nothing checks matter only if a field has been cleared.
        If _simStore Is Nothing Then _simStore = New MessageQueueAdapter(Me)
        If _inbox Is Nothing Then _inbox = New Inbox(Me)
        Return (_inbox)

    End Function

    ''' <summary>
    ''' Access the specified stored SMS message, by index
    ''' </summary>
    ''' <remarks>This function returns a reference to a Message class object.</remarks>
    ''' <exception cref="SMSReadException"></exception>

    Public Function inbox(ByVal Index As Integer) As Message Implements ISMS.inbox

        Dim Msg As Message = Nothing


        Try

            Engine.ReportPendingError()
            ' Indexes are 1-based, and stored messages are keyed by the index as text, so Index 3
            ' looks up key "3". Out of range sets SelectedIndex to 0, records 5001 and returns
            ' Nothing. A lookup that throws is logged, and Nothing is returned.
            If Index > 0 AndAlso Index <= Engine._inboxMessages.Count Then
                Engine.SelectedIndex = Index
                Msg = Engine._inboxMessages(Index.ToString)
            Else
                Engine.SelectedIndex = 0
                Engine.ReportError(5001, StringTable.GetString(125668), StringTable.GetString(125726), System.DateTime.Now)
                Msg = Nothing
            End If


        Catch Err As Exception

            Engine.Logger.WriteTimestampedLine(StringTable.GetString(125744) & Err.Message, System.DateTime.Now)

        End Try

        ' This member never calls RaisePendingException, so a bad index returns Nothing without
        ' throwing. The error is read through IsError or ErrorCode.
        Return (Msg)

    End Function

    ''' <summary>
    ''' Returns the aplication name, version number and serial number
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property About() As String Implements ISMS.About
        Get

            Return Engine.GetFullVersionInfo()

        End Get
    End Property

    ''' <summary>
    ''' Gets and sets the communication port. Can be specified as 'COM1', 'COM2' ... ' COM256'
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property Port() As String Implements ISMS.Port
        Get

            Engine.ReportPendingError()
            Return Engine._portName

        End Get
        Set(ByVal Value As String)

            Dim comPort As String = ""

            Engine.ReportPendingError()
            ' Nothing becomes an empty string, which fails the length check with error 1001.
            If Value Is Nothing Then Value = ""
            comPort = Value.Trim.ToUpper

            ' The name must be a three-character prefix from StringTable followed by a number, and
            ' Substring(3) depends on that prefix length. Example: in a five-character name the
            ' last two characters are the number, which must lie in 1 to 256.
            If comPort.Length >= 4 Then

                ' The suffix must pass IsNumeric and both Contains tests before CInt converts it.
                If comPort.StartsWith(StringTable.GetString(125776)) AndAlso IsNumeric(comPort.Substring(3, comPort.Length - 3)) AndAlso _
                         Not comPort.Contains(StringTable.GetString(125786)) AndAlso Not comPort.Contains(StringTable.GetString(125792)) Then

                    If CInt(comPort.Substring(3, comPort.Length - 3)) >= 1 AndAlso CInt(comPort.Substring(3, comPort.Length - 3)) <= 256 Then

                        ' Availability is checked only after the name is well formed. An
                        ' unavailable port records 1050.
                        If Engine.IsPortAvailable(comPort) Then

                            ' The comparison ignores case. Setting the current port again skips
                            ' the reset and only rewrites the name and logs it.
                            If String.Compare(Engine._portName, comPort, True) <> 0 Then

                                ' Switching to a different port closes an open connection and
                                ' clears the engine's status and initialization state. Connect
                                ' must be called again on the new port.
                                If Engine.objComm.IsOpen = True Then Engine.ClosePort()

                                Engine.StatusCode = -1
                                Engine.ActivationKey = ""
                                Engine.StatusDetail = ""
                                Engine._errorCode = 0
                                Engine.IsActivated = False
                                Engine._storageSelected = False
                                Engine.HasMatch = False
                                Engine.IsAuthorized = False

                                If Me._simStore Is Nothing = False Then Me._simStore = Nothing
                                If Me._inbox Is Nothing = False Then Me._inbox = Nothing

                                ' Fresh store and inbox objects are built for the new port. An
                                ' Inbox obtained from inbox() before the switch is not the one
                                ' used afterwards.
                                Me._simStore = New MessageQueueAdapter(Me)
                                Me._inbox = New Inbox(Me)

                            End If

                            Engine._portName = comPort

                            _logWriter.WriteTimestampedLine(StringTable.GetString(125798) & comPort, System.DateTime.Now)

                        Else

                            Engine.ReportError(1050, StringTable.GetString(125814), StringTable.GetString(125884), System.DateTime.Now)
                        End If

                    Else
                        Engine.ReportError(1001, StringTable.GetString(125902), StringTable.GetString(125954), System.DateTime.Now)
                    End If

                Else
                    Engine.ReportError(1001, StringTable.GetString(125972), StringTable.GetString(126024), System.DateTime.Now)
                End If

            Else
                Engine.ReportError(1001, StringTable.GetString(126042), StringTable.GetString(126094), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets baud rate data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>
    Public Property BaudRate() As BaudRate Implements ISMS.BaudRate
        Get
            Engine.ReportPendingError()
            Try
                ' If the port cannot report its rate, 9600 is written to the port and returned.
                BaudRate = Engine.objComm.BaudRate
            Catch Err As Exception
                Engine.Logger.WriteTimestampedLine(StringTable.GetString(126112) & Err.Message, System.DateTime.Now)
                Engine.objComm.BaudRate = 9600
                BaudRate = Engine.objComm.BaudRate
            End Try

        End Get
        Set(ByVal Value As BaudRate)

            Engine.ReportPendingError()

            ' The empty cases form a whitelist of supported rates. Any other value records 1003
            ' and jumps to Salida, leaving the port and Engine._baudRate unchanged.
            Select Case Value
                Case garmeLin.BaudRate.BaudRate_110
                Case garmeLin.BaudRate.BaudRate_300
                Case garmeLin.BaudRate.BaudRate_1200
                Case garmeLin.BaudRate.BaudRate_2400
                Case garmeLin.BaudRate.BaudRate_4800
                Case garmeLin.BaudRate.BaudRate_9600
                Case garmeLin.BaudRate.BaudRate_14400
                Case garmeLin.BaudRate.BaudRate_19200
                Case garmeLin.BaudRate.BaudRate_38400
                Case garmeLin.BaudRate.BaudRate_57600
                Case garmeLin.BaudRate.BaudRate_115200
                Case garmeLin.BaudRate.BaudRate_230400
                Case garmeLin.BaudRate.BaudRate_460800
                Case garmeLin.BaudRate.BaudRate_921600
                Case Else
                    Engine.ReportError(1003, StringTable.GetString(126174), StringTable.GetString(126226), System.DateTime.Now)
                    GoTo Salida
            End Select
            Engine.objComm.BaudRate = Value
            Engine._baudRate = Value
            _logWriter.WriteTimestampedLine(StringTable.GetString(126150) & CStr(Value), System.DateTime.Now)


' Every path, including a rejected rate, ends here so that a recorded error is thrown.
Salida:     Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets Parity data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property Parity() As Parity Implements ISMS.Parity
        Get

            Engine.ReportPendingError()
            Try
                Parity = Engine.objComm.Parity
            Catch Err As Exception
                Engine.Logger.WriteTimestampedLine(StringTable.GetString(126244) & Err.Message, System.DateTime.Now)
                ' On a read failure the fallback is no parity, written back to the port.
                Engine.objComm.Parity = Ports.Parity.None
                Parity = Engine.objComm.Parity
            End Try


        End Get

        Set(ByVal Value As Parity)

            Engine.ReportPendingError()


            ' None to Space covers Odd, Even and Mark too. The Select maps by name, so
            ' garmeLin.Parity and Ports.Parity need not share numbers.
            If Value >= garmeLin.Parity.None AndAlso Value <= garmeLin.Parity.Space Then
                Select Case Value
                    Case garmeLin.Parity.None
                        Engine.objComm.Parity = Ports.Parity.None
                    Case garmeLin.Parity.Odd
                        Engine.objComm.Parity = Ports.Parity.Odd
                    Case garmeLin.Parity.Even
                        Engine.objComm.Parity = Ports.Parity.Even
                    Case garmeLin.Parity.Mark
                        Engine.objComm.Parity = Ports.Parity.Mark
                    Case garmeLin.Parity.Space
                        Engine.objComm.Parity = Ports.Parity.Space
                End Select
                ' Engine._parity keeps the System.IO.Ports value, not the garmeLin one.
                Engine._parity = Engine.objComm.Parity
                _logWriter.WriteTimestampedLine(StringTable.GetString(126278) & Value.ToString, System.DateTime.Now)
            Else
                Engine.ReportError(1004, StringTable.GetString(126298), StringTable.GetString(126346), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set

    End Property

    ''' <summary>
    ''' Gets and sets DataBits data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property DataBits() As DataBits Implements ISMS.DataBits
        Get

            Engine.ReportPendingError()
            Try
                DataBits = Engine.objComm.DataBits
            Catch Err As Exception
                Engine.Logger.WriteTimestampedLine(StringTable.GetString(126364) & Err.Message, System.DateTime.Now)
                ' On a read failure the fallback is 8 data bits, written back to the port.
                Engine.objComm.DataBits = 8
                DataBits = Engine.objComm.DataBits
            End Try

        End Get
        Set(ByVal Value As DataBits)


            Engine.ReportPendingError()
            ' The accepted range is Four to Eight, and the value is passed to the port unchanged.
            If Value >= garmeLin.DataBits.Four AndAlso Value <= garmeLin.DataBits.Eight Then
                Engine.objComm.DataBits = Value
                Engine._dataBits = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(126402) & CStr(Value), System.DateTime.Now)
            Else
                Engine.ReportError(1005, StringTable.GetString(126426), StringTable.GetString(126480), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets StopBits data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property StopBits() As StopBits Implements ISMS.StopBits
        Get

            Engine.ReportPendingError()
            Try
                StopBits = Engine.objComm.StopBits
            Catch Err As Exception
                Engine.Logger.WriteTimestampedLine(StringTable.GetString(126498) & Err.Message, System.DateTime.Now)
                ' On a read failure the fallback is one stop bit. Unlike the other port getters,
                ' this one also throws any pending error.
                Engine.objComm.StopBits = Ports.StopBits.One
                StopBits = Engine.objComm.StopBits
            End Try


            Me.RaisePendingException()

        End Get
        Set(ByVal Value As StopBits)

            Engine.ReportPendingError()

            ' One to OnePointFive covers Two too. The Select maps by name into
            ' Ports.StopBits.
            If Value >= garmeLin.StopBits.One AndAlso Value <= garmeLin.StopBits.OnePointFive Then
                Select Case Value
                    Case garmeLin.StopBits.One
                        Engine.objComm.StopBits = Ports.StopBits.One
                    Case garmeLin.StopBits.OnePointFive
                        Engine.objComm.StopBits = Ports.StopBits.OnePointFive
                    Case garmeLin.StopBits.Two
                        Engine.objComm.StopBits = Ports.StopBits.Two
                End Select
                Engine._stopBits = Engine.objComm.StopBits
                _logWriter.WriteTimestampedLine(StringTable.GetString(126536) & Value.ToString, System.DateTime.Now)
            Else
                Engine.ReportError(1006, StringTable.GetString(126560), StringTable.GetString(126614), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets FlowControl data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property FlowControl() As FlowControl Implements ISMS.FlowControl
        Get

            Engine.ReportPendingError()
            Dim tipo As FlowControl
            ' RequestToSendXOnXOff has no FlowControl member. Reading the property therefore
            ' resets the port to no handshake and reports None, so this getter can change the
            ' port.
            Select Case Engine.objComm.Handshake
                Case Ports.Handshake.None
                    tipo = garmeLin.FlowControl.None
                Case Ports.Handshake.RequestToSend
                    tipo = garmeLin.FlowControl.RTS_CTS
                Case Ports.Handshake.XOnXOff
                    tipo = garmeLin.FlowControl.Xon_Xoff
                Case Ports.Handshake.RequestToSendXOnXOff
                    Engine.objComm.Handshake = Ports.Handshake.None
                    tipo = garmeLin.FlowControl.None
            End Select
            Me.RaisePendingException()
            Return tipo

        End Get

        Set(ByVal Value As FlowControl)

            ' The handshake can change only while the port is closed. Otherwise 1032 is recorded
            ' and nothing changes.
            If Engine.objComm.IsOpen = False Then
                Select Case Value
                    Case garmeLin.FlowControl.None
                        Engine.objComm.Handshake = Ports.Handshake.None
                    Case garmeLin.FlowControl.RTS_CTS
                        Engine.objComm.Handshake = Ports.Handshake.RequestToSend
                    Case garmeLin.FlowControl.Xon_Xoff
                        Engine.objComm.Handshake = Ports.Handshake.XOnXOff
                End Select
                Engine._handshake = Engine.objComm.Handshake

                ' SerialPort throws when RtsEnable is set while the handshake uses RTS. The line
                ' is therefore cleared only for the other modes.
                If Engine.objComm.Handshake <> Ports.Handshake.RequestToSend Then
                    _logWriter.WriteTimestampedLine(StringTable.GetString(126632), System.DateTime.Now)
                    Engine.objComm.RtsEnable = False
                End If


                _logWriter.WriteTimestampedLine(StringTable.GetString(126654), System.DateTime.Now)
                ' DTR is turned off whichever mode is chosen.
                Engine.objComm.DtrEnable = False
                _logWriter.WriteTimestampedLine(StringTable.GetString(126676) & Value.ToString, System.DateTime.Now)
            Else
                Engine.ReportError(1032, StringTable.GetString(126702), StringTable.GetString(126794), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets Timeout data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property Timeout() As Long Implements ISMS.Timeout
        Get

            Engine.ReportPendingError()
            Timeout = Engine.ResponseTimeoutMs
            Me.RaisePendingException()

        End Get
        Set(ByVal Value As Long)

            Engine.ReportPendingError()
            ' The accepted range is 500 to 60000 ms. An open port is closed, so the caller has to
            ' Connect again after a change.
            If Value >= 500 AndAlso Value <= 60000 Then

                Engine.ResponseTimeoutMs = Value
                If Engine.objComm.IsOpen = True Then Engine.ClosePort()
                _logWriter.WriteTimestampedLine(StringTable.GetString(126812) & Value.ToString & StringTable.GetString(126834), System.DateTime.Now)

            Else
                Engine.ReportError(1007, StringTable.GetString(126842), StringTable.GetString(126892), System.DateTime.Now)
            End If
            Me.RaisePendingException()


        End Set
    End Property

    ''' <summary>
    ''' Gets and sets ReadIntervalTimeout data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property ReadIntervalTimeout() As Integer Implements ISMS.ReadIntervalTimeout
        Get

            Engine.ReportPendingError()
            ReadIntervalTimeout = Engine.PollIntervalMs

        End Get
        Set(ByVal Value As Integer)

            Engine.ReportPendingError()
            ' The range is 1 to 5000 ms, so zero is rejected with 1045.
            If Value > 0 AndAlso Value <= 5000 Then
                Engine.PollIntervalMs = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(126910) & Value.ToString & StringTable.GetString(126956), System.DateTime.Now)
            Else
                Engine.ReportError(1045, StringTable.GetString(126964), StringTable.GetString(127040), System.DateTime.Now)
            End If

            Me.RaisePendingException()
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets ThreadLockTimeout data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property ThreadLockTimeout() As Integer Implements ISMS.ThreadLockTimeout
        Get

            Engine.ReportPendingError()
            ThreadLockTimeout = Engine._lockTimeout

        End Get
        Set(ByVal Value As Integer)

            Engine.ReportPendingError()
            ' The minimum is 60000 ms. For an Integer the upper test always passes.
            If Value >= 60000 AndAlso Value <= Integer.MaxValue Then
                Engine._lockTimeout = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(127058) & Value.ToString & StringTable.GetString(127100), System.DateTime.Now)
            Else
                Engine.ReportError(9010, StringTable.GetString(127108), StringTable.GetString(127186), System.DateTime.Now)
            End If

            Me.RaisePendingException()
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets ModemCommandDelay data property
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property ModemCommandDelay() As Integer Implements ISMS.ModemCommandDelay
        Get

            Engine.ReportPendingError()
            ' Stored as Engine.MinSendIntervalMs and narrowed with CInt on read.
            ModemCommandDelay = CInt(Engine.MinSendIntervalMs)

        End Get
        Set(ByVal Value As Integer)

            Engine.ReportPendingError()
            ' The range is 50 to 5000 ms. Anything else records 1054.
            If Value >= 50 AndAlso Value <= 5000 Then
                Engine.MinSendIntervalMs = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(127204) & Value.ToString & StringTable.GetString(127246), System.DateTime.Now)
            Else
                Engine.ReportError(1054, StringTable.GetString(127254), StringTable.GetString(127332), System.DateTime.Now)
            End If

            Me.RaisePendingException()
        End Set
    End Property

    ''' <summary>
    ''' Connects to the specified communication port
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function Connect() As Boolean Implements ISMS.Connect
        'No check is made, should be done before calling '
        Dim objWrt As New CallState

        ' Every modem call here follows one pattern. The work runs in a thread-pool callback that
        ' waits on Engine.ResponseSignal, so serial-port work is funnelled through that one
        ' signal. A timeout of -1 means wait without limit, and True means the callback runs once.
        ' Each callback sets ResponseSignal again in its Finally block. A callback that left
        ' without that Set would leave every later request registered here waiting forever.
        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf ConnectCallback), objWrt, -1, True)

        ' The caller polls _isBusy rather than blocking, so a Windows Forms message loop keeps
        ' running during the wait. DoEvents lets UI event handlers run meanwhile. Any request such
        ' a handler starts is registered on the same ResponseSignal.
        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        Connect = objWrt._succeeded
        If objWrt Is Nothing = False Then objWrt = Nothing

        ' Errors are recorded by ReportError on the pool thread and cannot be thrown to this
        ' caller from there. They are thrown here, after the wait, on the caller's own thread.
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Disconnects the communications port
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function Disconnect() As Boolean Implements ISMS.Disconnect
        'No check is made, should be done before calling '
        Dim objWrt As New CallState

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf DisconnectCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        Disconnect = objWrt._succeeded
        If objWrt Is Nothing = False Then objWrt = Nothing

        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Returns the state of the communications port
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>


    Public ReadOnly Property IsConnected() As Boolean Implements ISMS.IsConnected
        Get

            Dim llave As Boolean
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf IsConnectedCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            llave = objWrt._succeeded

            Me.RaisePendingException()
            Return (llave)

        End Get
        'IsConnected is read-only
    End Property


    ''' <summary>
    ''' Gets and sets the active storage medium
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property MessageMemory() As MessageMemory Implements ISMS.MessageMemory
        Get

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time

            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf GetMessageMemoryCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            MessageMemory = objWrt._memory
            Me.RaisePendingException()

        End Get
        Set(ByVal Value As MessageMemory)


            'No check is made, should be done before calling

            Dim objWrt As New CallState
            objWrt._memory = Value

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SetMessageMemoryCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Returns the ‘modem’ manufacturer
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property Manufacturer() As String Implements ISMS.Manufacturer
        Get

            Dim fabricante As String

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf ManufacturerCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            fabricante = objWrt._text
            Me.RaisePendingException()
            Return (fabricante)

        End Get
    End Property

    ''' <summary>
    ''' Returns the ‘modem’ model
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property Model() As String Implements ISMS.Model
        Get

            Dim Modelo As String


            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf ModelCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Modelo = objWrt._text
            Me.RaisePendingException()
            Return (Modelo)

        End Get
    End Property

    ''' <summary>
    ''' Returns the ‘modem’ serial number
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property IMEI() As String Implements ISMS.IMEI
        Get

            Dim serial As String


            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf ImeiCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            serial = objWrt._text
            Me.RaisePendingException()
            Return (serial)

        End Get
    End Property

    ''' <summary>
    ''' Returns the IMSI (International mobile subscriber identity)
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property IMSI() As String Implements ISMS.IMSI
        Get

            Dim Abonado As String

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf ImsiCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Abonado = objWrt._text
            Me.RaisePendingException()
            Return (Abonado)

        End Get
    End Property

    ''' <summary>
    ''' Returns the ‘modem’ software revision level
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property Revision() As String Implements ISMS.Revision
        Get

            Dim objWrt As New CallState
            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf RevisionCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Dim revisionText As String = objWrt._text
            Me.RaisePendingException()
            Return (revisionText)

        End Get
    End Property


    ''' <summary>
    ''' Returns the signal strength index as reported by the modem. This value can range from 0 to 31
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property SignalStrength() As Integer Implements ISMS.SignalStrength
        Get

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SignalStrengthCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop
            ' The logged value is the one the callback produced, so it is -1 when no reading was
            ' available.
            _logWriter.WriteTimestampedLine(StringTable.GetString(127350) & objWrt._numericValue.ToString & StringTable.GetString(127388), System.DateTime.Now)
            Dim calidad As Integer = objWrt._numericValue
            Me.RaisePendingException()
            Return (calidad)

        End Get
    End Property

    ''' <summary>
    ''' Returns the signal strength in decibels (dBm) as reported by the modem
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>


    Public ReadOnly Property SignalStrengthDB() As Integer Implements ISMS.SignalStrengthDB
        Get

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SignalStrengthDBCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            _logWriter.WriteTimestampedLine(StringTable.GetString(127394) & objWrt._numericValue.ToString & StringTable.GetString(127442), System.DateTime.Now)
            Dim calidad As Integer = objWrt._numericValue
            Me.RaisePendingException()
            Return (calidad)

        End Get
    End Property

    ''' <summary>
    ''' Gets and sets the SMS message center number (SMSC) as defined in the SIM This is nedeed when sending SMS messages.
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property SMSC() As String Implements ISMS.SMSC
        Get

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time

            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf GetSmscCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Dim centerNumber As String = objWrt._text
            Me.RaisePendingException()
            Return (centerNumber)

        End Get
        Set(ByVal Value As String)


            'No check is made, should be done before calling
            Dim objWrt As New CallState
            objWrt._text = Value

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SetSmscCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Returns the current cellphone network name
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property Network() As String Implements ISMS.Network
        Get

            Dim Red As String

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf NetworkCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Red = objWrt._text
            Me.RaisePendingException()
            Return (Red)

        End Get
    End Property

    ''' <summary>
    ''' Gets and sets the validity period for the text message (1 to 255 days).
    ''' </summary>
    ''' <remarks>If the message cannot get to the recipient within the validity period the message will be deleted.</remarks>

    Public Property Validity() As String Implements ISMS.Validity
        Get

            Engine.ReportPendingError()
            Validity = Engine.GetValidityText()
            Me.RaisePendingException()

        End Get
        Set(ByVal Value As String)

            Engine.ReportPendingError()
            If Value Is Nothing Then Value = ""
            ' Nothing is treated as an empty string, and the value is trimmed before TrySetValidity.
            Dim ret As Boolean = Engine.TrySetValidity(Value.Trim)
            ' 4001 is recorded only when the engine has not already recorded an error. The same
            ' guard recurs through this class so that a more specific engine error is not
            ' overwritten.
            If ret = False AndAlso Engine.CurrentErrorCode = Nothing Then Engine.ReportError(4001, StringTable.GetString(127450), StringTable.GetString(127512), System.DateTime.Now)
            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Selects the way long messages should be handled. It can be set to one of the followings: Truncate, SimpleSplit, 
    ''' FormattedSplit or Concatenate
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property LongMessage() As LongMessage Implements ISMS.LongMessage
        Get

            Engine.ReportPendingError()
            LongMessage = Engine.LongMessageMode

        End Get
        Set(ByVal Value As LongMessage)


            Engine.ReportPendingError()


            ' Truncate to Concatenate are the four modes named in the summary. Anything else records 4002 and keeps
            ' the current mode.
            If Value >= garmeLin.LongMessage.Truncate AndAlso Value <= garmeLin.LongMessage.Concatenate Then
                Engine.LongMessageMode = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(127530) & Value.ToString, System.DateTime.Now)
            Else
                Engine.ReportError(4002, StringTable.GetString(127562), StringTable.GetString(127620), System.DateTime.Now)
            End If

            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Sets the SIM pin number
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public WriteOnly Property PIN() As String Implements ISMS.PIN
        Set(ByVal Value As String)


            Engine.ReportPendingError()
            If Value Is Nothing Then Value = ""
            ' The PIN is kept trimmed. The log gets only asterisks of the same length, so a
            ' four-digit PIN logs as ****.
            Engine._pin = Value.Trim
            _logWriter.WriteTimestampedLine(StringTable.GetString(127638) & New String("*"c, Value.Trim.Length), System.DateTime.Now)

        End Set
    End Property

    ''' <summary>
    ''' Disables the verification of SIM status prior to inizialize the modem for use
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property DisableCheckPIN() As Boolean Implements ISMS.DisableCheckPIN
        Get

            Engine.ReportPendingError()
            DisableCheckPIN = Engine._disableCheckPin

        End Get
        Set(ByVal Value As Boolean)

            Engine.ReportPendingError()
            Engine._disableCheckPin = Value
            If Value Then
                _logWriter.WriteTimestampedLine(StringTable.GetString(127652), System.DateTime.Now)
            Else
                _logWriter.WriteTimestampedLine(StringTable.GetString(127704), System.DateTime.Now)
            End If

        End Set
    End Property


    ''' <summary>
    ''' Gets or sets how many milliseconds to wait after a SIM PIN is entered to try to read SIM status. This can be within 1 to 60,000 milliseconds.
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property DelayAfterPIN() As Integer Implements ISMS.DelayAfterPIN
        Get

            Engine.ReportPendingError()
            DelayAfterPIN = Engine.PostOpenDelayMs

        End Get
        Set(ByVal Value As Integer)

            Engine.ReportPendingError()
            ' The range is 1 to 60000 ms. Anything else records 2028.
            If Value >= 1 AndAlso Value <= 60000 Then
                Engine.PostOpenDelayMs = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(127754) & Value.ToString & StringTable.GetString(127792), System.DateTime.Now)
            Else
                Engine.ReportError(2028, StringTable.GetString(127800), StringTable.GetString(127870), System.DateTime.Now)
            End If

            Me.RaisePendingException()
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets how many milliseconds to wait after sending a message. This can be within 1 to 30,000 milliseconds.
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>


    Public Property SendDelay() As Integer Implements ISMS.SendDelay
        Get

            Engine.ReportPendingError()
            SendDelay = Engine.DelayMs

        End Get
        Set(ByVal Value As Integer)

            Engine.ReportPendingError()
            ' The range is 1 to 30000 ms. Anything else records 4003.
            If Value >= 1 AndAlso Value <= 30000 Then
                Engine.DelayMs = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(127888) & Value.ToString & StringTable.GetString(127916), System.DateTime.Now)
            Else
                Engine.ReportError(4003, StringTable.GetString(127924), StringTable.GetString(127976), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the number of retries for sending a message in case we fail sending a message. Maximun is 10.
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property SendRetry() As Integer Implements ISMS.SendRetry
        Get

            Engine.ReportPendingError()
            SendRetry = Engine.MaxRetries

        End Get
        Set(ByVal Value As Integer)

            Engine.ReportPendingError()
            ' The range is 0 to 10. Anything else records 4004.
            If Value >= 0 AndAlso Value <= 10 Then
                Engine.MaxRetries = Value
                _logWriter.WriteTimestampedLine(StringTable.GetString(127994) & Value.ToString, System.DateTime.Now)
            Else
                Engine.ReportError(4004, StringTable.GetString(128022), StringTable.GetString(128074), System.DateTime.Now)
            End If

            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets message encoding regarding the SMS encoding standard
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property Encoding() As Encoding Implements ISMS.Encoding
        Get

            Engine.ReportPendingError()
            Dim tipo As Encoding
            ' The engine stores bits per character. Any other value leaves tipo at its default,
            ' and the enum's zero member is returned.
            Select Case Engine.EncodingBits
                Case 7
                    tipo = garmeLin.Encoding.GSM_Default_7Bit
                Case 8
                    tipo = garmeLin.Encoding.ANSI_8Bit
                Case 16
                    tipo = garmeLin.Encoding.Unicode_16Bit
            End Select
            Return tipo

        End Get
        Set(ByVal Value As Encoding)

            Engine.ReportPendingError()
            ' Only the three encodings are accepted. They map to 7, 8 and 16 bits.
            If Value = garmeLin.Encoding.GSM_Default_7Bit OrElse Value = garmeLin.Encoding.ANSI_8Bit OrElse Value = garmeLin.Encoding.Unicode_16Bit Then
                Select Case Value
                    Case garmeLin.Encoding.GSM_Default_7Bit
                        Engine.EncodingBits = 7
                    Case garmeLin.Encoding.ANSI_8Bit
                        Engine.EncodingBits = 8
                    Case garmeLin.Encoding.Unicode_16Bit
                        Engine.EncodingBits = 16
                End Select
                _logWriter.WriteTimestampedLine(StringTable.GetString(128092) & Value.ToString, System.DateTime.Now)
            Else
                Engine.ReportError(4005, StringTable.GetString(128116), StringTable.GetString(128172), System.DateTime.Now)
            End If


            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Enables reconnection on SMS send TimeoutException
    ''' </summary>
    ''' <remarks>when enabled the modem will try to disconnect and reconnect and resend the message in case 
    ''' a TimeoutException is encountered, this avoids losing one SMS message. But can lead to duplicated sent messages.</remarks>

    Public Property ReconnectOnSendError() As Boolean Implements ISMS.ReconnectOnSendError
        Get
            ' This property reads and writes Engine.CloseAfterSend directly, with no pending-error
            ' check and no exception.
            Return Engine.CloseAfterSend
        End Get
        Set(ByVal Value As Boolean)
            Engine.CloseAfterSend = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends an USSD command to the GSM modem
    ''' </summary>
    ''' <remarks>USSD commands need to be conform with the GSM standard.
    ''' When an USSD command is sent an USSD indication message 
    ''' is transmitted by the GSM modem depending of the current USSD status, unless the modem supports de Unstructured Supplementary Service Data Release.
    ''' For more advanced USSD applications you can subscribe to the USSDReceived event and
    ''' use the methods SendUSSD, CancelUSSDSession, ReadUSSD and CloseUSSD.
    ''' For more information on USSD support and
    ''' settings refer to your GSM modem manufacturer's documentation.</remarks>

    Public Function SendUSSD(ByVal USSD_Command As String) As Boolean Implements ISMS.SendUSSD

        Dim llave As Boolean
        ' The code is dialled with ATD and a trailing semicolon. In AT command syntax that keeps
        ' the modem in command mode instead of starting a data call. Example: "*100#" is sent as
        ' "ATD*100#;".
        Dim objWrt As New UssdRequest("ATD" & USSD_Command & ";")

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf UssdCallback), objWrt, -1, True)


        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        llave = objWrt._succeeded
        If objWrt Is Nothing = False Then objWrt = Nothing

        Me.RaisePendingException()

        Return (llave)

    End Function

    ''' <summary>
    ''' Sends an USSD command to the GSM modem in order to cancel an already established USSD session
    ''' </summary>
    ''' <remarks>USSD commands need to be conform with the GSM standard.
    ''' When an USSD command is sent an USSD indication message 
    ''' is transmitted by the GSM modem depending of the current USSD status, unless the modem supports de Unstructured Supplementary Service Data Release
    ''' For more advanced USSD applications you can subscribe to the USSDReceived event and
    ''' use the methods SendUSSD, CancelUSSDSession, ReadUSSD and CloseUSSD.
    ''' For more information on USSD support and
    ''' settings refer to your GSM modem manufacturer's documentation.</remarks>

    Public Function CancelUSSDSession() As Boolean Implements ISMS.CancelUSSDSession

        Dim llave As Boolean
        ' AT+CUSD=2 is the standard command that cancels an open USSD session.
        Dim objWrt As New UssdRequest("AT+CUSD=2")

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf UssdCallback), objWrt, -1, True)


        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        llave = objWrt._succeeded
        If objWrt Is Nothing = False Then objWrt = Nothing

        Me.RaisePendingException()

        Return (llave)

    End Function


    ''' <summary>
    ''' Sends text messages
    ''' </summary>
    ''' <remarks>It is not possible to send Wap Pushes with this method</remarks>

    Public Function SendSMS(ByVal DestinationNumber As String, ByVal TextMessage As String) As String Implements ISMS.SendSMS

        ' Encoding, long-message mode, the delivery report flag and Engine.ValidityIndex are copied into
        ' the request now, so later property changes do not affect this message.
        Dim objWrt As New SmsRequest(DestinationNumber, TextMessage, False, Engine.EncodingBits, Engine.LongMessageMode, Engine.DeliveryReportEnabled, Engine.ValidityIndex, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SendSmsCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        ' On failure this still holds the value preset in SendSmsCallback, and the error is thrown
        ' by RaisePendingException below.
        SendSMS = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()
    End Function


    ''' <summary>
    ''' Sends text messages
    ''' </summary>
    ''' <remarks>It is not possible to send Wap Pushes with this method</remarks>


    Public Function SendSMS(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal AlertMessage As Boolean) As String Implements ISMS.SendSMS

        Dim objWrt As New SmsRequest(DestinationNumber, TextMessage, AlertMessage, Engine.EncodingBits, Engine.LongMessageMode, Engine.DeliveryReportEnabled, Engine.ValidityIndex, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SendSmsCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSMS = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function


    ''' <summary>
    ''' Sends a smart message without source port, the system will generates this port number.
    ''' </summary>
    ''' <remarks>Wap Push is possible using this command by specifying the port number to be 2948</remarks>


    Public Function SendSmartMessage(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer) As String Implements ISMS.SendSmartMessage

        Dim objWrt As New SmartMessageRequest(DestinationNumber, TextMessage, Engine.DeliveryReportEnabled, Engine.ValidityIndex, 0, DestinationPort, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SendSmartMessageCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSmartMessage = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Sends a smart message specifying a source port number.
    ''' </summary>
    ''' <remarks>Wap Push is possible using this command by specifying the source port number to be 2948</remarks>

    Public Function SendSmartMessage(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal SourcePort As Integer) As String Implements ISMS.SendSmartMessage

        Dim objWrt As New SmartMessageRequest(DestinationNumber, TextMessage, Engine.DeliveryReportEnabled, Engine.ValidityIndex, SourcePort, DestinationPort, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf SendSmartMessageCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSmartMessage = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Queues a smart message without source port specification.
    ''' </summary>
    ''' <remarks>Wap Push is possible using this command by specifying the port number to be 2948</remarks>

    Public Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer) As String Implements ISMS.SendSmartMessageToQueue

        Dim objWrt As New SmartMessageRequest(DestinationNumber, TextMessage, Engine.DeliveryReportEnabled, Engine.ValidityIndex, 0, DestinationPort, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmartMessageCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSmartMessageToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Queues a smart message specifying source port.
    ''' </summary>
    ''' <remarks>Wap Push is possible using this command by specifying the source port number to be 2948</remarks>


    Public Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal SourcePort As Integer) As String Implements ISMS.SendSmartMessageToQueue

        Dim objWrt As New SmartMessageRequest(DestinationNumber, TextMessage, Engine.DeliveryReportEnabled, Engine.ValidityIndex, SourcePort, DestinationPort, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmartMessageCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSmartMessageToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Queues a smart message without source port, the system will generate this port number.
    ''' </summary>
    ''' <remarks>Wap Push is possible using this command by specifying the port number to be 2948</remarks>

    Public Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal Priority As QueuePriority) As String Implements ISMS.SendSmartMessageToQueue

        Dim objWrt As New SmartMessageRequest(DestinationNumber, TextMessage, Engine.DeliveryReportEnabled, Engine.ValidityIndex, 0, DestinationPort, CInt(Priority))

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmartMessageCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSmartMessageToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Queues a smart message using both destination and source ports.
    ''' </summary>
    ''' <remarks>Wap Push is possible using this command by specifying the source port number to be 2948</remarks>

    Public Function SendSmartMessageToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal DestinationPort As Integer, ByVal SourcePort As Integer, ByVal Priority As QueuePriority) As String Implements ISMS.SendSmartMessageToQueue

        Dim objWrt As New SmartMessageRequest(DestinationNumber, TextMessage, Engine.DeliveryReportEnabled, Engine.ValidityIndex, SourcePort, DestinationPort, CInt(Priority))

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmartMessageCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSmartMessageToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Queues SMS messages
    ''' </summary>
    ''' <remarks>Wap Push can not be queued by this method</remarks>

    Public Function SendSMSToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String) As String Implements ISMS.SendSMSToQueue

        Dim objWrt As New SmsRequest(DestinationNumber, TextMessage, False, Engine.EncodingBits, Engine.LongMessageMode, Engine.DeliveryReportEnabled, Engine.ValidityIndex, QueuePriority.Normal)

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmsCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSMSToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Queues SMS messages
    ''' </summary>
    ''' <remarks>Wap Push can not be queued by this method</remarks>

    Public Function SendSMSToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal Priority As QueuePriority) As String Implements ISMS.SendSMSToQueue

        Dim objWrt As New SmsRequest(DestinationNumber, TextMessage, False, Engine.EncodingBits, Engine.LongMessageMode, Engine.DeliveryReportEnabled, Engine.ValidityIndex, CInt(Priority))

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmsCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSMSToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function


    ''' <summary>
    ''' Queues SMS messages
    ''' </summary>
    ''' <remarks>Wap Push can not be queued by this method</remarks>

    Public Function SendSMSToQueue(ByVal DestinationNumber As String, ByVal TextMessage As String, ByVal Priority As QueuePriority, ByVal AlertMessage As Boolean) As String Implements ISMS.SendSMSToQueue

        Dim objWrt As New SmsRequest(DestinationNumber, TextMessage, AlertMessage, Engine.EncodingBits, Engine.LongMessageMode, Engine.DeliveryReportEnabled, Engine.ValidityIndex, CInt(Priority))

        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf QueueSmsCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        SendSMSToQueue = objWrt._resultText

        If objWrt Is Nothing = False Then objWrt = Nothing
        Me.RaisePendingException()

    End Function


#Region "Desplegadores de Eventos"

    Private Sub OnQueueSmsSent(ByVal e As QueueSMSSentEventArgs)
        RaiseEvent QueueSMSSent(Me, e)
    End Sub

    Private Sub OnQueueWapPushSent(ByVal e As QueueWapPushSentEventArgs)
        RaiseEvent QueueWapPushSent(Me, e)
    End Sub

    Private Sub OnQueueVCardSent(ByVal e As QueueVCardSentEventArgs)
        RaiseEvent QueueVCardSent(Me, e)
    End Sub

    Private Sub OnQueueVCalendarSent(ByVal e As QueueVCalendarSentEventArgs)
        RaiseEvent QueueVCalendarSent(Me, e)
    End Sub

    Private Sub OnQueueSmsSending(ByVal e As QueueSMSSendingEventArgs)
        RaiseEvent QueueSMSSending(Me, e)
    End Sub

    Private Sub OnQueueWapPushSending(ByVal e As QueueWapPushSendingEventArgs)
        RaiseEvent QueueWapPushSending(Me, e)
    End Sub

    Private Sub OnQueueVCardSending(ByVal e As QueueVCardSendingEventArgs)
        RaiseEvent QueueVCardSending(Me, e)
    End Sub

    Private Sub OnQueueVCalendarSending(ByVal e As QueueVCalendarSendingEventArgs)
        RaiseEvent QueueVCalendarSending(Me, e)
    End Sub

    Private Sub OnQueueSmartMessageSending(ByVal e As QueueSmartMessageSendingEventArgs)
        RaiseEvent QueueSmartMessageSending(Me, e)
    End Sub

    Private Sub OnQueueSmartMessageSent(ByVal e As QueueSmartMessageSentEventArgs)
        RaiseEvent QueueSmartMessageSent(Me, e)
    End Sub


    Private Sub OnQueuePictureSmsSending(ByVal e As QueuePictureSMSSendingEventArgs)
        RaiseEvent QueuePictureSMSSending(Me, e)
    End Sub

    Private Sub OnQueuePictureSmsSent(ByVal e As QueuePictureSMSSentEventArgs)
        RaiseEvent QueuePictureSMSSent(Me, e)
    End Sub

#End Region

#Region "Functions"


#Region "Device Information"


    ''' <summary>
    ''' Returns the ‘modem’ battery level
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>


    Public ReadOnly Property BatteryLevel() As Integer Implements ISMS.BatteryLevel
        Get

            Dim nivel As Integer

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf BatteryLevelCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            nivel = objWrt._numericValue
            Me.RaisePendingException()
            Return (nivel)

        End Get
    End Property

    ''' <summary>
    ''' Returns the first ‘phone’ number listed in the ‘SIM’ card
    ''' </summary>
    ''' <remarks>Many network providers do not save this information on the SIM card, in this case it will not be available using this method</remarks>


    Public ReadOnly Property OwnNumber() As String Implements ISMS.OwnNumber
        Get

            'We are in a multithreaded enviroment, because of this, it is necessary
            'to only allow one thread access to the serial port at any time
            Dim objWrt As New CallState

            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf OwnNumberCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Dim Numero As String = objWrt._text
            Me.RaisePendingException()
            Return (Numero)

        End Get
    End Property




#End Region


#Region "Propiedades - ""Properties"" "

    ''' <summary>
    ''' Gets and sets Error logging modes
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property DebugMode() As Boolean Implements ISMS.DebugMode
        Get

            Engine.ReportPendingError()
            DebugMode = Engine._showErrors

        End Get
        Set(ByVal Value As Boolean)

            Engine.ReportPendingError()
            Engine._showErrors = Value
            _logWriter.WriteTimestampedLine(StringTable.GetString(128218) & Value.ToString, System.DateTime.Now)

        End Set
    End Property

    ''' <summary>
    ''' Gets and sets Logging settings (LogType enumeration)
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property LogType() As LogType Implements ISMS.LogType
        Get

            Engine.ReportPendingError()
            LogType = _logWriter.GetLevel()

        End Get
        Set(ByVal Value As LogType)

            Engine.ReportPendingError()

            ' A log level can be set only once a log folder is known. Otherwise 9003 is recorded.
            If _logWriter.GetFilePath().Trim().Length > 0 Then
                ' NoLog to ErrorEventLog are the three log levels. Anything else records 9001.
                If Value >= garmeLin.LogType.NoLog AndAlso Value <= garmeLin.LogType.ErrorEventLog Then
                    ' The level is set before the two lines below, so they are written under the
                    ' new level.
                    _logWriter.SetLevel(CInt(Value))
                    _logWriter.WriteTimestampedLine(Engine.GetShortVersionInfo(), System.DateTime.Now)
                    _logWriter.WriteTimestampedLine(StringTable.GetString(128246) & Value.ToString, System.DateTime.Now)
                Else
                    Engine.ReportError(9001, StringTable.GetString(128270), StringTable.GetString(128320), System.DateTime.Now)
                End If
            Else
                Engine.ReportError(9003, StringTable.GetString(128338), StringTable.GetString(128384), System.DateTime.Now)
            End If

            Me.RaisePendingException()

        End Set
    End Property


    ''' <summary>
    ''' Gets and sets the log folder path
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property LogFolderPath() As String Implements ISMS.LogFolderPath
        Get

            Engine.ReportPendingError()
            LogFolderPath = _logWriter.GetFilePath()

        End Get
        Set(ByVal Value As String)

            Engine.ReportPendingError()

            If Value Is Nothing Then Value = ""
            Value = Value.Trim
            If Value.Length > 0 Then
                ' A missing folder is created. If creation fails, 9002 is recorded and the
                ' previous path stays.
                If Directory.Exists(Value) = True Then
                    _logWriter.SetFilePath(Value)
                    _logWriter.WriteTimestampedLine(StringTable.GetString(128402) & Value, System.DateTime.Now)
                Else
                    Try
                        Directory.CreateDirectory(Value)
                        _logWriter.SetFilePath(Value)
                        _logWriter.WriteTimestampedLine(StringTable.GetString(128430) & Value, System.DateTime.Now)
                    Catch Err As Exception
                        Engine.ReportError(9002, StringTable.GetString(128458), StringTable.GetString(128518), System.DateTime.Now)
                    End Try
                End If
            Else
                ' An empty or all-blank path is rejected with 9003.
                Engine.ReportError(9003, StringTable.GetString(128536), StringTable.GetString(128582), System.DateTime.Now)
            End If

            Me.RaisePendingException()

        End Set
    End Property


    ''' <summary>
    ''' Gets the size of log file
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property LogSize() As Long Implements ISMS.LogSize
        Get

            Engine.ReportPendingError()
            ' The size is a line count from CountLines, not a byte count.
            LogSize = _logWriter.CountLines()
            Me.RaisePendingException()

        End Get
    End Property
#End Region

#Region "Funciones - ""Functions"" "


    ''' <summary>
    ''' Clears the log file
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function ClearLog() As Boolean Implements ISMS.ClearLog
        Engine.ReportPendingError()
        ' Zero keeps no lines.
        ClearLog = _logWriter.TrimLog(0)
        Me.RaisePendingException()
    End Function

    ''' <summary>
    ''' Clears the log file. Leaves the specified number of lines in log file
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function ClearLog(ByVal KeepLinesInLog As Integer) As Boolean Implements ISMS.ClearLog
        Engine.ReportPendingError()
        ClearLog = _logWriter.TrimLog(KeepLinesInLog)
        Me.RaisePendingException()
    End Function

    ''' <summary>
    ''' Returns if there was any error
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function IsError() As Boolean Implements ISMS.IsError

        IsError = False

        ' A CurrentErrorCode of zero means no error.
        If Engine.CurrentErrorCode <> Nothing Then
            IsError = True
        End If

    End Function

    ''' <summary>
    ''' Returns if there was any error
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Function IsError(ByVal ShowMsgBox As Boolean) As Boolean Implements ISMS.IsError

        Dim Cadena As String = ""
        IsError = False

        If Engine.CurrentErrorCode <> Nothing Then
            If ShowMsgBox = True Then
                Cadena = StringTable.GetString(128600) & Engine.CurrentErrorCode.ToString & StringTable.GetString(128616) & Engine.CurrentErrorText
                ' MsgBox throws when the process cannot show UI, as in a service. That failure is
                ' ignored, and the result still reports the error.
                Try
                    MsgBox(Cadena, MsgBoxStyle.Critical, StringTable.GetString(128624))
                Catch err As Exception
                End Try
            End If
            IsError = True
        End If

    End Function


    ''' <summary>
    ''' Returns if there was any error
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>


    Public Function IsError(ByVal ShowMsgBox As Boolean, ByVal MsgBoxTitle As String) As Boolean Implements ISMS.IsError

        Dim Cadena As String = ""
        IsError = False

        If Engine.CurrentErrorCode <> Nothing Then
            If ShowMsgBox = True Then
                Cadena = StringTable.GetString(128666) & Engine.CurrentErrorCode.ToString & StringTable.GetString(128682) & Engine.CurrentErrorText
                Try
                    MsgBox(Cadena, MsgBoxStyle.Critical, MsgBoxTitle)
                Catch err As Exception
                End Try
            End If
            IsError = True
        End If

    End Function

    ''' <summary>
    ''' Returns an error code indicating the last error occurred
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public ReadOnly Property ErrorCode() As Long Implements ISMS.ErrorCode
        Get

            ErrorCode = Engine.CurrentErrorCode

        End Get
    End Property

    ''' <summary>
    ''' Returns the description of the last error occurred
    ''' </summary>
    ''' <remarks>This property should be accessed after accesing the IsError method, ErrorDescription holds the current error message.</remarks>

    Public ReadOnly Property ErrorDescription() As String Implements ISMS.ErrorDescription
        Get

            ErrorDescription = Engine.CurrentErrorText

        End Get
    End Property

    ''' <summary>
    ''' Gets and sets the initialization string. Should be used with caution.
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property ModemInitString() As String Implements ISMS.ModemInitString
        Get

            Engine.ReportPendingError()
            ModemInitString = Engine._modemInitString

        End Get
        Set(ByVal Value As String)

            Engine.ReportPendingError()
            If Value Is Nothing Then Value = ""
            ' The init string is stored trimmed and upper-cased.
            Engine._modemInitString = Value.Trim.ToUpper

        End Set
    End Property

    ''' <summary>
    ''' Sends a user defined command to the 'modem' and returns its response
    ''' </summary>
    ''' <remarks>SMS .net LIbrary</remarks>



    Public Function Command(ByVal ATCommand As String) As String Implements ISMS.Command

        Dim objWrt As New CallState
        objWrt._text = ATCommand
        ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf CommandCallback), objWrt, -1, True)

        Do While objWrt._isBusy
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        Command = objWrt._text
        Me.RaisePendingException()

    End Function

    ''' <summary>
    ''' Gets or sets whether a Delivery Report is requested when sending a text message. 
    ''' </summary>
    ''' <remarks>Can be set before sending a message using the SendSMS or SendEnhancedSMS methods. </remarks>


    Public Property DeliveryReport() As Boolean Implements ISMS.DeliveryReport
        Get

            Engine.ReportPendingError()
            DeliveryReport = Engine.DeliveryReportEnabled

        End Get
        Set(ByVal Value As Boolean)

            ' The setter goes through the serialized callback, so it waits for any running modem
            ' request. The getter reads the engine flag directly.
            Dim objWrt As New CallState
            objWrt._enabled = Value
            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf DeliveryReportCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop
            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether a New Message Indication will be transmitted by the GSM modem upon reception of an SMS message
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>


    Public Property NewMessageIndication() As Boolean Implements ISMS.NewMessageIndication
        Get

            Engine.ReportPendingError()
            NewMessageIndication = Engine._newMessageIndication

        End Get
        Set(ByVal Value As Boolean)


            Dim objWrt As New CallState
            objWrt._enabled = Value
            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf NewMessageIndicationCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop
            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Disables USSD manager object functionality and the USSDReceived event if the processing of an USSD indication
    ''' is enabled (invalid in USSDStatus states 3 and 4).
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property NewUSSDIndication() As Boolean Implements ISMS.NewUSSDIndication
        Get

            Engine.ReportPendingError()
            NewUSSDIndication = Engine._newUssdIndication

        End Get
        Set(ByVal Value As Boolean)

            Engine.ReportPendingError()
            ' While BaseTag equals BlockedAddress or DisabledStatus, 5012 is recorded and the
            ' value is left unchanged.
            If Engine.BaseTag = Engine.BlockedAddress OrElse Engine.BaseTag = Engine.DisabledStatus Then
                Engine.ReportError(5012, Engine.XorWithRandomKey(StringTable.GetString(128690)), StringTable.GetString(128748), System.DateTime.Now)
            Else
                Engine._newUssdIndication = Value
            End If
            Me.RaisePendingException()

        End Set
    End Property

    ''' <summary>
    ''' Enables or disables multipart SMS reconstruction when complete messages are received
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property NewMessageConcatenate() As Boolean Implements ISMS.NewMessageConcatenate
        Get

            Engine.ReportPendingError()
            NewMessageConcatenate = Engine.IsMultipartEnabled

        End Get
        Set(ByVal Value As Boolean)

            Engine.ReportPendingError()
            Engine.IsMultipartEnabled = Value

        End Set
    End Property

    ''' <summary>
    ''' Enables or disables automatic deletion of SMS after being received or read
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property AutoDeleteNewMessage() As Boolean Implements ISMS.AutoDeleteNewMessage
        Get

            Engine.ReportPendingError()
            AutoDeleteNewMessage = Engine._autoDeleteNewMessage

        End Get
        Set(ByVal Value As Boolean)


            'No check is made, should be done before calling

            Dim objWrt As New CallState
            objWrt._enabled = Value
            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf AutoDeleteNewMessageCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Me.RaisePendingException()

        End Set
    End Property


    ''' <summary>
    ''' Gets or sets whether a New Incoming Call Indication will be transmitted by the GSM modem upon reception of a call
    ''' </summary>
    ''' <remarks>SMS Library .net</remarks>

    Public Property IncomingCallIndication() As Boolean Implements ISMS.IncomingCallIndication
        Get

            Engine.ReportPendingError()
            IncomingCallIndication = Engine._incomingCallIndication

        End Get
        Set(ByVal Value As Boolean)

            Dim objWrt As New CallState
            objWrt._enabled = Value
            ThreadPool.RegisterWaitForSingleObject(Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf IncomingCallIndicationCallback), objWrt, -1, True)

            Do While objWrt._isBusy
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            Loop

            Me.RaisePendingException()

        End Set
    End Property


#End Region

#End Region


#Region "Propagadores de Eventos"

    Private Sub OnNewMessageReceived(ByVal e As NewMessageReceivedEventArgs)

        RaiseEvent NewMessageReceived(Me, e)

    End Sub

    Private Sub OnNewDeliveryReport(ByVal e As NewDeliveryReportEventArgs)

        RaiseEvent NewDeliveryReport(Me, e)

    End Sub

    Private Sub OnNewIncomingCall(ByVal e As NewIncomingCallEventArgs)

        RaiseEvent NewIncomingCall(Me, e)

    End Sub

    Private Sub OnNewUssdReceived(ByVal e As NewUSSDReceivedEventArgs)

        RaiseEvent NewUSSDReceived(Me, e)

    End Sub


#End Region

    Private Sub SendSmsCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As SmsRequest = e

        Try
            Engine.ReportPendingError()

            Dim Respuesta As String = ""

            ' This preset result is replaced only by a nonempty response from Engine.SendMessage.
            objWrt._resultText = StringTable.GetString(128766)

            'Enviar SMS
            If Engine.IsPrefixedNumber(objWrt._destinationNumber) OrElse Engine.IsNumber(objWrt._destinationNumber) Then
                Respuesta = Engine.SendMessage(objWrt._destinationNumber, objWrt._textMessage, objWrt._alertMessage, objWrt._dataCoding, objWrt._longMessageMode, objWrt._deliveryReport, objWrt._validity)
                ' Exit Sub inside the Try still runs the Finally block, which clears _isBusy and
                ' releases ResponseSignal. Every early exit in these callbacks relies on that.
                If Respuesta.Length <> 0 Then objWrt._resultText = Respuesta : Exit Sub
                ' An empty response with no engine error becomes 4006, so a failed send never ends
                ' without an error recorded.
                If Engine.LastErrorCode = Nothing AndAlso Engine.CurrentErrorCode = Nothing Then Engine.LastErrorCode = 4006 : Engine.LastError = StringTable.GetString(128774)
                ' LastErrorCode > Nothing means a positive code.
                If Engine.LastErrorCode > Nothing Then Engine.ReportError(Engine.LastErrorCode, Engine.LastError, StringTable.GetString(128814), System.DateTime.Now)
                Exit Sub

            Else
                ' The destination must pass IsPrefixedNumber or IsNumber. Otherwise 4007 is
                ' recorded and the result keeps its preset value.
                Engine.ReportError(4007, StringTable.GetString(128832), StringTable.GetString(128888), System.DateTime.Now)
                Exit Sub
            End If

        Catch ex As Exception
            ' Exceptions are logged and not rethrown. An exception leaving a thread-pool callback
            ' would end the process and never reach the waiting caller.
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(128906) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub QueueSmsCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As SmsRequest = e

        Try
            Engine.ReportPendingError()

            ' The license is validated once, on first use, before the BaseTag checks.
            If Engine.LicenseValidated = False Then Me._licenseInfo.ValidateLicense(True)

            ' BaseTag equal to BlockedAddress or DisabledStatus refuses queueing with error 4020.
            If Engine.BaseTag = Engine.BlockedAddress OrElse Engine.BaseTag = Engine.DisabledStatus Then
                Engine.ReportError(4020, Engine.XorWithRandomKey(StringTable.GetString(128956)), StringTable.GetString(129014), System.DateTime.Now)
                Exit Sub
            End If

            If Engine.IsPrefixedNumber(objWrt._destinationNumber) OrElse Engine.IsNumber(objWrt._destinationNumber) Then
                ' The result is whatever EnqueueSms returns. With an invalid number it stays an
                ' empty string.
                objWrt._resultText = objQueue.EnqueueSms(objWrt._destinationNumber, objWrt._textMessage, objWrt._priority, objWrt._alertMessage, objWrt._dataCoding, objWrt._longMessageMode, objWrt._deliveryReport, objWrt._validity)
            Else
                Engine.ReportError(4007, StringTable.GetString(129032), StringTable.GetString(129088), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(129106) & ex.Message, System.DateTime.Now)
        Finally

            objWrt._isBusy = False
            Engine.ResponseSignal.Set()

        End Try

    End Sub


    Private Sub SendSmartMessageCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As SmartMessageRequest = e

        Try
            Dim Respuesta As String = ""
            Dim xT As String = Engine.XorWithRandomKey(StringTable.GetString(129170))

            objWrt._resultText = StringTable.GetString(129230)

            Engine.ReportPendingError()

            If Engine.LicenseValidated = False Then Me._licenseInfo.ValidateLicense(True)

            ' The refusal uses 4041 here. Ports and number are checked only after this gate.
            If Engine.BaseTag = Engine.BlockedAddress OrElse Engine.BaseTag = Engine.DisabledStatus Then
                Engine.ReportError(4041, Engine.XorWithRandomKey(StringTable.GetString(129238)), StringTable.GetString(129296), System.DateTime.Now)
                Exit Sub
            End If

            'Se determina si el puerto origen es correcto o no '

            If objWrt._sourcePort < 0 OrElse objWrt._sourcePort > 65535 Then
                ' Both ports must fit 16 bits, 0 to 65535. The overloads without a source port
                ' pass 0, which passes.
                Engine.ReportError(4039, StringTable.GetString(129324), StringTable.GetString(129394), System.DateTime.Now)
                Exit Sub
            End If

            'Se determina si el puerto destino es correcto o no '

            If objWrt._destinationPort < 0 OrElse objWrt._destinationPort > 65535 Then
                Engine.ReportError(4040, StringTable.GetString(129422), StringTable.GetString(129502), System.DateTime.Now)
                Exit Sub
            End If

            'Se verifica que existe un número destino '

            If Engine.IsPrefixedNumber(objWrt._destinationNumber) = False AndAlso Engine.IsNumber(objWrt._destinationNumber) = False Then
                Engine.ReportError(4038, StringTable.GetString(129530), StringTable.GetString(129586), System.DateTime.Now)
                Exit Sub
            End If

            ' While BaseTag equals LastTag, the StringTable text fetched into xT is appended to
            ' the message, and it counts toward the message length.
            If Engine.BaseTag = Engine.LastTag Then
                objWrt._textMessage &= xT
            End If

            ' Engine.SendSmartMessage takes the text before the number and the source port before
            ' the destination port. EnqueueSmartMessage takes the number first and the destination
            ' port before the source port. Keep each call's order when editing either one.
            Respuesta = ""
            'Se procede a enviar este mensaje
            Respuesta = Engine.SendSmartMessage(objWrt._textMessage, objWrt._destinationNumber, objWrt._validity, objWrt._deliveryReport, objWrt._sourcePort, objWrt._destinationPort)

            If Respuesta.Length <> 0 Then
                objWrt._resultText = Respuesta
                Exit Sub
            Else
                ' An empty response with no recorded error becomes 4037.
                If Engine.SmartErrorCode = Nothing AndAlso Engine.CurrentErrorCode = Nothing Then Engine.SmartErrorCode = 4037 : Engine.SmartErrorText = StringTable.GetString(129614)
                If Engine.SmartErrorCode > Nothing Then Engine.ReportError(Engine.SmartErrorCode, Engine.SmartErrorText, StringTable.GetString(129666), System.DateTime.Now)
                Exit Sub
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(129694) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally

            objWrt._isBusy = False
            Engine.ResponseSignal.Set()

        End Try

    End Sub


    Private Sub QueueSmartMessageCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As SmartMessageRequest = e

        Try
            Dim xT As String = Engine.XorWithRandomKey(StringTable.GetString(129762))

            Engine.ReportPendingError()

            If Engine.LicenseValidated = False Then Me._licenseInfo.ValidateLicense(True)

            ' Same gates as the direct send, with codes 4042 to 4045 in place of 4041 and 4039,
            ' 4040, 4038.
            If Engine.BaseTag = Engine.BlockedAddress OrElse Engine.BaseTag = Engine.DisabledStatus Then
                Engine.ReportError(4042, Engine.XorWithRandomKey(StringTable.GetString(129822)), StringTable.GetString(129880), System.DateTime.Now)
                Exit Sub
            End If

            'Se determina si el puerto origen es correcto o no '
            If objWrt._sourcePort < 0 OrElse objWrt._sourcePort > 65535 Then
                Engine.ReportError(4043, StringTable.GetString(129898), StringTable.GetString(129968), System.DateTime.Now)
                Exit Sub
            End If

            'Se determina si el puerto destino es correcto o no '
            If objWrt._destinationPort < 0 OrElse objWrt._destinationPort > 65535 Then
                Engine.ReportError(4044, StringTable.GetString(129986), StringTable.GetString(130066), System.DateTime.Now)
                Exit Sub
            End If

            'Se verifica que existe un número destino '
            If Engine.IsPrefixedNumber(objWrt._destinationNumber) = False AndAlso Engine.IsNumber(objWrt._destinationNumber) = False Then
                Engine.ReportError(4045, StringTable.GetString(130084), StringTable.GetString(130140), System.DateTime.Now)
                Exit Sub
            End If

            ' Same append as the direct send. It happens before enqueuing, so the queued text
            ' already includes it.
            If Engine.BaseTag = Engine.LastTag Then
                objWrt._textMessage &= xT
            End If

            ' The destination port goes before the source port here, the reverse of the
            ' SmartMessageRequest constructor.
            objWrt._resultText = objQueue.EnqueueSmartMessage(objWrt._destinationNumber, objWrt._textMessage, objWrt._priority, objWrt._deliveryReport, objWrt._validity, objWrt._destinationPort, objWrt._sourcePort)
            Exit Sub

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(130158) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub UssdCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As UssdRequest = e

        Try
            Engine.ReportPendingError()
            ' The result comes from Engine.VerifyKey with the full command string.
            objWrt._succeeded = Engine.VerifyKey(objWrt._command)
        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(130240) & ex.Message, System.DateTime.Now)
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub GetMessageMemoryCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Dim Cadena As String = Engine.ReadMessageMemory()

            If Cadena.Length > Nothing Then
                ' Matching is case-insensitive through ToUpper. A nonempty name outside the four
                ' leaves _memory at its zero value and records no error.
                Select Case Cadena.ToUpper()
                    Case StringTable.GetString(130292)
                        objWrt._memory = garmeLin.MessageMemory.SM : Exit Sub
                    Case StringTable.GetString(130300)
                        objWrt._memory = garmeLin.MessageMemory.ME : Exit Sub
                    Case StringTable.GetString(130308)
                        objWrt._memory = garmeLin.MessageMemory.MT : Exit Sub
                    Case StringTable.GetString(130316)
                        objWrt._memory = garmeLin.MessageMemory.BM : Exit Sub
                End Select
            Else
                ' Only an empty name records 2001, and only when the engine has not already
                ' recorded an error.
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2001, StringTable.GetString(130324), StringTable.GetString(130396), System.DateTime.Now)
            End If

        Catch ex As Exception
        Finally
            ' Exceptions in this callback are swallowed without a log line. Only an error already
            ' recorded by the engine reaches the caller.
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub SetMessageMemoryCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Dim AT_Comando As String = StringTable.GetString(130414)

            Select Case objWrt._memory
                Case garmeLin.MessageMemory.SM
                    AT_Comando = StringTable.GetString(130422)
                Case garmeLin.MessageMemory.ME
                    AT_Comando = StringTable.GetString(130430)
                Case garmeLin.MessageMemory.MT
                    AT_Comando = StringTable.GetString(130438)
                Case garmeLin.MessageMemory.BM
                    AT_Comando = StringTable.GetString(130446)
            End Select

            ' Only the four memory strings are sent. A MessageMemory outside SM, ME, MT and BM
            ' keeps the initial string and ends in 2003, unless that string equals one of the
            ' four.
            If AT_Comando = StringTable.GetString(130454) OrElse AT_Comando = StringTable.GetString(130462) _
                OrElse AT_Comando = StringTable.GetString(130470) OrElse AT_Comando = StringTable.GetString(130478) Then
                ' A false return from SetMessageMemory records 2002 even when the engine has
                ' already recorded an error.
                If Not Engine.SetMessageMemory(AT_Comando) Then Engine.ReportError(2002, StringTable.GetString(130486), StringTable.GetString(130564), System.DateTime.Now)
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2003, StringTable.GetString(130582), StringTable.GetString(130646), System.DateTime.Now)
            End If

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub ConnectCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            ' OpenPort's result becomes the return value of Connect. An exception is swallowed and
            ' leaves it False.
            objWrt._succeeded = Engine.OpenPort()
        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub DisconnectCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            ' ClosePort's result becomes the return value of Disconnect. An exception leaves it
            ' False.
            objWrt._succeeded = Engine.ClosePort()
        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub IsConnectedCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            ' IsConnected asks the engine through the same serialized path, so it waits behind any
            ' running request.
            objWrt._succeeded = Engine.CheckConnection()

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub ManufacturerCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Dim Cadena As String = Engine.ReadManufacturer()

            If Cadena.Length > Nothing Then
                objWrt._text = Cadena
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2005, StringTable.GetString(130664), StringTable.GetString(130728), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(130746) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub ModelCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Dim Cadena As String = Engine.ReadModel()

            If Cadena.Length > Nothing Then
                objWrt._text = Cadena
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2006, StringTable.GetString(130800), StringTable.GetString(130850), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(130868) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub ImeiCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()

            Dim Cadena As String = Engine.FetchPrimary()

            If Cadena.Length > Nothing Then
                objWrt._text = Cadena
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2007, StringTable.GetString(130908), StringTable.GetString(130956), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(130974) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub ImsiCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Dim Cadena As String = Engine.FetchAlternate()

            If Cadena.Length > Nothing Then
                objWrt._text = Cadena
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2029, StringTable.GetString(131012), StringTable.GetString(131072), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131090) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub RevisionCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()

            Dim Cadena As String = Engine.FetchBackup()

            If Cadena.Length > Nothing Then
                objWrt._text = Cadena
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2008, StringTable.GetString(131128), StringTable.GetString(131202), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131220) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub SignalStrengthCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            objWrt._numericValue = -1

            Engine.ReportPendingError()

            Dim calidad As Integer = Engine.ReadSignalStrength()

            ' A reading of 99 from ReadSignalStrength is treated as no reading, and -1 is then returned.
            ' Otherwise the property returns Engine.SignalPercent, not the raw value.
            If calidad <> 99 Then
                objWrt._numericValue = Engine.SignalPercent
            Else
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(3001, StringTable.GetString(131266), StringTable.GetString(131356), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131374) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub SignalStrengthDBCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            ' Starting at 99 makes a thrown exception return the same value as no reading.
            objWrt._numericValue = 99

            Engine.ReportPendingError()

            Dim calidad As Integer = Engine.ReadSignalStrength()

            ' The raw level is returned unchanged, including 99.
            objWrt._numericValue = calidad
            If calidad = 99 Then
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(3001, StringTable.GetString(131432), StringTable.GetString(131522), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131540) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub GetSmscCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()

            Dim Cadena As String = Engine.ReadServiceCentre()

            objWrt._text = Cadena

            ' An empty SMSC records 2024, and the empty string is still returned.
            If Cadena.Length = Nothing Then
                If Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2024, StringTable.GetString(131602), StringTable.GetString(131662), System.DateTime.Now)
            End If

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131680) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub SetSmscCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()

            ' Nothing is sent to SetServiceCentre as an empty string.
            If objWrt._text Is Nothing Then objWrt._text = ""

            If Engine.SetServiceCentre(objWrt._text) = False AndAlso Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2025, StringTable.GetString(131718), StringTable.GetString(131760), System.DateTime.Now)

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131778) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub NetworkCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()

            Dim Cadena As String = Engine.ReadNetworkName()

            objWrt._text = Cadena

            If Cadena.Length = Nothing AndAlso Engine.CurrentErrorCode = Nothing Then Engine.ReportError(3009, StringTable.GetString(131816), StringTable.GetString(131888), System.DateTime.Now)

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(131906) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub BatteryLevelCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            ' The reset to -1 keeps a failed read from returning the previous value. A negative
            ' result records 2026.
            Engine.StatusCode = -1
            Engine.ReadStatusCode()
            If Engine.StatusCode < Nothing AndAlso Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2026, StringTable.GetString(131950), StringTable.GetString(132018), System.DateTime.Now)
            ' On an exception this line is skipped and the property returns 0.
            objWrt._numericValue = Engine.StatusCode

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(132036) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub OwnNumberCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()

            ' Clearing it first means an empty VersionText after ReadVersion signals that nothing
            ' was read.
            Engine.VersionText = ""
            Engine.ReadVersion()

            If Engine.VersionText.Length <= Nothing AndAlso Engine.CurrentErrorCode = Nothing Then Engine.ReportError(2027, StringTable.GetString(132090), StringTable.GetString(132138), System.DateTime.Now)
            objWrt._text = Engine.VersionText

        Catch ex As Exception
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(132156) & ex.Message, System.DateTime.Now)
            Exit Sub
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub CommandCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            ' A Nothing command makes Trim throw. The exception is swallowed and Command returns
            ' Nothing.
            Dim ATCommand As String = objWrt._text.Trim
            objWrt._text = ""
            ' Every nonempty command is sent ending in a carriage return or in Ctrl-Z (Chr(26)).
            ' Ctrl-Z ends message text in text-mode sending and must not get a carriage return
            ' after it. Example: "AT" is sent as "AT" & Chr(13).
            If ATCommand.Length > Nothing AndAlso ATCommand.EndsWith(Chr(13)) = False _
                    AndAlso ATCommand.EndsWith(Chr(26)) = False Then ATCommand &= Chr(13)
            Engine.ReportPendingError()
            ' An empty command returns an empty string without touching the modem.
            If ATCommand.Length <= Nothing Then Exit Sub

            objWrt._text = Engine.SendCommand(ATCommand)

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub DeliveryReportCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            ' The same flag also goes to Engine._collectDeliveryReports. Each indication setter passes its
            ' own selector to ApplyIndicationSettings: 1 for new messages, 2 for delivery reports,
            ' 3 for auto-delete.
            Engine.DeliveryReportEnabled = objWrt._enabled
            Engine._collectDeliveryReports = objWrt._enabled
            Engine.ApplyIndicationSettings(2)

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub NewMessageIndicationCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            ' Only BlockedAddress blocks this setting, with 5015. NewUSSDIndication also refuses
            ' DisabledStatus.
            If Engine.BaseTag = Engine.BlockedAddress Then
                Engine.ReportError(5015, Engine.XorWithRandomKey(StringTable.GetString(132222)), StringTable.GetString(132280), System.DateTime.Now)
                Exit Sub
            End If
            Engine._newMessageIndication = objWrt._enabled
            Engine.ApplyIndicationSettings(1)

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub


    Private Sub AutoDeleteNewMessageCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Engine._autoDeleteNewMessage = objWrt._enabled
            Engine.ApplyIndicationSettings(3)

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

    Private Sub IncomingCallIndicationCallback(ByVal e As Object, ByVal timedOut As Boolean)

        Dim objWrt As CallState = e

        Try
            Engine.ReportPendingError()
            Engine._incomingCallIndication = objWrt._enabled
            ' Incoming call indication uses RefreshStatus, not ApplyIndicationSettings.
            Engine.RefreshStatus()

        Catch ex As Exception
        Finally
            objWrt._isBusy = False
            Engine.ResponseSignal.Set()
        End Try

    End Sub

#Region "Rutinas de Soporte - ""Support Routines"" "


    Friend Sub RaisePendingException()

        ' An empty PendingErrorType means there is nothing to throw. The type is compared
        ' upper-cased against StringTable entries to pick the exception class. Each message
        ' carries CurrentErrorCode and CurrentErrorText. A type that matches none of the entries throws
        ' nothing. Nearly every public member ends with this call, so errors from its callback
        ' surface on the caller's thread.
        If Engine.PendingErrorType.Length <= Nothing Then Exit Sub
        Dim errorType As String = Engine.PendingErrorType.ToUpper

        If errorType = StringTable.GetString(132298) Then Throw New GeneralException(StringTable.GetString(132316) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132332) & Engine.CurrentErrorText)
        If errorType = StringTable.GetString(132340) Then Throw New SMSSendException(StringTable.GetString(132358) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132374) & Engine.CurrentErrorText)
        If errorType = StringTable.GetString(132382) Then Throw New SMSReadException(StringTable.GetString(132400) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132416) & Engine.CurrentErrorText)
        If errorType = StringTable.GetString(132424) Then Throw New SMSDeleteException(StringTable.GetString(132446) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132462) & Engine.CurrentErrorText)

        If errorType = StringTable.GetString(132470) Then Throw New WapPushException(StringTable.GetString(132488) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132504) & Engine.CurrentErrorText)
        If errorType = StringTable.GetString(132512) Then Throw New vCardException(StringTable.GetString(132526) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132542) & Engine.CurrentErrorText)
        If errorType = StringTable.GetString(132550) Then Throw New vCalendarException(StringTable.GetString(132572) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132588) & Engine.CurrentErrorText)
        If errorType = StringTable.GetString(132596) Then Throw New SmartMessageException(StringTable.GetString(132624) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132640) & Engine.CurrentErrorText)

        If errorType = StringTable.GetString(132648) Then Throw New PictureSMSException(StringTable.GetString(132680) & Engine.CurrentErrorCode.ToString & StringTable.GetString(132696) & Engine.CurrentErrorText)

    End Sub

#Region "Métodos de Verificación - ""Verification Methods"" "


    Private Function HashText(ByVal text As String) As String

        Dim hashBytes() As Byte
        HashText = ""

        Try
            ' UnicodeEncoding hashes the UTF-16 little-endian bytes of the text. The same text
            ' hashed as ASCII or UTF-8 would give a different result.
            Dim encoder As New System.Text.UnicodeEncoding
            Dim hasher As New System.Security.Cryptography.MD5CryptoServiceProvider
            hashBytes = hasher.ComputeHash(encoder.GetBytes(text))
            ' MD5 yields 16 bytes. BitConverter.ToString renders them as uppercase hex pairs
            ' joined by hyphens before the Replace runs.
            HashText = BitConverter.ToString(hashBytes).Replace(StringTable.GetString(132704), "")
        Catch excn1 As Exception
            ' MD5CryptoServiceProvider throws when Windows enforces FIPS-approved algorithms. The
            ' failure is logged and an empty string is returned, so construction of SMS does not
            ' fail here.
            Engine.Logger.WriteTimestampedLine(StringTable.GetString(132710) & excn1.Message, System.DateTime.Now)
            HashText = ""
        End Try

    End Function


#End Region

#End Region


#Region " Dispose "

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        ' Only Engine is disposed, and it is set to Nothing, so members called afterwards fail on
        ' that Nothing reference.
        If Not Me._disposed Then
            If disposing Then
                If Not (Me.Engine Is Nothing) Then
                    Engine.Dispose()
                    Engine = Nothing
                End If
            End If
        End If
        ' The class is marked disposed on every path, so a second Dispose does nothing.
        Me._disposed = True

    End Sub

#Region " IDisposable Support "

    Private _disposed As Boolean = False

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

#Region "Clases de Soporte - ""Support Classes"""

    ''' <summary>
    ''' One instance per request carries input and result between the caller and its pool callback.
    ''' _isBusy starts True and is cleared only in the callback's Finally block.
    ''' </summary>
    Private Class CallState
        Friend _isBusy As Boolean = True
        Friend _succeeded As Boolean = False
        Friend _memory As MessageMemory
        Friend _text As String = ""
        Friend _numericValue As Integer
        Friend _enabled As Boolean = False
    End Class

    ''' <summary>
    ''' Captures the send settings at call time. Priority defaults to Normal when omitted.
    ''' </summary>
    Private Class SmsRequest
        Friend _isBusy As Boolean = True
        Friend _destinationNumber As String = ""
        Friend _textMessage As String = ""
        Friend _alertMessage As Boolean = False
        Friend _dataCoding As Integer
        Friend _longMessageMode As Integer
        Friend _deliveryReport As Boolean
        Friend _validity As Integer
        Friend _resultText As String = ""
        Friend _priority As Integer

        Public Sub New(ByVal destinationNumber As String, ByVal textMessage As String, ByVal alertMessage As Boolean, ByVal dataCoding As Integer, ByVal longMessageMode As Integer, ByVal deliveryReport As Boolean, ByVal validity As Integer, Optional ByVal priority As Integer = QueuePriority.Normal)
            _destinationNumber = destinationNumber
            _textMessage = textMessage
            _alertMessage = alertMessage
            _dataCoding = dataCoding
            _longMessageMode = longMessageMode
            _deliveryReport = deliveryReport
            _validity = validity
            _priority = priority
        End Sub
    End Class

    ''' <summary>
    ''' The constructor takes the source port before the destination port.
    ''' </summary>
    Private Class SmartMessageRequest
        Friend _isBusy As Boolean = True
        Friend _destinationNumber As String = ""
        Friend _textMessage As String = ""
        Friend _deliveryReport As Boolean
        Friend _validity As Integer
        Friend _resultText As String = ""
        Friend _sourcePort As Integer = 0
        Friend _destinationPort As Integer = 0
        Friend _priority As Integer

        Public Sub New(ByVal destinationNumber As String, ByVal textMessage As String, ByVal deliveryReport As Boolean, ByVal validity As Integer, ByVal sourcePort As Integer, ByVal destinationPort As Integer, Optional ByVal priority As Integer = QueuePriority.Normal)
            _destinationNumber = destinationNumber
            _textMessage = textMessage
            _deliveryReport = deliveryReport
            _validity = validity
            _sourcePort = sourcePort
            _destinationPort = destinationPort
            _priority = priority
        End Sub
    End Class

    ''' <summary>
    ''' Holds the full AT command line to send, already wrapped by the caller.
    ''' </summary>
    Private Class UssdRequest
        Friend _isBusy As Boolean = True
        Friend _command As String = ""
        Friend _succeeded As Boolean = False

        Public Sub New(ByVal command As String)
            _command = command
        End Sub
    End Class

#End Region

#Region "Enumeraciones Obsoletas - ""Obsolete Enums"""
    ''' <summary>
    ''' The second Obsolete argument, True, makes any use of these enums a compile error.
    ''' </summary>
    <Obsolete("garmeLin.SMS.EnumBaudRate enumerator was obsoleted in version 1.1. Use garmeLin.BaudRate instead", True)> Public Enum EnumBaudRate As Integer
        BaudRate_110 = 110
        BaudRate_300 = 300
        BaudRate_1200 = 1200
        BaudRate_2400 = 2400
        BaudRate_4800 = 4800
        BaudRate_9600 = 9600
        BaudRate_14400 = 14400
        BaudRate_19200 = 19200
        BaudRate_38400 = 38400
        BaudRate_57600 = 57600
        BaudRate_115200 = 115200
        BaudRate_230400 = 230400
        BaudRate_460800 = 460800
        BaudRate_921600 = 921600
    End Enum
    <Obsolete("garmeLin.SMS.EnumDataBits enumerator was obsoleted in version 1.1. Use garmeLin.DataBits instead", True)> Public Enum EnumDataBits As Integer
        Four = 4
        Five = 5
        Six = 6
        Seven = 7
        Eight = 8
    End Enum
    <Obsolete("garmeLin.SMS.EnumEncoding enumerator was obsoleted in version 1.1. Use garmeLin.Encoding instead", True)> Public Enum EnumEncoding As Integer
        GSM_Default_7Bit = 0
        ANSI_8Bit = 1
        Unicode_16Bit = 2
    End Enum
    <Obsolete("garmeLin.SMS.EnumFlowControl enumerator was obsoleted in version 1.1. Use garmeLin.FlowControl instead", True)> Public Enum EnumFlowControl As Integer
        None = 0
        RTS_CTS = 1
        Xon_Xoff = 2
    End Enum
    <Obsolete("garmeLin.SMS.EnumLogType enumerator was obsoleted in version 1.1. Use garmeLin.LogType instead", True)> Public Enum EnumLogType As Integer
        NoLog = 0
        ErrorLog = 1
        ErrorEventLog = 2
    End Enum
    <Obsolete("garmeLin.SMS.EnumLongMessage enumerator was obsoleted in version 1.1. Use garmeLin.LongMessage instead", True)> Public Enum EnumLongMessage As Integer
        Truncate = 0
        SimpleSplit = 1
        FormattedSplit = 2
        Concatenate = 3
    End Enum
    <Obsolete("garmeLin.SMS.EnumMessageMemory enumerator was obsoleted in version 1.1. Use garmeLin.MessageMemory instead", True)> Public Enum EnumMessageMemory As Integer
        SM = 0
        [ME] = 1
        MT = 2
    End Enum
    <Obsolete("garmeLin.SMS.EnumParity enumerator was obsoleted in version 1.1. Use garmeLin.Parity instead", True)> Public Enum EnumParity As Integer
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum
    <Obsolete("garmeLin.SMS.EnumQueuePriority enumerator was obsoleted in version 1.1. Use garmeLin.QueuePriority instead", True)> Public Enum EnumQueuePriority As Integer
        High = 1
        Normal = 2
        Low = 3
    End Enum
    <Obsolete("garmeLin.SMS.EnumStopBits enumerator was obsoleted in version 1.1. Use garmeLin.StopBits instead", True)> Public Enum EnumStopBits As Integer
        One = 1
        Two = 2
        OnePointFive = 3
    End Enum
    <Obsolete("garmeLin.SMS.EnumUSSDStatus enumerator was obsoleted in version 1.1. Use garmeLin.USSDStatus instead", True)> Public Enum EnumUSSDStatus As Integer
        NoFurtherUserActionRequired = 0
        FurtherUserActionRequired = 1
        USSDTerminatedByNetwork = 2
        OtherLocalClientHasResponded = 3
        OperationNotSupported = 4
        NetworkTimeout = 5
    End Enum

#End Region

#Region "Delegados - ""Delegates"""

    ''' <summary>
    ''' Events raised by this class pass the SMS instance as sender.
    ''' </summary>
    Public Delegate Sub NewDeliveryReportEventHandler(ByVal sender As Object, ByVal e As NewDeliveryReportEventArgs)
    Public Delegate Sub NewIncomingCallEventHandler(ByVal sender As Object, ByVal e As NewIncomingCallEventArgs)
    Public Delegate Sub NewMessageReceivedEventHandler(ByVal sender As Object, ByVal e As NewMessageReceivedEventArgs)
    Public Delegate Sub NewUSSDReceivedEventhandler(ByVal sender As Object, ByVal e As NewUSSDReceivedEventArgs)
    Public Delegate Sub QueuePictureSMSSendingEventHandler(ByVal sender As Object, ByVal e As QueuePictureSMSSendingEventArgs)
    Public Delegate Sub QueuePictureSMSSentEventHandler(ByVal sender As Object, ByVal e As QueuePictureSMSSentEventArgs)
    Public Delegate Sub QueueSMSSendingEventHandler(ByVal sender As Object, ByVal e As QueueSMSSendingEventArgs)
    Public Delegate Sub QueueSMSSentEventHandler(ByVal sender As Object, ByVal e As QueueSMSSentEventArgs)
    Public Delegate Sub QueueSmartMessageSendingEventHandler(ByVal sender As Object, ByVal e As QueueSmartMessageSendingEventArgs)
    Public Delegate Sub QueueSmartMessageSentEventHandler(ByVal sender As Object, ByVal e As QueueSmartMessageSentEventArgs)
    Public Delegate Sub QueueVCalendarSendingEventHandler(ByVal sender As Object, ByVal e As QueueVCalendarSendingEventArgs)
    Public Delegate Sub QueueVCalendarSentEventHandler(ByVal sender As Object, ByVal e As QueueVCalendarSentEventArgs)
    Public Delegate Sub QueueVCardSendingEventHandler(ByVal sender As Object, ByVal e As QueueVCardSendingEventArgs)
    Public Delegate Sub QueueVCardSentEventHandler(ByVal sender As Object, ByVal e As QueueVCardSentEventArgs)
    Public Delegate Sub QueueWapPushSendingEventHandler(ByVal sender As Object, ByVal e As QueueWapPushSendingEventArgs)
    Public Delegate Sub QueueWapPushSentEventHandler(ByVal sender As Object, ByVal e As QueueWapPushSentEventArgs)

#End Region


End Class


End Namespace
