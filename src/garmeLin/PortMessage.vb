Option Explicit On 

Imports System.Threading
Imports SerialDevice

Namespace garmeLin

'Sends the port-addressed messages of WapPush, vCard and PictureSMS, or adds them to the SMS queue.
Friend Class PortMessage

    'Will be the SMS object that owns the sender and its engine.
    Private _objSMS As SMS
    Private _objSend As SerialModem

    'Will be the class name and the message noun used in error texts, the queue kind, the ports and the error codes.
    Private _name, _noun As String
    Private _kind As QueueItemKind
    Private _sourcePort, _destinationPort, _refusedCode, _noDestinationCode, _notSentCode As Integer

    Friend Sub New(ByVal SMS_Class As SMS, ByVal Name As String, ByVal Noun As String, ByVal Kind As QueueItemKind, _
                   ByVal SourcePort As Integer, ByVal DestinationPort As Integer, _
                   ByVal RefusedCode As Integer, ByVal NoDestinationCode As Integer, ByVal NotSentCode As Integer)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
        _name = Name : _noun = Noun : _kind = Kind
        _sourcePort = SourcePort : _destinationPort = DestinationPort
        _refusedCode = RefusedCode : _noDestinationCode = NoDestinationCode : _notSentCode = NotSentCode
    End Sub

    'The trimmed destination number, or "" with Code recorded when it is no number.
    Friend Function _CheckDestination(ByVal Value As String, ByVal Code As Integer) As String
        If Value Is Nothing Then Value = ""
        Value = Value.Trim()
        If Value.Length = 0 OrElse (Not _objSend.IsPrefixedNumber(Value) AndAlso Not _objSend.IsNumber(Value)) Then
            _objSend.ReportError(Code, "Invalid destination number", _name & ".Destination", System.DateTime.Now)
            Return ""
        End If
        Return Value
    End Function

    'Waits for the engine, runs the request on a pool thread and returns its result.
    'Payload builds the message there, after the checks; an empty one has already been reported.
    Friend Function Run(ByVal Destination As String, ByVal Priority As Integer, ByVal ToQueue As Boolean, ByVal Payload As Func(Of String)) As String
        Dim objParameters As New SendRequest With {.Destination = Destination, .Payload = Payload, _
            ._validity = _objSend.ValidityIndex, ._acknowledge = _objSend.DeliveryReportEnabled, ._priority = Priority, ._toQueue = ToQueue}

        ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                        New WaitOrTimerCallback(AddressOf _SendCallback), objParameters, -1, True)
        Do While objParameters.IsPending
            Thread.Sleep(1)
            Call System.Windows.Forms.Application.DoEvents()
        Loop
        _objSMS.RaisePendingException()
        Return objParameters._response
    End Function

    'This sub will send the message, or add it to the SMS queue, and keep the response
    Private Sub _SendCallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim objParameters As SendRequest = DirectCast(state, SendRequest)
        Dim strPayload As String
        Try
            _objSend.ReportPendingError()

            'Validate the license if it has not been validated yet
            If Not _objSend.LicenseValidated Then
                _objSend.License.ValidateLicense(True)
            End If

            If _objSend.BaseTag = _objSend.BlockedAddress OrElse _objSend.BaseTag = _objSend.DisabledStatus Then
                _objSend.ReportError(_refusedCode, "Sending " & _noun & "s is not allowed", _name & ".Send", System.DateTime.Now)
                Exit Sub
            End If

            If objParameters.Destination.Length <= 0 Then
                _objSend.ReportError(_noDestinationCode, "No destination number", _name & ".Send", System.DateTime.Now)
                Exit Sub
            End If

            strPayload = objParameters.Payload()
            If strPayload.Length <= 0 Then Exit Sub

            If objParameters._toQueue Then
                objParameters._response = _objSMS.objQueue.EnqueueSmartMessage(objParameters.Destination, strPayload, _
                    objParameters._priority, objParameters._acknowledge, objParameters._validity, _destinationPort, _sourcePort, _kind)
                Exit Sub
            End If

            objParameters._response = _objSend.SendSmartMessage(strPayload, objParameters.Destination, _
                objParameters._validity, objParameters._acknowledge, _sourcePort, _destinationPort)

            If objParameters._response.Length <= 0 Then
                If _objSend.SmartErrorCode = 0 AndAlso _objSend.CurrentErrorCode = 0 Then
                    _objSend.SmartErrorCode = _notSentCode
                    _objSend.SmartErrorText = "The " & _noun & " was not sent"
                End If
                If _objSend.SmartErrorCode > 0 Then
                    _objSend.ReportError(_objSend.SmartErrorCode, _objSend.SmartErrorText, _name & ".Send", System.DateTime.Now)
                End If
            End If
        Catch ex As Exception
            _objSMS._logWriter.WriteTimestampedLine(_name & ".Send: " + ex.Message, System.DateTime.Now)
        Finally
            objParameters.IsPending = False
            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    Private Class SendRequest
        'The launched thread is done when the value of this variable is False.
        Friend IsPending As Boolean = True
        Friend Destination As String
        Friend Payload As Func(Of String)
        Friend _validity, _priority As Integer
        Friend _acknowledge, _toQueue As Boolean
        Friend _response As String = ""
    End Class

End Class

End Namespace
