Option Explicit On 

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

    'Will send the push to WAP push port 2948 from port 9200.
    Private _objPort As PortMessage

    Friend Sub New(ByRef SMS_Class As SMS)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
        _objPort = New PortMessage(SMS_Class, "WapPush", "WAP push message", QueueItemKind.WapPush, 9200, 2948, 10005, 10006, 10007)
    End Sub

    'Assigns (or retrieves) the destination of the push message.
    Public Property Destination() As String Implements IWapPush.Destination
        Get
            _objSend.ReportPendingError()
            Return vDestination
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            vDestination = _objPort._CheckDestination(Value, 10001)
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
            Return _GetPush(vText, vURL, vAction, vCreated, vExpiry).Length <= 133
        End Get
    End Property

    'Sends the push message
    Public Function Send() As String Implements IWapPush.Send
        Return _Run(QueuePriority.Normal, False)
    End Function

    'Sends the push message to the SMS queue
    Public Function SendToQueue() As String Implements IWapPush.SendToQueue
        Return _Run(QueuePriority.Normal, True)
    End Function

    'Sends the push message to the SMS queue with the priority given
    Public Function SendToQueue(ByVal Priority As QueuePriority) As String Implements IWapPush.SendToQueue
        Return _Run(CInt(Priority), True)
    End Function

    'Sends the push built from the properties as they are now
    Private Function _Run(ByVal Priority As Integer, ByVal ToQueue As Boolean) As String
        Dim strText As String = vText, strURL As String = vURL, strExpiry As String = vExpiry
        Dim intAction As WapPushAction = vAction, dtCreated As Date = vCreated
        Return _objPort.Run(vDestination, Priority, ToQueue, Function() _GetPush(strText, strURL, intAction, dtCreated, strExpiry))
    End Function

    'Builds the push as octets: WSP push header (content type SI with charset UTF-8), then the WBXML
    'service indication with its href, action, created and si-expires attributes and the text.
    Private Function _GetPush(ByVal strText As String, ByVal strURL As String, ByVal Action As WapPushAction, ByVal Created As Date, ByVal Expiry As String) As String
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

        strPush &= ChrW(5 + CInt(Action))
        If Created <> Nothing Then strPush &= ChrW(&HA) & _Date(Created)
        If Expiry.Length > 0 Then strPush &= ChrW(&H10) & _Date(CDate(Expiry))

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

End Class

End Namespace
