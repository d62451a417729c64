' Holds the state and setup of a modem driven over a serial port. The constructor builds the
' message collections, wait signals and character lookup tables, applies default 9600-baud 8N1
' settings through ConfigurePort and attaches OnDataReceived to the port's DataReceived event.
' Errors go through ReportError, which keeps a single pending error in CurrentErrorCode and its
' text and shifts it to the Previous fields only when a code of 0 clears it; ReportPendingError
' does that clearing. NormalizeNumber, ParseHex and IsPortAvailable are helpers for cleaning
' number text, reading hex fields and checking a port name against the system's port list.
Imports System.Threading
Imports System.IO.Ports

Namespace SerialDevice
    Partial Friend Class SerialModem
        Implements IDisposable

        '-----------------------------------
        ' Common
        '-----------------------------------

        ' Pointer to application's licensing object
        Friend License As garmeLin.License

        Private _disposed As Boolean

        ''' <summary>
        ''' Shared, so this flag and SharedState below are common to every SerialModem instance
        ''' rather than kept per modem.
        ''' </summary>
        Friend Shared _initialized As Boolean = False
        Friend Shared SharedState As TrayNotifierApp.TrayNotifier = Nothing

        ' Events
        Friend Event MessageReceived As MessageReceivedHandler
        Friend Event DeliveryReportReceived As DeliveryReportHandler
        Friend Event IncomingCall As IncomingCallHandler
        Friend Event UssdReceived As UssdReceivedHandler

        Friend _protocol As Protocols.ModemProtocol
        Friend _deviceModel As String
        Friend _serviceCenter As String
        Friend Version As FileVersionInfo
        Friend _assemblyFolder As String
        Friend _showErrors As Boolean
        Friend _newMessageIndication As Boolean
        Friend IsMultipartEnabled As Boolean
        Friend _collectDeliveryReports As Boolean
        Friend _incomingCallIndication As Boolean
        Friend _newUssdIndication As Boolean
        Friend _autoDeleteNewMessage As Boolean
        Friend CurrentErrorText As String
        Friend PreviousErrorText As String
        Friend PreviousErrorCode As Long
        Friend LastErrorDetail As String
        Friend PreviousText As String
        Friend ResponseTimeout As Integer
        Friend _portOpened As Boolean
        Friend FullMode As Boolean
        Friend BaseTag As String
        Friend ModemModel As String
        Friend _portName As String
        Friend _baudRate As Integer
        Friend _parity As Parity
        Friend _dataBits As Integer
        Friend _stopBits As StopBits
        Friend _handshake As Handshake
        ''' <summary>
        ''' ConfigurePort copies these buffer sizes and timeouts onto the port; with 750 ms
        ''' timeouts, a blocking read or write that does not finish in that time throws
        ''' TimeoutException.
        ''' </summary>
        Private Const ReadBufferSize As Integer = 4096
        Private Const WriteBufferSize As Integer = 1024
        Private Const ReadTimeoutMs As Integer = 750
        Private Const WriteTimeoutMs As Integer = 750
        ''' <summary>
        ''' A threshold of 1 lets the port raise DataReceived as soon as at least one byte is
        ''' waiting.
        ''' </summary>
        Private Const ReceivedThreshold As Integer = 1
        ''' <summary>
        ''' Set as the port's NewLine, so line-based reads and writes on the port end at a bare LF
        ''' with no CR.
        ''' </summary>
        Private Const TERMINATION_CHARACTER As String = vbLf
        Friend _bytesReceived As Long
        Friend _lastResponse As String
        Private _backupPort As SerialPort
        Friend PostOpenDelayMs As Integer
        Private Const StepDelayMs As Integer = 25
        Private Const RightBraceCode As Integer = 125
        Friend _phoneNumber As String
        Friend _modemInitString As String
        Friend Manufacturer As String
        Friend Model As String
        Friend BackupResult As String
        Friend PrimaryResult As String
        Friend AltResult As String
        Friend StatusCode As Integer
        Friend VersionText As String
        Friend _pin As String
        Friend StatusDetail As String
        Friend _errorCode As Long
        Friend _disableCheckPin As Boolean
        Friend SerialNumber As String
        Friend SignalStrengthDbm As Integer
        Friend SignalPercent As Integer
        Friend ServiceCentreNumber As String
        Friend ServiceCentreType As String
        Friend ServiceCentrePart As String
        Friend ValidityIndex As Integer
        Friend HasResult As Boolean
        Friend SignalLevel As Integer
        Friend ResultCount As Integer
        Friend DelayMs As Integer
        Friend MaxRetries As Integer
        Friend IsReady As Boolean
        Friend MessageLimit As Long
        Friend MessageCount As Long
        Friend _lastErrorCode As Long
        Friend LastTag As String
        Friend DisabledStatus As String
        Friend AlternateUssdChannel As String
        Friend UssdChannel As String
        Friend BlockedAddress As String
        Private _pendingText As String
        Private _pendingNumber As String
        Private _pendingReference As String
        Private _pendingData As String
        Private _pendingReply As String
        Private _pendingCommand As String
        Private _isWaiting As Boolean
        Friend WaitCount As Integer
        Friend WaitSeconds As Double
        Friend LastActivity As Date
        Friend _busy As Boolean
        Friend _inboxMessages As Collection
        Friend PartialMessages As Collection
        Friend ReceivedMessages As Collection
        Private _currentCommand As String
        Friend IsSending As Boolean
        Friend IsReceiving As Boolean
        Friend _sawPromptResponse As Boolean
        Friend CloseAfterSend As Boolean
        ' Exception type for RaisePendingException; "" when nothing is pending
        Friend PendingErrorType As String = ""
        Friend ModeSeed As String = ""
        ' Stand in for CR and LF in stored error text, as FileLogWriter writes them
        Private Const CRRETURN As String = "Chr(13)"
        Private Const LFRETURN As String = "Chr(10)"
        ' The licence sets RegistrationState to RegisteredState once registered
        Friend RegistrationState As Boolean = False
        Friend ReadOnly RegisteredState As Boolean = True
        Friend SelectedIndex As Integer
        Friend EncodingBits As Integer = 7
        Friend LongMessageMode As Integer
        Friend DeliveryReportEnabled As Boolean
        Friend SmartErrorCode As Long
        Friend SmartErrorText As String = ""

#Region "WAP PUSH"
        '-----------------------------------
        ' WAP PUSH
        '-----------------------------------
        Private Const SharpSIndex As Integer = 30
        Private Const CharReadTimeout As Integer = 1000

        '1F0B
        '0616
        '2432
        '0B84
        '23F0
        '2525
        '0603
        '2F2F4F4D412F5750562F000000
        '01AE81EA
        '02968000
        '01AF
        '02A5
        '0584
        Private Const TERMINATOR_MSG1 As String = "05" '1
        Private Const TERMINATOR_PREFIX As String = "0B84" '2 
        Private Const TERMINATOR_PORT As String = "23F0" '3 
        Private Const TERMINATOR_APPWSP As String = "25" '4 (APP)
        Private Const TERMINATOR_VCAL As String = "06" '5
        Private Const TERMINATOR_URL2 As String = "03AE81EA" '4 
        Private Const TERMINATOR_APP As String = "AF" '1 (APP)
        Private Const TERMINATOR_WSP_CONTENTLENGTH As String = "82" '1
        Private Const TERMINATOR_TEXTPLAIN As String = "B484" ' 

#End Region

#Region "Versions"
        Friend Const VERSION_UDH As String = "GENERAL"
        Friend Const VERSION_SMS As String = "SMSSEND"
        Friend Const VERSION_SMSREADER As String = "SMSREAD"
        Friend Const VERSION_SMSDELETE As String = "SMSDELETE"
        Friend Const VERSION_WAPPUSH As String = "WAPPUSH"
        Friend Const VERSION_VCARD As String = "VCARD"
        Friend Const VERSION_VCALENDAR As String = "VCALENDAR"
        Friend Const VERSION_SMARTMESSAGE As String = "SMARTMESSAGE"
        Friend Const VERSION_PICTURE As String = "PICTUREMESSAGE"
#End Region

        ' Databases
        Private _letterMap As Hashtable
        Private _charToIndex As Hashtable
        Private _symbolToCode As Hashtable
        Private _indexToChar As Hashtable
        Private _codeToSymbol As Hashtable
        Private _sentTable As Hashtable
        Private _reverseLetterMap As Hashtable

        ' Thread Synchronization
        Friend ResponseSignal As AutoResetEvent
        Private IncomingCallsFinished As AutoResetEvent
        Private ReceivedMessagesFinished As AutoResetEvent
        Private MessageIndicationsFinished As AutoResetEvent
        Private _deleteSignal As AutoResetEvent
        Private StoredReportsFinished As AutoResetEvent
        Private UssdFinished As AutoResetEvent
        Private DeliveryReportsFinished As AutoResetEvent

        Private Const intEvent_Msg As Integer = 1


        ''' <summary>
        ''' Only prepares objects and settings: the SerialPort is configured here but not opened.
        ''' </summary>
        Friend Sub New()
            _queueLock = New Collection
            PartialMessagesLock = New Collection
            PartialMessages = New Collection
            _inboxMessages = New Collection
            _readMessageParts = New Collection
            _responseBuffer = New Buffers.MessageBuckets
            ' ResponseSignal starts unsignalled, so a WaitOne on it blocks until something calls
            ' Set; as an AutoResetEvent, each Set releases one waiter and then resets itself.
            ResponseSignal = New AutoResetEvent(False)
            ' The drain gates start open, so the first drain can run
            IncomingCallsFinished = New AutoResetEvent(True)
            ReceivedMessagesFinished = New AutoResetEvent(True)
            MessageIndicationsFinished = New AutoResetEvent(True)
            DeliveryReportPdusFinished = New AutoResetEvent(True)
            StoredReportsFinished = New AutoResetEvent(True)
            UssdFinished = New AutoResetEvent(True)
            DeliveryReportsFinished = New AutoResetEvent(True)
            ' Every Hashtable is created before any Fill or Build call below runs, so those
            ' methods find their tables ready to add to.
            _letterMap = New Hashtable : _reverseLetterMap = New Hashtable : _charToIndex = New Hashtable
            _symbolToCode = New Hashtable : _indexToChar = New Hashtable : _codeToSymbol = New Hashtable
            FillLetterMap()
            BuildReverseMap()
            FillCharToIndex()
            FillSymbolToCode()
            FillIndexToChar()
            FillCodeToSymbol()
            ' Defaults are COM1, 9600 baud, no parity, 8 data bits, one stop bit and no handshake;
            ' ConfigurePort copies them onto the SerialPort created on the next line.
            _portName = "COM1" : _baudRate = 9600 : _parity = Parity.None : _dataBits = 8 : _stopBits = StopBits.One : _handshake = Handshake.None
            objComm = New SerialPort
            ConfigurePort()
            ' SerialPort raises DataReceived on a secondary thread, so OnDataReceived does not run
            ' on the thread that built this object.
            AddHandler objComm.DataReceived, AddressOf OnDataReceived
            ' Version and _assemblyFolder both come from the executing assembly's file, so the
            ' folder is wherever that file sits on disk.
            Version = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
            _assemblyFolder = IO.Path.GetDirectoryName(Version.FileName)
            ' ResponseTimeoutMs of 10000 gives ten seconds; PollIntervalMs and MinSendIntervalMs
            ' are both 100 ms.
            _lockTimeout = 60000 : ResponseTimeoutMs = 10000 : PollIntervalMs = 100 : MinSendIntervalMs = 100
            DelayMs = 1000 : MaxRetries = 1 : PostOpenDelayMs = 1000 : MessageReference = 1
            StatusCode = -1 : SignalStrengthDbm = 99 : SignalPercent = -1
            DefaultStorage = "SM"
            ' These strings start as empty strings rather than Nothing, so methods such as Trim or
            ' Replace can be called on them without a null check.
            CurrentErrorText = "" : ServiceCentrePart = "" : ServiceCentreNumber = "" : ActivationKey = "" : StatusDetail = "" : _modemInitString = "" : _pin = ""
        End Sub

        ' Applies the serial port settings
        Private Sub ConfigurePort()
            objComm.PortName = _portName
            objComm.BaudRate = _baudRate
            objComm.Parity = _parity
            objComm.DataBits = _dataBits
            objComm.StopBits = _stopBits
            objComm.Handshake = _handshake
            ' RtsEnable is set only when the handshake is not RequestToSend, because SerialPort
            ' throws InvalidOperationException if RtsEnable is set under that handshake; with the
            ' default of None, RTS is raised.
            If objComm.Handshake <> IO.Ports.Handshake.RequestToSend Then
                If Logger IsNot Nothing Then
                    Logger.WriteTimestampedLine("RTS is Enabled", Date.Now)
                End If
                objComm.RtsEnable = True
            End If
            If Logger IsNot Nothing Then
                Logger.WriteTimestampedLine("DTR Enabled", Date.Now)
            End If
            ' DTR is raised whatever handshake was chosen.
            objComm.DtrEnable = True
            objComm.ReadBufferSize = ReadBufferSize
            objComm.WriteBufferSize = WriteBufferSize
            objComm.ReadTimeout = ReadTimeoutMs
            objComm.WriteTimeout = WriteTimeoutMs
            Try
                objComm.ReceivedBytesThreshold = ReceivedThreshold
            Catch ex As NotImplementedException
                ' Mono's SerialPort has no ReceivedBytesThreshold
            End Try
            objComm.NewLine = TERMINATION_CHARACTER
        End Sub

        ''' <summary>
        ''' Keeps one pending error. A nonzero code is recorded only while CurrentErrorCode is 0, so
        ''' a later error is dropped while one is pending, but code 0 is always accepted. For
        ''' example, with 1051 pending, ReportError(1060, …) changes nothing, while ReportError(0,
        ''' …) moves 1051 into PreviousErrorCode and sets CurrentErrorCode to 0.
        ''' </summary>
        Friend Sub ReportError(ByVal code As Long, ByVal message As String, ByVal detail As String, ByVal timeStamp As Date)
            Dim errorText As String = ""

            ' Equivalent to code = 0 OrElse CurrentErrorCode = 0.
            If code = 0 OrElse (code <> 0 AndAlso CurrentErrorCode = 0) Then
                If CurrentErrorCode > 0 Then
                    PreviousErrorCode = CurrentErrorCode
                    PreviousErrorText = CurrentErrorText
                End If
                CurrentErrorCode = code
                If code = 0 Then PendingErrorType = ""
                ' The stored text has CR and LF replaced by the CRRETURN and LFRETURN texts, while
                ' the log entry below receives the original message with its line breaks intact.
                CurrentErrorText = message.Replace(vbCr, CRRETURN).Replace(vbLf, LFRETURN)
                LastErrorDetail = detail
                ' Zero and negative codes stop here: they are stored but never logged or shown.
                If Not code > 0 Then
                    Exit Sub
                End If
                Logger.WriteLogEntry(code, message, timeStamp)
                ' When _showErrors is set, the current and previous codes and texts are shown in a
                ' critical message box; any exception from MsgBox is swallowed, so a failure to
                ' show the box does not escape ReportError.
                If _showErrors Then
                    errorText = "HR2(" & CurrentErrorCode.ToString & ")=" & CurrentErrorText & " HRn("
                    If PreviousErrorCode > 0 Then
                        errorText &= " H2R(" & PreviousErrorCode.ToString & ")(" & PreviousErrorText
                    Else
                        errorText &= " H2R is NIL"
                    End If
                    Try
                        MsgBox(errorText, MsgBoxStyle.Critical, "Error")
                    Catch ex As Exception
                    End Try
                End If

            End If
        End Sub

        Friend Sub ReportPendingError()
            ' Only a positive code is cleared. A negative CurrentErrorCode stays in place, and
            ' because ReportError accepts a new nonzero code only when the current one is 0, it
            ' keeps blocking later errors.
            If CurrentErrorCode > 0 Then
                ' Moves a pending error into PreviousErrorCode/PreviousErrorText and sets
                ' CurrentErrorCode to 0; nothing is logged. For example, pending 1051 becomes
                ' PreviousErrorCode 1051 and CurrentErrorCode 0.
                ReportError(0, "", "", Date.Now)
            End If
        End Sub

        ''' <summary>
        ''' Strips selected Unicode subscript digits (U+2080 to U+2084), then trims whitespace. When
        ''' removeSubscriptTwo is set and subscript two occurs, the text is also upper-cased and
        ''' subscripts zero and three are removed as well. For example, "ab₂₃ " becomes "AB₂₃ ",
        ''' then "AB ", then "AB"; text without subscript two keeps its case.
        ''' </summary>
        Friend Function NormalizeNumber(ByVal text As String, ByVal removeSubscriptTwo As Boolean, ByVal removeSubscriptOne As Boolean, ByVal removeSubscriptFour As Boolean) As String
            If removeSubscriptTwo Then
                If InStr(text.ToUpper, ChrW(&H2082)) >= 1 Then
                    text = text.ToUpper.Replace(ChrW(&H2082), "").Replace(ChrW(&H2083), "").Replace(ChrW(&H2080), "")
                Else
                    text = text.Replace(ChrW(&H2082), "")
                End If
            End If
            If removeSubscriptOne Then text = text.Replace(ChrW(&H2081), "")
            If removeSubscriptFour Then text = text.Replace(ChrW(&H2084), "")

            Return text.Trim
        End Function

        ' Value of 2 or 4 hex digits, either case; bad input throws
        Friend Function ParseHex(ByVal hexText As String) As Long
            ' Converts base-16 text, so "1F" gives 31 and "00FF" gives 255.
            Return Convert.ToInt64(hexText, 16)
        End Function

        ''' <summary>
        ''' Compares names case-insensitively after trimming. An exact match succeeds; otherwise a
        ''' listed port that starts with the sought name counts only when the next character is not
        ''' a digit, so searching for COM1 does not match COM10 or COM12.
        ''' </summary>
        Friend Function IsPortAvailable(ByVal portToFind As String) As Boolean
            '' Compare the available ports to the given port
            '' Return if Port is Found
            Dim strPorts() As String
            Dim portEntry As String = ""

            Try
                ' With no ports present, the array is empty, the loop does not run and False is
                ' returned.
                strPorts = SerialPort.GetPortNames()
                For i As Integer = 0 To strPorts.Length - 1
                    portEntry = strPorts(i)

                    ' Compare Ports
                    If portToFind.Trim.ToUpper = portEntry.Trim.ToUpper Then
                        Return True
                    Else
                        ' Mid is 1-based, so position Length + 1 is the first character after the
                        ' prefix; past the end of the entry, Mid returns an empty string, which
                        ' IsNumeric rejects.
                        If portEntry.Trim.ToUpper.StartsWith(portToFind.Trim.ToUpper) AndAlso Not IsNumeric(Mid(portEntry, portToFind.Trim.Length + 1, 1)) Then
                            Return True
                        End If
                    End If

                Next
            Catch ex As Exception
                ' Any failure while listing or comparing ports ends the search with False, so the
                ' result alone cannot tell a failed search from an absent port. The 1051 code is
                ' recorded only if no other error is already pending.
                ReportError(1051, "An Error Occured Searching for Serial Ports", "", Date.Now)
            End Try
            Return False
        End Function
    End Class
End Namespace
