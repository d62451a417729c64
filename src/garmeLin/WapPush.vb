Option Explicit On 

Imports System.Threading
Imports SerialDevice
Imports Resources2

Namespace garmeLin

'Encapsulates a WAP push (service indication) message class.
Public Class WapPush
    Implements IWapPush

    'Will be the destination, text, URL and expiry date of the push message.
    Private vDestination As String = ""
    Private vText As String = ""
    Private vURL As String = ""
    Private vExpiry As String = ""

    'Will be the signal level and creation date of the push message.
    Private vAction As WapPushAction = WapPushAction.SignalMedium
    Private vCreated As Date = Nothing

    'Will be the engine used to send the push message.
    Private _objSend As SerialModem

    'Will be the SMS object that owns this WapPush object.
    Private _objSMS As SMS

    Friend Sub New(ByRef SMS_Class As SMS)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
    End Sub

    'Assigns (or retrieves) the destination of the push message.
    Public Property Destination() As String Implements IWapPush.Destination
        Get
            _objSend.ReportPendingError()
            Return vDestination
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            If Value Is Nothing Then Value = ""
            vDestination = Value.Trim()
            If vDestination.Length = 0 OrElse (Not _objSend.IsPrefixedNumber(vDestination) AndAlso Not _objSend.IsNumber(vDestination)) Then
                vDestination = ""
                _objSend.ReportError(10001, "Invalid destination number", "WapPush.Destination", System.DateTime.Now)
            End If
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the text shown with the push message.
    Public Property Text() As String Implements IWapPush.Text
        Get
            _objSend.ReportPendingError()
            Return vText
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            If Value Is Nothing Then Value = ""
            'Any text is accepted: it is sent in UTF-8
            vText = Value.Trim()
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the absolute URL the push message points to.
    Public Property URL() As String Implements IWapPush.URL
        Get
            _objSend.ReportPendingError()
            Return vURL
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            If Value Is Nothing Then Value = ""
            vURL = Value.Trim()
            If vURL.Length > 0 AndAlso Not Uri.IsWellFormedUriString(vURL, UriKind.Absolute) Then
                vURL = ""
                _objSend.ReportError(10002, "Invalid URL", "WapPush.URL", System.DateTime.Now)
            End If
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the signal level; a value outside the enumeration keeps the previous one.
    Public Property Action() As WapPushAction Implements IWapPush.Action
        Get
            _objSend.ReportPendingError()
            Return vAction
        End Get
        Set(ByVal Value As WapPushAction)
            _objSend.ReportPendingError()
            If [Enum].IsDefined(GetType(WapPushAction), Value) Then
                vAction = Value
            Else
                _objSend.ReportError(10003, "Invalid action", "WapPush.Action", System.DateTime.Now)
            End If
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the creation date; Nothing leaves it out of the message.
    Public Property Created() As Date Implements IWapPush.Created
        Get
            _objSend.ReportPendingError()
            Return vCreated
        End Get
        Set(ByVal Value As Date)
            _objSend.ReportPendingError()
            vCreated = Value
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the expiry date as text; an empty text leaves it out of the message.
    Public Property Expiry() As String Implements IWapPush.Expiry
        Get
            _objSend.ReportPendingError()
            Return vExpiry
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            If Value Is Nothing Then Value = ""
            vExpiry = Value.Trim()
            If vExpiry.Length > 0 AndAlso Not IsDate(vExpiry) Then
                vExpiry = ""
                _objSend.ReportError(10004, "Invalid expiry date", "WapPush.Expiry", System.DateTime.Now)
            End If
            _CheckForError()
        End Set
    End Property

    'True when the encoded push fits one message: 140 octets less the 7 of the port header.
    Public ReadOnly Property IsLengthOK() As Boolean Implements IWapPush.IsLengthOK
        Get
            _objSend.ReportPendingError()
            Return _GetPush(_NewRequest(2, False)).Length <= 133
        End Get
    End Property

    'Sends the push message
    Public Function Send() As String Implements IWapPush.Send
        Return _Run(_NewRequest(2, False))
    End Function

    'Sends the push message to the SMS queue
    Public Function SendToQueue() As String Implements IWapPush.SendToQueue
        Return _Run(_NewRequest(2, True))
    End Function

    'Sends the push message to the SMS queue with the priority given
    Public Function SendToQueue(ByVal Priority As QueuePriority) As String Implements IWapPush.SendToQueue
        Return _Run(_NewRequest(CInt(Priority), True))
    End Function

    Private Function _NewRequest(ByVal Priority As Integer, ByVal ToQueue As Boolean) As SendRequest
        Return New SendRequest With {.Destination = vDestination, .Text = vText, .URL = vURL, .Expiry = vExpiry, _
            .Action = vAction, .Created = vCreated, ._validity = _objSend.Index, _
            ._acknowledge = _objSend.DeliveryReportEnabled, ._priority = Priority, ._toQueue = ToQueue}
    End Function

    'Waits for the engine, runs the request on a pool thread and returns its result
    Private Function _Run(ByVal objParameters As SendRequest) As String
        ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                        New WaitOrTimerCallback(AddressOf _SendTimeout), objParameters, -1, True)
        Do While objParameters.IsPending
            Thread.Sleep(1)
            Call System.Windows.Forms.Application.DoEvents()
        Loop
        _CheckForError()
        Return objParameters._response
    End Function

    'This sub will send the push message, or add it to the SMS queue, and keep the response
    Private Sub _SendTimeout(ByVal state As Object, ByVal timedOut As Boolean)
        Dim objParameters As SendRequest = DirectCast(state, SendRequest)
        Try
            _objSend.ReportPendingError()

            'Validate the license if it has not been validated yet
            If Not _objSend.LicenseValidated Then
                _objSend.License.ValidateLicense(True)
            End If

            If _objSend.BaseTag = _objSend.BlockedAddress OrElse _objSend.BaseTag = _objSend.DisabledStatus Then
                _objSend.ReportError(10005, "Sending WAP push messages is not allowed", "WapPush.Send", System.DateTime.Now)
                Exit Sub
            End If

            If objParameters.Destination.Length <= 0 Then
                _objSend.ReportError(10006, "No destination number", "WapPush.Send", System.DateTime.Now)
                Exit Sub
            End If

            'Push content goes to WAP push port 2948 from port 9200
            If objParameters._toQueue Then
                objParameters._response = _objSMS.objQueue.EnqueueSmartMessage(objParameters.Destination, _GetPush(objParameters), _
                    objParameters._priority, objParameters._acknowledge, objParameters._validity, 2948, 9200, QueueItemKind.WapPush)
                Exit Sub
            End If

            objParameters._response = _objSend.SendSmartMessage(_GetPush(objParameters), objParameters.Destination, _
                objParameters._validity, objParameters._acknowledge, 9200, 2948)

            If objParameters._response.Length <= 0 Then
                If _objSend.SmartErrorCode = 0 AndAlso _objSend.LastError2 = 0 Then
                    _objSend.SmartErrorCode = 10007
                    _objSend.SmartErrorText = "The WAP push message was not sent"
                End If
                If _objSend.SmartErrorCode > 0 Then
                    _objSend.ReportError(_objSend.SmartErrorCode, _objSend.SmartErrorText, "WapPush.Send", System.DateTime.Now)
                End If
            End If
        Catch ex As Exception
            _objSMS._logWriter.WriteTimestampedLine("WapPush.Send: " + ex.Message, System.DateTime.Now)
        Finally
            objParameters.IsPending = False
            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    'Builds the push as octets: WSP push header (content type SI with charset UTF-8), then the WBXML
    'service indication with its href, action, created and si-expires attributes and the text.
    Private Function _GetPush(ByVal objParameters As SendRequest) As String
        Dim strText As String = objParameters.Text
        Dim strURL As String = objParameters.URL
        Dim strToken As String = "0B"
        Dim strPush As String = _Hex("01060403AE81EA02056A0045C6")

        If _objSend.BaseTag = _objSend.LastTag Then
            strText = _objSend.XorWithRandomKey(StringTable.GetString(129170)) + strText
        End If

        If strURL.Length > 0 Then
            'Token 0C stands for "http://" and 0E for "https://"
            If strURL.StartsWith("http://") Then strToken = "0C" : strURL = strURL.Substring(7)
            If strURL.StartsWith("https://") Then strToken = "0E" : strURL = strURL.Substring(8)
            strPush &= _Hex(strToken & "03") & _Octets(strURL) & ChrW(0)
        End If

        strPush &= ChrW(5 + CInt(objParameters.Action))
        If objParameters.Created <> Nothing Then strPush &= ChrW(&HA) & _Date(objParameters.Created)
        If objParameters.Expiry.Length > 0 Then strPush &= ChrW(&H10) & _Date(CDate(objParameters.Expiry))

        Return strPush & _Hex("0103") & _Octets(strText) & _Hex("000101")
    End Function

    'A WBXML opaque date: the digits of yyyyMMddHHmmss in pairs, trailing zero pairs dropped
    Private Shared Function _Date(ByVal dtValue As Date) As String
        Dim strDate As String = dtValue.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        Do While strDate.EndsWith("00")
            strDate = strDate.Substring(0, strDate.Length - 2)
        Loop
        Return ChrW(&HC3) & ChrW(strDate.Length \ 2) & _Hex(strDate)
    End Function

    Private Shared Function _Hex(ByVal strHex As String) As String
        Dim strResult As String = ""
        For i As Integer = 0 To strHex.Length - 2 Step 2
            strResult &= ChrW(Convert.ToInt32(strHex.Substring(i, 2), 16))
        Next
        Return strResult
    End Function

    'UTF-8 octets of the text, one character each
    Private Shared Function _Octets(ByVal strText As String) As String
        Return New String(Array.ConvertAll(System.Text.Encoding.UTF8.GetBytes(strText), Function(b) ChrW(b)))
    End Function

    'Will check to see if there are any errors that needs to be thrown out
    Private Sub _CheckForError()
        _objSMS.RaisePendingException()
    End Sub

    Private Class SendRequest
        'The launched thread is done when the value of this variable is False.
        Friend IsPending As Boolean = True
        Friend Destination, Text, URL, Expiry As String
        Friend Action As WapPushAction
        Friend Created As Date
        Friend _validity, _priority As Integer
        Friend _acknowledge, _toQueue As Boolean
        Friend _response As String = ""
    End Class

End Class

End Namespace
