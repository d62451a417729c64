' Reads modem data from a serial port, splits it on "####" into tagged frames, and sorts those
' frames into the queues of _responseBuffer. OnDataReceived handles each port event under
' _queueLock, gathering text until the port stays quiet. For each queue that is non-empty it
' registers a one-shot thread-pool callback on that queue's wait handle. Text that no queue takes
' is kept in ReceivedText only while IsBusy, and DrainPendingText hands it out and clears it under
' the same lock. RefreshStatus probes the device and turns off _incomingCallIndication when the V2
' acknowledgement is missing, which also stops OnDataReceived from queuing incoming calls.
Imports System.IO.Ports
Imports System.Threading

Namespace SerialDevice

    Partial Class SerialModem

        Implements IDisposable


        ''' <summary>
        ''' Wait handle for the delivery-report queue; once it is signaled,
        ''' ProcessDeliveryReportPdus runs on a pool thread after OnDataReceived has queued a
        ''' report.
        ''' </summary>
        Private DeliveryReportPdusFinished As AutoResetEvent

        ''' <summary>
        ''' Hands the caller the leftover text collected while IsBusy and clears it, both under
        ''' _queueLock. If the lock is not taken within _lockTimeout, error 9011 is reported and ""
        ''' is returned with ReceivedText left as it was.
        ''' </summary>
        Private Function DrainPendingText() As String

            ' Stays "" on a lock timeout or an exception, so callers cannot tell "no text" from
            ' "no lock".
            Dim result As String = ""

            Try
                ' This is the lock OnDataReceived holds while appending, so the read and the clear
                ' cannot interleave with an append.
                If Monitor.TryEnter(_queueLock, _lockTimeout) Then
                    Try
                        result = _responseBuffer.ReceivedText
                        _responseBuffer.ReceivedText = ""
                        ' Leaving through Exit Try still runs the Finally block, so the lock is
                        ' always released after a successful TryEnter.
                        Exit Try

                    Catch ex As Exception

                    Finally
                        ' Reached only when TryEnter succeeded, so Exit never runs for a lock this
                        ' thread does not hold.
                        Monitor.Exit(Me._queueLock)

                    End Try

                Else
                    ReportError(9011, "acquiring lock in port monitor", "GetReadString", Date.Now)

                End If

            Catch ex As Exception
                ' Only failures outside the inner Try reach this point, such as one from
                ' ReportError; the caller still gets "".
                Logger.WriteTimestampedLine("GetReadString 1 fatal - " & ex.Message, Date.Now)

            End Try

            Return result

        End Function


        ''' <summary>
        ''' Runs once per port event. All reading and sorting happens while _queueLock is held, and
        ''' on a lock timeout nothing is read, so the bytes stay in the port buffer for the next
        ''' event.
        ''' </summary>
        Private Sub OnDataReceived(sender As Object, e As SerialDataReceivedEventArgs)

            If Monitor.TryEnter(Me._queueLock, _lockTimeout) Then

                Try
                    ' Collects every chunk read during this event; complete lines get a vbLf
                    ' appended, partial reads do not.
                    Dim stringBuilder As New System.Text.StringBuilder("")
                    Dim received As String = ""
                    Dim index As Integer = 0
                    Dim line As String = ""
                    Dim lineRead As Boolean = False
                    ' Number of 25 ms idle checks before the port counts as quiet. For example,
                    ' PollIntervalMs = 200 gives 200 / 25 = 8 checks, about 200 ms. Anything at or
                    ' below StepDelayMs, or rounding to 1, falls back to 2 checks (50 ms).
                    Dim waitCycles As Integer = 2
                    If PollIntervalMs > StepDelayMs Then
                        waitCycles = CInt(PollIntervalMs / StepDelayMs)
                    End If

                    If waitCycles <= 1 Then
                        waitCycles = 2
                    End If

                    received = ""
                    line = ""
                    index = 0

                    Try
                        ' Returning here still passes through the outer Finally, so the lock is
                        ' released and ReceivedText is untouched.
                        If objComm.BytesToRead <= 0 Then
                            Return
                        End If

                        ' Keeps reading while bytes arrive within the quiet window, so a reply
                        ' delivered in several chunks ends up as one string.
                        Do While objComm.BytesToRead > 0
                            lineRead = False
                            line = ""
                            Try
                                ' ReadLine waits for the port's NewLine until ReadTimeout; on a
                                ' timeout the partial text stays in the port's buffer.
                                line = objComm.ReadLine()
                                stringBuilder.Append(line)
                                stringBuilder.Append(vbLf)
                                lineRead = True
                            Catch ex As TimeoutException
                                ' The assignment never completed, so line is still "" and this
                                ' appends nothing; the partial text is picked up by ReadExisting
                                ' below.
                                stringBuilder.Append(line)

                            End Try

                            If Not lineRead Then
                                stringBuilder.Append(objComm.ReadExisting())

                            End If

                            ' Waits up to waitCycles steps of StepDelayMs for more bytes and stops
                            ' early as soon as any arrive.
                            If objComm.BytesToRead <= 0 Then
                                For attempt As Integer = 1 To waitCycles
                                    Thread.Sleep(StepDelayMs)
                                    If objComm.BytesToRead > 0 Then
                                        Exit For
                                    End If
                                Next

                            End If

                            ' Processes pending Windows messages of this thread between chunks.
                            Application.DoEvents()
                        Loop

                        ' Set after every non-empty read loop, even when the text turns out to be
                        ' only whitespace.
                        _lastSendTime = DateTime.UtcNow
                        received = stringBuilder.ToString()
                        If received.Trim().Length > 0 Then

                            ' Only data holding one of the seven tags, or continuing a pending
                            ' numeric reply, is split and sorted. Any other text is left whole in
                            ' received and goes to ReceivedText below.
                            If Not String.IsNullOrEmpty(_responseBuffer.PendingUssdReply) OrElse received.ToUpper().Trim().Contains("#UPDREKVTU#") OrElse received.ToUpper().Trim().Contains("#UPDQLCCIU#") OrElse received.ToUpper().Trim().Contains("#UPDQLCVTU#") OrElse received.ToUpper().Trim().Contains("#UPRCVTU#") OrElse received.ToUpper().Trim().Contains("#UPDRCL#") OrElse received.ToUpper().Trim().Contains("#ACK_QLC#") OrElse received.ToUpper().Trim().Contains("#UPDRCVTU#") Then

                                ' Empty pieces are dropped, and received is rebuilt from the
                                ' untagged pieces only. Example: "#UPDQLCCIU#X####junk" gives one
                                ' message indication and leaves received = "junk" when no reply is
                                ' pending.
                                Dim parts As String() = received.Split(New String() {"####"}, StringSplitOptions.RemoveEmptyEntries)
                                received = ""
                                ' index is 0 from above. Some branches advance it themselves
                                ' before the shared increment at the bottom, which skips parts.
                                While index <= parts.GetUpperBound(0)
                                    If parts(index).ToUpper().Trim().StartsWith("#UPDREKVTU#") OrElse parts(index).ToUpper().Trim().StartsWith("#UPDQLCCIU#") OrElse parts(index).ToUpper().Trim().StartsWith("#UPDQLCVTU#") OrElse parts(index).ToUpper().Trim().StartsWith("#UPRCVTU#") OrElse parts(index).ToUpper().Trim().StartsWith("#UPDRCL#") OrElse parts(index).ToUpper().Trim().StartsWith("#ACK_QLC#") OrElse parts(index).ToUpper().Trim().StartsWith("#UPDRCVTU#") Then
                                        ' The outer test allows only two tags with this prefix, so
                                        ' this branch handles exactly those two.
                                        If parts(index).ToUpper().Trim().StartsWith("#UPDQLC") Then
                                            If parts(index).ToUpper().Trim().StartsWith("#UPDQLCVTU#") Then
                                                Try
                                                    Dim found As Boolean = False
                                                    ' Joins the tag with the next non-blank part and
                                                    ' skips blank ones. Example: ["#UPDQLCVTU#H", " ",
                                                    ' "P"] gives "#UPDQLCVTU#H####P", with index ending
                                                    ' at 2 and then moving to 3.
                                                    Dim combined As String = parts(index)
                                                    While Not found
                                                        ' With no following non-blank part, the index runs
                                                        ' past the array and the empty Catch takes the
                                                        ' exception, so the frame is neither logged nor
                                                        ' queued.
                                                        If parts(index + 1).Trim().Length > 0 Then
                                                            combined = combined & "####" & parts(index + 1)
                                                            found = True

                                                        End If

                                                        index += 1
                                                    End While
                                                    Logger.WriteTimestampedLine("DATAIN......(kiosk)-->  " & combined, Date.Now)

                                                    ' The frame is always logged but queued only when
                                                    ' _newMessageIndication is set and BaseTag differs from
                                                    ' BlockedAddress.
                                                    If _newMessageIndication Then
                                                        If BaseTag <> BlockedAddress Then
                                                            _responseBuffer.ReceivedPdus.Add(combined)
                                                        End If

                                                    End If

                                                Catch ex As Exception

                                                End Try

                                            ElseIf parts(index).ToUpper().Trim().StartsWith("#UPDQLCCIU#") Then
                                                ' Single-part frame under the same gate as the
                                                ' joined frame above.
                                                Logger.WriteTimestampedLine("DATAIN......(kiosk)-->  " & parts(index), Date.Now)

                                                If _newMessageIndication Then
                                                    If BaseTag <> BlockedAddress Then
                                                        _responseBuffer.MessageIndications.Add(parts(index))

                                                    End If

                                                End If

                                            End If

                                        ElseIf parts(index).ToUpper().Trim().StartsWith("#UPDRCL#") Then
                                            ' "#UPDRCL#RC#" frames are joined with their next
                                            ' part, as above. "#UPDRCL#LPIU#" frames stand alone.
                                            ' Any other "#UPDRCL#" part is discarded without going
                                            ' into received.
                                            If parts(index).ToUpper().Trim().StartsWith("#UPDRCL#RC#") Then
                                                Try
                                                    Dim found As Boolean = False
                                                    Dim combined As String = parts(index)
                                                    While Not found
                                                        If parts(index + 1).Trim().Length > 0 Then
                                                            combined = combined & "####" & parts(index + 1)
                                                            found = True

                                                        End If

                                                        index += 1
                                                    End While

                                                    Logger.WriteTimestampedLine("DATAIN......(kiosk)-->  " & combined, Date.Now)

                                                    ' Unlike the message queues, delivery reports are
                                                    ' gated only by _collectDeliveryReports, with no
                                                    ' BaseTag check.
                                                    If _collectDeliveryReports Then
                                                        _responseBuffer.DeliveryReportPdus.Add(combined)

                                                    End If

                                                Catch ex As Exception

                                                End Try

                                            ElseIf parts(index).ToUpper().Trim().StartsWith("#UPDRCL#LPIU#") Then
                                                Logger.WriteTimestampedLine("DATAIN......(kiosk)-->  " & parts(index), Date.Now)
                                                If _collectDeliveryReports Then
                                                    _responseBuffer.StoredReportIndications.Add(parts(index))

                                                End If

                                            End If

                                        ElseIf parts(index).ToUpper().Trim().StartsWith("#ACK_QLC#U") Then
                                            ' Together with the increment at the bottom, this
                                            ' skips both this part and the one after it. Example:
                                            ' ["#ACK_QLC#UX", "Y", "Z"] processes only "Z"
                                            ' further.
                                            index += 1

                                        ElseIf parts(index).ToUpper().Trim().StartsWith("#ACK_QLC#") Then
                                            Logger.WriteTimestampedLine("ACK DATI RICEVUTO DAL QLC O SOFTWARE CHE LEGGE FILE --> " & parts(index), Date.Now)
                                            ' Keyed by upper-cased text, so a frame already queued
                                            ' in any letter case is not added again.
                                            If _incomingCallIndication AndAlso Not _responseBuffer.IncomingCalls.Contains(parts(index).ToUpper()) AndAlso BaseTag <> BlockedAddress Then
                                                _responseBuffer.IncomingCalls.Add(parts(index), parts(index).ToUpper())

                                            End If

                                            ' Skips the next part as well, just like the
                                            ' "#ACK_QLC#U" branch.
                                            index += 1

                                        ElseIf parts(index).ToUpper().Trim().StartsWith("#UPDREKVTU#") Then
                                            Logger.WriteTimestampedLine("DATAIN......(kiosk)--> " & parts(index), Date.Now)
                                            With _responseBuffer
                                                ' PendingUssdReply holds a numeric reply in progress. It
                                                ' persists across events, so the reply can span
                                                ' several reads. It is complete once its last piece
                                                ' is numeric. Example: "" becomes
                                                ' "#####UPDREKVTU#A", whose last piece is not
                                                ' numeric. A later untagged "12" makes it
                                                ' "#####UPDREKVTU#A####12", which is queued if
                                                ' allowed. PendingUssdReply is cleared whether or not it was
                                                ' queued.
                                                .PendingUssdReply &= "####" & parts(index)
                                                Dim pieces As String() = .PendingUssdReply.Split(New String() {"####"}, StringSplitOptions.None)
                                                If pieces.Length >= 2 AndAlso IsNumeric(pieces(pieces.GetUpperBound(0)).Trim()) Then
                                                    ' USSD replies have an extra gate: BaseTag must also
                                                    ' differ from DisabledStatus.
                                                    If _newUssdIndication AndAlso BaseTag <> BlockedAddress AndAlso BaseTag <> DisabledStatus Then
                                                        .UssdReplies.Add(_responseBuffer.PendingUssdReply)

                                                    End If

                                                    .PendingUssdReply = String.Empty

                                                End If

                                            End With

                                        ElseIf parts(index).ToUpper().Trim().StartsWith("#UPRCVTU#") OrElse parts(index).ToUpper().Trim().StartsWith("#UPDRCVTU#") Then
                                            ' No queue takes these frames, so they stay as leftover text.
                                            received = If(received.Length <= 0, parts(index), String.Concat(received, "####", parts(index)))

                                        End If

                                    Else
                                        ' With no reply pending, untagged pieces rejoin received
                                        ' with "####" restored between them.
                                        If String.IsNullOrEmpty(_responseBuffer.PendingUssdReply) Then
                                            If received.Length <= 0 Then
                                                received = parts(index)

                                            Else
                                                received = String.Concat(received, "####", parts(index))

                                            End If

                                        Else
                                            ' While a reply is pending, every untagged part is
                                            ' appended to it whatever it holds, so none reaches
                                            ' received.
                                            Logger.WriteTimestampedLine("DATAIN......(kiosk)--> " & parts(index), Date.Now)
                                            With _responseBuffer
                                                .PendingUssdReply &= "####" & parts(index)
                                                Dim pieces As String() = .PendingUssdReply.Split(New String() {"####"}, StringSplitOptions.None)
                                                ' Unlike the tagged branch, the last piece is tested
                                                ' for a number without Trim.
                                                If pieces.Length >= 2 AndAlso IsNumeric(pieces(pieces.GetUpperBound(0))) Then
                                                    If _newUssdIndication AndAlso BaseTag <> BlockedAddress AndAlso BaseTag <> DisabledStatus Then
                                                        .UssdReplies.Add(_responseBuffer.PendingUssdReply)

                                                    End If

                                                    .PendingUssdReply = String.Empty

                                                End If

                                            End With

                                        End If

                                    End If

                                    index += 1
                                End While

                                ' Each queue that is non-empty now gets a one-shot registration
                                ' with an infinite timeout. Its processor runs on a pool thread
                                ' once the handle is signaled, even if this event added nothing to
                                ' that queue.
                                If (_responseBuffer.IncomingCalls.Count() > 0) Then
                                    ThreadPool.RegisterWaitForSingleObject(IncomingCallsFinished, New WaitOrTimerCallback(AddressOf ProcessIncomingCalls), Nothing, -1, True)
                                End If

                                If (_responseBuffer.ReceivedPdus.Count() > 0) Then
                                    ThreadPool.RegisterWaitForSingleObject(ReceivedMessagesFinished, New WaitOrTimerCallback(AddressOf ProcessReceivedMessages), Nothing, -1, True)

                                End If

                                If (_responseBuffer.MessageIndications.Count() > 0) Then
                                    ThreadPool.RegisterWaitForSingleObject(MessageIndicationsFinished, New WaitOrTimerCallback(AddressOf ProcessMessageIndications), Nothing, -1, True)

                                End If

                                If _responseBuffer.DeliveryReportPdus.Count > 0 Then
                                    ThreadPool.RegisterWaitForSingleObject(DeliveryReportPdusFinished, New WaitOrTimerCallback(AddressOf ProcessDeliveryReportPdus), Nothing, -1, True)

                                End If

                                If _responseBuffer.StoredReportIndications.Count > 0 Then
                                    ThreadPool.RegisterWaitForSingleObject(StoredReportsFinished, New WaitOrTimerCallback(AddressOf ProcessStoredDeliveryReports), Nothing, -1, True)

                                End If

                                If (_responseBuffer.UssdReplies.Count() > 0) Then
                                    ThreadPool.RegisterWaitForSingleObject(UssdFinished, New WaitOrTimerCallback(AddressOf ProcessUssdMessages), Nothing, -1, True)

                                End If

                            End If

                        Else
                            ' Whitespace-only text is still non-empty, so the leftover step below
                            ' still applies to it.
                            Logger.WriteTimestampedLine("ReadDataComm - no data", Date.Now)

                        End If

                    Catch ex As Exception
                        ' received keeps whatever was built before the failure and still goes
                        ' through the leftover step.
                        Logger.WriteTimestampedLine("ReadDataComm 2 error - " & ex.Message, Date.Now)

                    End Try

                    ' Leftover text is kept only while IsBusy. Otherwise ReceivedText is emptied. An
                    ' empty read leaves ReceivedText unchanged.
                    If received.Length > 0 Then
                        If Not IsBusy Then
                            _responseBuffer.ReceivedText = ""
                        Else
                            _responseBuffer.ReceivedText &= received

                        End If

                    End If
                Catch ex As Exception


                Finally
                    ' Runs on every path, including the early Return, so the lock is always
                    ' released.
                    Monitor.Exit(Me._queueLock)

                End Try
            Else
                ' Nothing was read, so the data waits in the port for a later event.
                ReportError(9011, "acquiring lock in port monitor", "ReadDataComm", Date.Now)
            End If

        End Sub

        ''' <summary>
        ''' Without incoming-call indication, it only sends "#ECHO#" and ignores the reply. With it,
        ''' it checks for V2 support and turns the flag off on failure, so later calls fall back to
        ''' the echo.
        ''' </summary>
        Friend Sub RefreshStatus()

            Dim reply As String = ""
            If Not _incomingCallIndication Then
                reply = Me.SendCommand("#ECHO#")

            Else
                reply = Me.SendCommand("#UPDV2#").ToUpper()

                ' Example: a reply of "#ACK_QLC#V2" keeps the flag, while "#ACK_QLC#V2-1" clears
                ' it because it contains "-1".
                If reply.Contains("-1") OrElse Not reply.Contains("#ACK_QLC#V2") Then
                    _incomingCallIndication = False
                    ReportError(1036, "SOL IS V2 BUT V2 RISULTA NON GESTIBILE DAL QLC", "LettoreUpd.InitComm", Date.Now)

                End If
            End If
        End Sub

    End Class

End Namespace
