Imports System.Threading

Namespace SerialDevice
Partial Friend Class SerialModem ' COMMUNICATION WITH PORT
    Implements IDisposable

    Friend Logger As Diagnostics2.FileLogWriter
    Friend SimStore As MessageQueue.MessageQueueAdapter
    Private _responseBuffer As Buffers.MessageBuckets
    Private _queueLock As Collection
    Friend CurrentErrorCode As Long
    Friend ResponseTimeoutMs As Long
    Friend PollIntervalMs As Integer
    Friend _lockTimeout As Integer
    Private _lastSendTime As DateTime
    Friend MinSendIntervalMs As Double
    Friend _storageSelected As Boolean
    Friend DefaultStorage As String
    Friend ActivationKey As String
    Friend IsActivated As Boolean
    Friend DefaultErrorMessage As String
    Friend DefaultErrorCode As Long
    Friend HasMatch As Boolean
    Friend IsAuthorized As Boolean
    Friend LastError As String
    Friend LastErrorCode As Long
    Friend ErrorMessage As String
    Friend ErrorCode As Long
    Friend _readMessageParts As Collection
    Friend IsBusy As Boolean
    Friend _isWaiting2 As Boolean

    Friend WithEvents objComm As System.IO.Ports.SerialPort

#Region " SEND "

    Friend Function ExecuteCommand(ByVal messageType As Integer, ByVal logUnsupported As Boolean) As Boolean
        Dim sent As String = ""
        Dim rec As String = ""

        Dim elapsedMs As Double = 0

        Dim sentAt As DateTime = DateTime.UtcNow

        ' all additional characters to be deleted at beginning and end of received string
        Dim trimbeginning() As Char = "213".ToCharArray

        Dim t As Integer, x As Integer

        Dim replies() As String

        ErrorMessage = ""
        ErrorCode = 0

        Dim pass As Boolean = False

        ' diagnostic
        Logger.WriteTimestampedLine("expediteCMD." & messageType.ToString & ".time", DateTime.Now)

        SimStore.ClearQueue()

        ' Open port if necessary
        If Not objComm.IsOpen Then
            If Not OpenPort() Then
                Return False
            Else
                ' Even when OpenPort succeeds, a nonzero CurrentErrorCode still aborts the command.
                If CurrentErrorCode <> 0 Then ' someone is not releasing the port
                    Return False
                End If
            End If
        End If

        ' Check line connection
        If _storageSelected = False Then

            If Not SelectStorage(DefaultStorage) Then
                Return False
            Else
                If CurrentErrorCode <> 0 Then ' someone is not releasing the port
                    Return False
                End If
            End If

        End If

        ' diagnostic
        If Not IsActivated OrElse ActivationKey <> "F" Then
            ' EnsureReady is skipped only when the device is activated with key "F".
            Logger.WriteTimestampedLine("expediteCMD.pre_invia_cmd", DateTime.Now)

            ' invio comando
            If Not EnsureReady() Then
                ErrorMessage = DefaultErrorMessage
                ErrorCode = DefaultErrorCode
                Return False
            End If
        End If

        ' modem status
        If Not HasMatch AndAlso Not TryVerify() Then
            ErrorMessage = "expediteCMD.no_AllowModemStatus"
            ErrorCode = 5004
            Return False
        End If

        ' port status
        If Not IsAuthorized Then
            ErrorMessage = "expediteCMD.no_port"
            ErrorCode = 5005
            Return False
        End If

        Try

            ' messageType 0 sends A0 once, 1 sends A1 once, and 2 sends A1 then A0 because the loop
            ' counts down from t to x. Any other value leaves t and x at 0, so A0 is sent once.
            Dim xy As Integer

            ' generation of send and receive commands

            Select Case messageType
                Case Is = 0
                    x = 0
                    t = 0
                Case Is = 1
                    x = 1
                    t = 1
                Case Is = 2
                    x = 0
                    t = 1
                Case Else
            End Select

            ' commands are sent and received
            For xy = t To x Step -1

                ' se port non aperta la apre

                If Not Me.objComm.IsOpen Then
                    ' The result is ignored here, because the next check tests IsOpen and
                    ' CurrentErrorCode directly.
                    OpenPort()
                End If

                ' port status
                If Not Me.objComm.IsOpen OrElse CurrentErrorCode <> 0 Then
                    ErrorMessage = "expediteCMD.no_port"
                    ErrorCode = 5006
                    pass = False
                    Return False
                End If

                Dim replyComplete As Boolean = False
                sent = "" & "A" & xy.ToString & ""
                rec = ""

                Try
                    ' Set port lock
                    IsBusy = True
                    _isWaiting2 = True
                    ' If the lock is not taken within _lockTimeout, the command fails. This path
                    ' and the port exceptions below set LastError and LastErrorCode rather than
                    ' ErrorMessage and ErrorCode.
                    If Monitor.TryEnter(_queueLock, _lockTimeout) Then
                        Try
                            _responseBuffer.ReceivedText = "" ' flush the received string before sending command
                        Catch ex As Exception
                        Finally
                            Monitor.Exit(_queueLock)
                        End Try
                    Else
                        ' Reset port lock
                        IsBusy = False
                        _isWaiting2 = False

                        LastError = "expediteCMD.no_monitor"
                        LastErrorCode = 9011
                        ClosePort()
                        pass = False
                        Return pass
                    End If

                    ' For example, with MinSendIntervalMs 200 and the last send 150 ms ago, this
                    ' sleeps 50 ms before writing.
                    elapsedMs = DateTime.UtcNow.Subtract(_lastSendTime).TotalMilliseconds
                    If elapsedMs < MinSendIntervalMs Then
                        ' thread sleep to pass milliseconds needed since last command
                        Thread.Sleep(CInt(MinSendIntervalMs - elapsedMs))
                    End If

                    _lastSendTime = DateTime.UtcNow
                    objComm.Write(sent)
                    sentAt = DateTime.UtcNow

                    ' diagnostic
                    Logger.WriteTimestampedLine("expediteCMD.invio_cmd." + sent, DateTime.Now)

                Catch ioEx As InvalidOperationException
                    ' Reset port lock
                    IsBusy = False
                    _isWaiting2 = False

                    LastError = Resources2.StringTable.GetString(25032) + ioEx.Message
                    LastErrorCode = 5007
                    ClosePort()
                    pass = False
                    Return pass
                Catch toEx As TimeoutException
                    ' Reset port lock
                    IsBusy = False
                    _isWaiting2 = False

                    LastError = Resources2.StringTable.GetString(25124) + toEx.Message
                    LastErrorCode = 5008
                    ClosePort()
                    pass = False
                    Return pass
                End Try

                ' DateDiff counts whole seconds, so the timeout is only as precise as one second.
                Do While Not replyComplete AndAlso DateDiff(DateInterval.Second, sentAt, DateTime.UtcNow) < ResponseTimeoutMs / 1000
                    Thread.Sleep(CInt(PollIntervalMs / 2))
                    rec &= DrainPendingText()
                    ' A reply equal to the sent command, ignoring case, is only its echo and is
                    ' not checked for reply patterns.
                    If rec.Length > 0 AndAlso String.Compare(rec, sent, True) <> 0 Then
                        If (rec.ToUpper.Contains(Resources2.StringTable.GetString(25204)) AndAlso rec.ToUpper.Contains(Resources2.StringTable.GetString(25228))) OrElse (rec.ToUpper.Contains(Resources2.StringTable.GetString(25238)) AndAlso Not rec.ToUpper.Contains(Resources2.StringTable.GetString(25246))) Then
                            replyComplete = True
                            Exit Do
                        End If
                    End If
                    If rec.ToUpper.Contains(Resources2.StringTable.GetString(25260)) Then
                        Exit Do
                    End If
                    ' The message pump runs while waiting, so UI events can run while IsBusy is
                    ' still True.
                    System.Windows.Forms.Application.DoEvents()
                Loop

                ' This is set again after the reply, so the pacing of the next send counts from
                ' the end of this exchange.
                _lastSendTime = DateTime.UtcNow

                ' Reset port lock
                IsBusy = False
                _isWaiting2 = False

                ' diagnostic
                Logger.WriteTimestampedLine(Resources2.StringTable.GetString(25274) + rec, DateTime.Now)

                ' replyComplete is set only by the first reply check, and that is the success path.
                ' Leaving the loop by timeout or by the other end marker is reported here as
                ' failure.
                If Not replyComplete Then
                    ErrorMessage = Resources2.StringTable.GetString(25290)
                    ErrorCode = 5009
                    ' The port is closed only when nothing at all arrived. A partial reply keeps
                    ' it open.
                    If rec.Trim.Length <= 0 Then
                        ClosePort()
                    End If
                    pass = False
                    Return pass
                End If

                ' The echo of the sent command is removed before the reply is split into messages.
                rec = Replace(rec, sent, "")
                rec = NormalizeNumber(rec, True, False, False)
                If rec.Length > 0 Then
                    ' Trim removes any of the characters '2', '1' and '3' from both ends, not the
                    ' string "213" as a unit.
                    rec = rec.Trim(trimbeginning)
                End If

                If rec.Length > 0 AndAlso rec.ToUpper.Contains(Resources2.StringTable.GetString(25392)) Then
                    replies = rec.ToUpper.Split(New String() {Resources2.StringTable.GetString(25408)}, StringSplitOptions.None)
                    For i As Integer = 0 To replies.GetUpperBound(0)
                        If replies(i).Trim.Length > 0 Then
                            ProcessIncomingMessage(replies(i).Trim, logUnsupported)
                        End If
                        System.Windows.Forms.Application.DoEvents()
                    Next
                End If

            Next xy

            Logger.WriteTimestampedLine("expediteCMD.received_detail." & _readMessageParts.Count.ToString & Resources2.StringTable.GetString(25488), DateTime.Now)

            ' The read parts become inbox messages only after every send in the loop got a valid reply.
            AssembleInboxMessages()

            pass = True

        Catch ex As Exception
            ' Early returns inside the loop reset IsBusy and _isWaiting2 themselves. After an
            ' exception, the reset below runs.
            Logger.WriteTimestampedLine("expediteCMD.errore." + ex.Message, DateTime.Now)
            pass = False
        End Try

        ' Reset port lock
        IsBusy = False
        _isWaiting2 = False

        Return pass

    End Function

#End Region


End Class

End Namespace
