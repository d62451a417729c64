' Opens, checks, closes and drives a serial modem connection held in objComm, and sends it text
' commands. OpenPort validates the port name and availability, opens the port, clears both buffers
' and the shared response text, raises RTS and DTR, then runs a fixed chain of modem steps,
' closing the port and returning False at the first one that fails. SendCommand opens the port on
' demand, spaces writes by a minimum interval, then polls DrainPendingText until a reply other
' than the bare echo arrives or the read timeout passes. ClosePort and FlushPort lower the lines
' and clear _responseBuffer.ReceivedText under _queueLock, the lock every method here takes before
' touching that text. ClosePort also always ends by replacing objComm with a freshly configured
' port wired to OnDataReceived.
Imports Diagnostics2
Imports Resources2
Imports System.Threading
Imports System.IO.Ports
Imports System.Windows.Forms
Imports Buffers

Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable

    ''' <summary>
    ''' StringTable key for the closing part of the "opening port" log line written by OpenPort.
    ''' </summary>
    Private Const PortLogSuffixKey As Integer = 1000

    ''' <summary>
    ''' Returns True only when the port was already open or every step below succeeded. Failures
    ''' before objComm.Open report an error and return; failures after it also flush and close the
    ''' port, so a False result leaves the port closed.
    ''' </summary>
    Friend Function OpenPort() As Boolean
        Dim sMsg As String = ""

        Try
            ' An open port returns at once, so the modem steps below run only when the port is
            ' freshly opened.
            If objComm.IsOpen Then
                Return True
            End If

            ' Guards the Substring(3, ...) below: a name of at least four characters leaves at
            ' least one character after the first three for IsNumeric to test.
            If _portName.Length < 4 Then
                ReportError(1010, StringTable.GetString(616), StringTable.GetString(680), Date.Now)
                Return False
            End If
            ' The name must start with StringTable string 698, everything after its first three
            ' characters must be numeric, and it must contain neither string 708 nor 714; any miss
            ' reports error 1002.
            If (_portName.StartsWith(StringTable.GetString(698)) AndAlso _
                IsNumeric(_portName.Substring(3, _portName.Length - 3)) AndAlso _
                (Not _portName.Contains(StringTable.GetString(708))) AndAlso _
                (Not _portName.Contains(StringTable.GetString(714))) _
                ) = False Then
                ReportError(1002, StringTable.GetString(720), StringTable.GetString(764), Date.Now)
                Return False
            End If

            If IsPortAvailable(_portName) = False Then
                ReportError(1050, StringTable.GetString(782), StringTable.GetString(852), Date.Now)
                Return False
            End If

            ' Clears authorization and activation state first, so values left from an earlier
            ' session cannot carry the activation and authorization checks below.
            ResetState()
            With objComm
                .PortName = _portName
                ' sMsg records the line settings objComm currently has; it is reused in the open
                ' log line, the open-failure errors and the success log line.
                sMsg = StringTable.GetString(870) & .BaudRate.ToString & StringTable.GetString(884) & .Parity.ToString _
                       & StringTable.GetString(904) & .DataBits.ToString & StringTable.GetString(920) & .StopBits.ToString _
                       & StringTable.GetString(936) & .Handshake.ToString
            End With

            Logger.WriteTimestampedLine(StringTable.GetString(962) & objComm.PortName _
                                            & StringTable.GetString(992) & sMsg _
                                            & StringTable.GetString(PortLogSuffixKey), Date.Now)
            Try
                ' IOException and UnauthorizedAccessException lower the control lines and close
                ' before reporting; any other exception only reports error 1008. All three paths
                ' return False.
                objComm.Open()

            Catch ex As IO.IOException
                Logger.WriteTimestampedLine(StringTable.GetString(1006) & ex.Message, Date.Now)
                ' Under RequestToSend handshaking the port drives RTS itself and SerialPort
                ' refuses RtsEnable changes, so RTS is only touched for other handshake modes; the
                ' same guard recurs wherever RTS is set below.
                If Not (objComm.Handshake = Handshake.RequestToSend) Then
                    Logger.WriteTimestampedLine(StringTable.GetString(1024), Date.Now)
                    objComm.RtsEnable = False
                End If
                Logger.WriteTimestampedLine(StringTable.GetString(1046), Date.Now)
                objComm.DtrEnable = False
                objComm.Close()

                ReportError(1008, StringTable.GetString(1068) & objComm.PortName & StringTable.GetString(1114) & sMsg _
                                                & StringTable.GetString(1122) & ex.Message, _
                                StringTable.GetString(1132), Date.Now)
                OpenPort = False
                Return False
            Catch ex As UnauthorizedAccessException
                If Not (objComm.Handshake = Handshake.RequestToSend) Then
                    Logger.WriteTimestampedLine(StringTable.GetString(1150), Date.Now)
                    objComm.RtsEnable = False
                End If
                Logger.WriteTimestampedLine(StringTable.GetString(1172), Date.Now)
                objComm.DtrEnable = False
                objComm.Close()

                OpenPort = False
                Call ReportError(1009, StringTable.GetString(1194) & objComm.PortName _
                                & StringTable.GetString(1250) & ex.Message, _
                                StringTable.GetString(1258), Date.Now)
                Return False
            Catch ex As Exception
                ReportError(1008, StringTable.GetString(1068) & objComm.PortName & StringTable.GetString(1122) & ex.Message, StringTable.GetString(1132), Date.Now)
                Return False
            End Try
            Try
                ' Drops whatever was queued or received before this session, so the first
                ' command's reply is not mixed with old bytes.
                objComm.DiscardOutBuffer()
                objComm.DiscardInBuffer()
                ' _queueLock guards _responseBuffer.ReceivedText. If the lock is not taken within
                ' _lockTimeout, the port is closed and error 9011 is reported rather than opening
                ' with stale data.
                If Monitor.TryEnter(_queueLock, _lockTimeout) = True Then
                    Try
                        _responseBuffer.ReceivedText = ""
                    Catch ex As Exception
                    Finally
                        Monitor.Exit(_queueLock)
                    End Try
                Else
                    ReportPendingError()
                    FlushPort()
                    objComm.Close()
                    Call ReportError(9011,
                                    StringTable.GetString(1276),
                                    StringTable.GetString(1390),
                                    Date.Now)
                    Return False
                End If
                ' The port settles for 500 ms before RTS and DTR are raised (again, as ConfigurePort
                ' set them unless FlowControl lowered them since), then waits another 500 ms before
                ' the first command.
                Thread.Sleep(500)
                If (objComm.Handshake <> Handshake.RequestToSend) Then
                    Logger.WriteTimestampedLine(StringTable.GetString(1408), Date.Now)
                    objComm.RtsEnable = True
                End If
                Logger.WriteTimestampedLine(StringTable.GetString(1426), Date.Now)
                objComm.DtrEnable = True
            Catch ex As Exception
                ' A failure while clearing buffers or raising the lines is only logged; opening
                ' still continues to the second pause and the modem steps.
                Logger.WriteTimestampedLine(StringTable.GetString(1444) & ex.Message, Date.Now)
            End Try

            Call Thread.Sleep(500)

            ' ------- setting port first time------ '
            If InitializeModem() = False Then
                Try
                    ReportPendingError()
                    FlushPort()
                    objComm.Close()
                    Call ReportError(1046, StringTable.GetString(1486), _
                                  StringTable.GetString(1578), Date.Now)

                Catch ex3 As Exception
                    Logger.WriteTimestampedLine(StringTable.GetString(1596) & ex3.Message, Date.Now)
                End Try
                Return False
            End If

            ' EnterPin runs only when ReadPinState returns StringTable string 1640; its outcome is
            ' not checked here, and CheckSimReady below decides whether opening continues.
            If ReadPinState() = StringTable.GetString(1640) Then
                EnterPin()
            End If

            If CheckSimReady() = False Then
                Try
                    ReportPendingError()
                    FlushPort()
                    objComm.Close()
                    ' Reports the code and detail as CheckSimReady left them in _errorCode and
                    ' StatusDetail, not a fixed code.
                    Call ReportError(_errorCode, StatusDetail, StringTable.GetString(1646), Date.Now)

                Catch ex3 As Exception
                    Logger.WriteTimestampedLine(StringTable.GetString(1664) & ex3.Message, Date.Now)
                End Try

                Return False
            End If

            ' Unlike the steps above, a QueryModemInfo failure flushes and closes without calling
            ' ReportError here.
            If QueryModemInfo() = False Then
                Try
                    FlushPort()
                    objComm.Close()

                Catch ex4 As Exception
                    Logger.WriteTimestampedLine(StringTable.GetString(1706) & ex4.Message, Date.Now)
                End Try
                Return False
            End If

            ' ResetState cleared both values, so EnsureReady runs unless a step above set
            ' IsActivated and an ActivationKey equal to StringTable string 1748.
            If IsActivated = False OrElse ActivationKey <> StringTable.GetString(1748) Then
                Logger.WriteTimestampedLine(StringTable.GetString(1762), Date.Now)

                If EnsureReady() = False Then
                    Try
                        ReportPendingError()
                        FlushPort()
                        objComm.Close()

                        Call ReportError(DefaultErrorCode, DefaultErrorMessage, StringTable.GetString(1840), Date.Now)
                    Catch ex5 As Exception
                        Logger.WriteTimestampedLine(StringTable.GetString(1858) & ex5.Message, Date.Now)
                    End Try
                    Return False
                End If
            End If

            ' An ApplySettings failure closes the port without reporting an error here.
            If ApplySettings() = False Then
                Try
                    FlushPort()
                    objComm.Close()
                Catch ex As Exception
                    Logger.WriteTimestampedLine(StringTable.GetString(1900) & ex.Message, Date.Now)
                End Try
                Return False
            End If

            If TryVerify() = False Then
                Try
                    ReportPendingError()
                    FlushPort()
                    objComm.Close()

                    Call ReportError(1043, StringTable.GetString(1942), _
                                  StringTable.GetString(2004), Date.Now)
                Catch ex As Exception
                    Logger.WriteTimestampedLine(StringTable.GetString(2022) & ex.Message(), Date.Now)

                End Try
                Return False
            End If
            ' IsAuthorized was cleared by ResetState, so it is True here only if a step above set
            ' it; otherwise error 1044 is reported and the port closed.
            If IsAuthorized = False Then
                Try
                    ReportPendingError()
                    FlushPort()
                    objComm.Close()

                    Call ReportError(1044, StringTable.GetString(2064), _
                                  StringTable.GetString(2130), Date.Now)
                Catch ex As Exception
                    Logger.WriteTimestampedLine(StringTable.GetString(2148) & ex.Message(), Date.Now)

                End Try
                Return False
            End If
            Logger.WriteTimestampedLine(StringTable.GetString(2190) & objComm.PortName() _
                                        & StringTable.GetString(2204) & sMsg _
                                        & StringTable.GetString(2226), Date.Now)

            ' Runs only after every step succeeded; the results of these three calls are not
            ' checked, and the method returns True.
            Call ApplyIndicationSettings(0)
            Call RefreshStatus()
            Call StartMonitoring()

        Catch ex2 As Exception
            ' Any exception not handled inside the sequence ends here: the port is flushed and
            ' closed, cleanup errors are ignored, and False is returned.
            Logger.WriteTimestampedLine(StringTable.GetString(2232) & ex2.Message, Date.Now)

            Try
                FlushPort()
                objComm.Close()
            Catch ex As Exception

            End Try

            Return False

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Every normal exit returns True. The Finally block runs even on the early return for an
    ''' already closed port, so objComm is disposed and replaced on every call, while ResetState
    ''' only runs after the Try block completes.
    ''' </summary>
    Friend Function ClosePort() As Boolean
        'force closing port
        Try
            If objComm.IsOpen = False Then
                Return True
            End If

            Logger.WriteTimestampedLine(StringTable.GetString(2274) & objComm.PortName, Date.Now)

            If objComm.Handshake <> Handshake.RequestToSend Then
                Logger.WriteTimestampedLine(StringTable.GetString(2304), Date.Now)
                objComm.RtsEnable = False
            End If

            Logger.WriteTimestampedLine(StringTable.GetString(2326), Date.Now)
            objComm.DtrEnable = False

            ' Clearing the shared response text needs _queueLock; on timeout error 9011 is
            ' reported and closing carries on without clearing it.
            If Monitor.TryEnter(_queueLock, _lockTimeout) = True Then
                Try
                    _responseBuffer.ReceivedText = ""
                Catch ex As Exception
                Finally
                    Monitor.Exit(_queueLock)
                End Try
            Else
                Call ReportError(9011,
                                StringTable.GetString(2348),
                                StringTable.GetString(2468),
                                Date.Now)
                ReportPendingError()
            End If
            Try
                ' Only InvalidOperationException from Close is reported here, as error 1011; other
                ' exceptions fall to the outer Catch.
                objComm.Close()
            Catch ex As InvalidOperationException
                ClosePort = True
                Call ReportError(1011, StringTable.GetString(2486) & objComm.PortName _
                                    & StringTable.GetString(2508) & ex.Message, _
                                StringTable.GetString(2552), Date.Now)
            End Try
            Logger.WriteTimestampedLine(StringTable.GetString(2570) & objComm.PortName _
                                            & StringTable.GetString(2584), Date.Now)
        Catch ex As Exception
            ' On an unexpected failure the lines are lowered and the response text cleared again,
            ' since the Try block may have stopped before doing either.
            Logger.WriteTimestampedLine(StringTable.GetString(2602) & ex.Message, Date.Now)

            If objComm.Handshake <> Handshake.RequestToSend Then
                Logger.WriteTimestampedLine(StringTable.GetString(2650), Date.Now)
                objComm.RtsEnable = False
            End If

            Logger.WriteTimestampedLine(StringTable.GetString(2672), Date.Now)
            objComm.DtrEnable = False

            If Monitor.TryEnter(_queueLock, _lockTimeout) = True Then
                Try
                    _responseBuffer.ReceivedText = ""
                Catch ex2 As Exception
                Finally
                    Monitor.Exit(_queueLock)
                End Try
            Else
                Call ReportError(9011,
                                StringTable.GetString(2694),
                                StringTable.GetString(2814),
                                Date.Now)
                ReportPendingError()
            End If

        Finally
            ' The handler is detached from the old port before it is disposed and attached once to
            ' the new one, so OnDataReceived never ends up subscribed twice. The new port gets its
            ' settings from ConfigurePort before any later OpenPort.
            RemoveHandler objComm.DataReceived, AddressOf OnDataReceived
            If Not (objComm Is Nothing) Then
                objComm.Dispose()
            End If
            If Not (objComm Is Nothing) Then
                objComm = Nothing
            End If

            objComm = New SerialPort
            ConfigurePort()
            AddHandler objComm.DataReceived, AddressOf OnDataReceived

        End Try
        ' Clears session flags so the next OpenPort repeats the full check sequence.
        ResetState()

        Return True
    End Function

    ''' <summary>
    ''' Called at the start of every open and after every completed close; it also clears
    ''' _storageSelected.
    ''' </summary>
    Friend Sub ResetState()      ' clear flag and data
        HasMatch = False
        IsAuthorized = False
        ActivationKey = ""
        IsActivated = False
        _storageSelected = False
    End Sub


    ''' <summary>
    ''' Returns at once when StringTable flag 16 is set. Otherwise it leaves RTS and DTR low, which
    ''' is why callers in OpenPort close the port right after it.
    ''' </summary>
    Friend Sub FlushPort() ' clear output and flush input
        If (StringTable.GetFlag(16)) Then Exit Sub

        If objComm.Handshake <> Handshake.RequestToSend Then
            Logger.WriteTimestampedLine(StringTable.GetString(2832), Date.Now)
            objComm.RtsEnable = False
        End If

        Logger.WriteTimestampedLine(StringTable.GetString(2854), Date.Now)
        objComm.DtrEnable = False

        objComm.DiscardOutBuffer()
        objComm.DiscardInBuffer()
        If Monitor.TryEnter(_queueLock, _lockTimeout) = True Then
            Try
                _responseBuffer.ReceivedText = ""
            Catch ex As Exception
            Finally
                Monitor.Exit(_queueLock)
            End Try
        Else
            Call ReportError(9011,
                            StringTable.GetString(2876),
                            StringTable.GetString(3004),
                            Date.Now)
            ReportPendingError()
        End If
    End Sub

    ''' <summary>
    ''' Returns the reply with the command echo removed and awCh characters trimmed from both ends.
    ''' It returns an empty string when the port cannot be opened or an error code is pending, and
    ''' the raw collected text when no reply arrives in time.
    ''' </summary>
    Friend Function SendCommand(ByVal command As String) As String
        Dim CurrentLoopLen As Double
        Dim foundFlag As Boolean = False
        Dim returnData As String = ""
        ' Characters trimmed from both ends of a found reply.
        Dim awCh As Char() = StringTable.GetString(3022).ToCharArray
        Dim startTime As DateTime

        Try
            Logger.WriteTimestampedLine(StringTable.GetString(3030) & command & StringTable.GetString(3068), Date.Now)
            ReportPendingError()

            'If port is closed -> open port
            If objComm.IsOpen = False Then
                Logger.WriteTimestampedLine(StringTable.GetString(3074), Date.Now)
                ' The result of OpenPort is not used; the IsOpen test below decides whether to go
                ' on.
                OpenPort()
            End If

            ' A nonzero CurrentErrorCode aborts even when the port is open. PortErr clears all state
            ' flags and returns an empty string.
            If (objComm.IsOpen = False) OrElse (CurrentErrorCode <> 0) Then
                Logger.WriteTimestampedLine(StringTable.GetString(3124), Date.Now)
                GoTo PortErr
            End If
            Try
                IsBusy = True
                ' Prefix checks on the upper-cased command set the waiting, sending and prompt
                ' flags. All of them are cleared at PortErr on every way out of this method.
                If command.ToUpper.StartsWith(StringTable.GetString(3218)) OrElse command.ToUpper.StartsWith(StringTable.GetString(3238)) Then
                    _isWaiting2 = True
                End If

                If command.ToUpper.StartsWith(StringTable.GetString(3256)) Then
                    IsSending = True
                End If

                If command.ToUpper.StartsWith(StringTable.GetString(3276)) Then
                    _sawPromptResponse = True
                End If

                ' Stale text is logged and cleared before writing, so the text collected
                ' afterwards belongs to this command. On lock timeout IsBusy stays False, which
                ' skips both the write and the read loop.
                If Monitor.TryEnter(_queueLock, _lockTimeout) = True Then
                    Try
                        If _responseBuffer.ReceivedText.Trim.Length > 0 Then
                            Logger.WriteTimestampedLine(StringTable.GetString(3296) & _responseBuffer.ReceivedText, Date.Now)
                        End If
                        _responseBuffer.ReceivedText = ""
                    Catch ex As Exception
                    Finally
                        Monitor.Exit(_queueLock)
                    End Try
                Else
                    SendCommand = returnData
                    IsBusy = False
                    Call ReportError(9011, _
                                    StringTable.GetString(3342),
                                     StringTable.GetString(3462),
                                     Date.Now)
                End If

                If IsBusy = True Then
                    'Time filler
                    CurrentLoopLen = System.DateTime.UtcNow.Subtract(_lastSendTime).TotalMilliseconds()
                    ' Keeps at least MinSendIntervalMs between sends: with an interval of 100 ms
                    ' and 30 ms elapsed since _lastSendTime, it sleeps 70 ms before writing.
                    If CurrentLoopLen < MinSendIntervalMs Then
                        System.Threading.Thread.Sleep(CInt(MinSendIntervalMs - CurrentLoopLen))
                    End If
                    Logger.WriteTimestampedLine(StringTable.GetString(3480) & command, Date.Now)
                    objComm.Write(command)

                End If

            Catch ex2 As InvalidOperationException
                SendCommand = returnData
                IsBusy = False
                ReportError(1012, StringTable.GetString(3496) & ex2.Message, StringTable.GetString(3592), Date.Now)
            Catch ex3 As TimeoutException
                SendCommand = returnData
                IsBusy = False
                ReportError(1013, StringTable.GetString(3610) & ex3.Message, StringTable.GetString(3694), Date.Now)
            Catch ex As Exception
                IsBusy = False
                ReportError(1012, StringTable.GetString(3496) & ex.Message, StringTable.GetString(3592), Date.Now)
            Finally
                ' Because this runs in Finally, even a failed write restarts the spacing interval
                ' for the next command.
                _lastSendTime = System.DateTime.UtcNow 'ghi nhan thoi diem send data
            End Try
            '  Read all data from serial port
            If IsBusy = True Then
                startTime = System.DateTime.UtcNow
                ' Polls until a reply is found or the elapsed whole seconds reach ReadTimeoutMs /
                ' 1000; with ReadTimeoutMs of 3000, it keeps polling while fewer than 3 seconds
                ' have passed.
                Do While (foundFlag = False AndAlso _
                        DateDiff(DateInterval.Second, startTime, System.DateTime.UtcNow) < (ReadTimeoutMs / 1000))
                    ' Each pass sleeps half of PollIntervalMs, then appends whatever
                    ' DrainPendingText returns to the text collected so far.
                    System.Threading.Thread.Sleep(CInt(PollIntervalMs / 2))
                    returnData = returnData & DrainPendingText()
                    If returnData.Trim.Length > 0 Then
                        ' Text equal to the command, ignoring case, is only the echo and keeps the
                        ' loop waiting; the first non-blank text that differs from it ends the
                        ' loop.
                        If String.Compare(returnData, command, True) <> 0 Then
                            foundFlag = True
                            Exit Do
                        End If

                    End If
                    ' Keeps the UI message loop running while this thread waits for the reply.
                    Application.DoEvents()
                Loop

                IsBusy = False
                _lastSendTime = Date.UtcNow
                ' On timeout error 1014 is reported, and the collected text, which may be just the
                ' echo, is returned untrimmed.
                If foundFlag = False Then
                    SendCommand = returnData
                    ReportError(1014, StringTable.GetString(3712), _
                               StringTable.GetString(3768), Date.Now)
                End If
            End If
            If foundFlag = True AndAlso returnData.Length > 0 Then
                'remove command from response data
                returnData = returnData.Replace(command, "")
                returnData = returnData.Trim(awCh)
            End If
            Logger.WriteTimestampedLine(StringTable.GetString(3786) & returnData, Date.Now)
        Catch ex As Exception
            Logger.WriteTimestampedLine(StringTable.GetString(3802) & ex.Message, Date.Now)
            IsBusy = False
        End Try
' Reached both by the GoTo above and by falling through, so these flags are reset on every way out
' of the method.
PortErr:
        IsBusy = False
        IsSending = False
        _isWaiting2 = False
        _sawPromptResponse = False
        Return returnData
    End Function

End Class
End Namespace
