' Background callbacks for the serial modem: thread-pool wait callbacks that send fixed commands
' and release their waiters, guarded event raisers, and the loop that drains queued incoming-call
' lines. ProcessIncomingCalls registers OnResponseWaitComplete on ResponseSignal and blocks on a
' SyncGate until that callback has run. It then takes lines off _responseBuffer.IncomingCalls
' under _queueLock and passes event args to RaiseIncomingCall on the thread pool. Each wait
' callback ends by setting its own state object's signal and then ResponseSignal in a Finally, so
' ResponseSignal is set again for the next callback registered on it.
Imports System.Runtime.CompilerServices
Imports Buffers
Imports Diagnostics2
Imports Resources2

Namespace SerialDevice
    Partial Friend Class SerialModem
        Implements IDisposable

#Region "Declarations..."
        ''' <summary>
        ''' ProcessIncomingCalls sleeps this long (1000 ms) after OnResponseWaitComplete has
        ''' released its gate and before it starts taking lines off the queue.
        ''' </summary>
        Private Const ReadDelayMs As Integer = 1000
#End Region

#Region "Events..."
#End Region

#Region "Readsms, Check NB in Queue and handle DeliveryReports..."
#Region "readsms"
        ''' <summary>
        ''' Run by the thread pool when ResponseSignal is set, as registered by ProcessIncomingCalls
        ''' with an infinite timeout, so timedOut is not checked. e is the SyncGate that
        ''' ProcessIncomingCalls is blocked on.
        ''' </summary>
        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub OnResponseWaitComplete(ByVal e As Object, ByVal timedOut As Boolean)

            Try
                ' With nothing queued no command is sent, but the Finally still sets both signals,
                ' so the thread waiting on the gate wakes.
                If _responseBuffer.IncomingCalls.Count <= 0 Then Exit Sub

                'Read SMS..
                SendCommand(_pendingCommand & StringTable.GetString(42282))

                ' The comparison ignores case, and the follow-up command is skipped only when
                ' _pendingCommand equals that table string exactly.
                If String.Compare(_pendingCommand, StringTable.GetString(42288), True) <> 0 Then
                    SendCommand(StringTable.GetString(42298))
                End If

            Catch ex As Exception
            Finally
                ' Both signals must be set, or ProcessIncomingCalls and the next ResponseSignal waiter
                ' block forever.
                With DirectCast(e, SyncGate)

                    'Set Wait Accepted
                    .Signal.Set()

                    'Set Wait Read SMS
                    Me.ResponseSignal.Set()
                End With
            End Try

        End Sub
#End Region

#Region "Read a storage entry"
        ''' <summary>
        ''' Wait callback for a DecodeRequest: selects the needed storage, reads entry EntryIndex
        ''' into Reply, optionally deletes it, then switches back. CompletedSignal is set on every
        ''' exit path, including the early flag exit, so a thread waiting on it can then read Reply.
        ''' </summary>
        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub ReadStorageEntry(ByVal e As Object, ByVal timedOut As Boolean)
            With DirectCast(e, DecodeRequest)
                ' Starts True, so the restore step and the Catch do nothing unless a switch is
                ' actually made below.
                Dim sameStorage As Boolean = True
                Try
                    ' Exiting here still runs Finally, so the waiters are released.
                    If StringTable.GetFlag(68) Then Exit Sub

                    ' Switches storage only when .Storage differs from .PreviousStorage, ignoring case. The
                    ' previous storage is restored below only in that case.
                    If String.Compare(.Storage, .PreviousStorage, True) <> 0 Then
                        sameStorage = False
                        SelectStorage(.Storage)
                        System.Threading.Thread.Sleep(50)
                    ElseIf Not _storageSelected Then
                        ' The storage matches the previous one, but none has been selected yet, so
                        ' it is selected without counting as a switch and nothing is restored
                        ' afterwards.
                        SelectStorage(.Storage)
                        System.Threading.Thread.Sleep(50)
                    End If
                    .Reply = SendCommand(StringTable.GetString(42310) & .EntryIndex & StringTable.GetString(42330)).ToUpper

                    If _autoDeleteNewMessage OrElse .DeleteAfterRead Then
                        Dim status As String = ""
                        ' Up to five tries of about one second each (100 ms before the command,
                        ' 900 ms after a failed check), so an unconfirmed delete costs about 5 s.
                        ' A try succeeds only when the reply contains the first marker and not the
                        ' second; an empty reply counts as a failure.
                        For attempt As Integer = 1 To 5
                            System.Threading.Thread.Sleep(100)
                            status = SendCommand(StringTable.GetString(42336) & .EntryIndex & StringTable.GetString(42356))
                            If status.Length > 0 Then
                                If status.ToUpper.Contains(StringTable.GetString(42362)) Then
                                    If Not status.ToUpper.Contains(StringTable.GetString(42370)) Then
                                        Exit For
                                    End If
                                End If
                            End If
                            System.Threading.Thread.Sleep(900)
                        Next
                    End If

                    If sameStorage = False Then
                        System.Threading.Thread.Sleep(50)
                        SelectStorage(.PreviousStorage)
                    End If
                Catch ex As Exception
                    ' A failed query still switches back to the previous storage.
                    If sameStorage = False Then SelectStorage(.PreviousStorage)
                Finally
                    'Set Wait Accepted
                    .CompletedSignal.Set()

                    'Set Wait Read SMS
                    Me.ResponseSignal.Set()
                End Try
            End With
        End Sub
#End Region

        ''' <summary>
        ''' Sends one fixed command. Any exception from the send is dropped, so the WaitState signal
        ''' and ResponseSignal are still set.
        ''' </summary>
        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub RunCommand(ByVal e As Object, ByVal timedOut As Boolean)
            With DirectCast(e, WaitState)
                Try
                    SendCommand(StringTable.GetString(42384))
                Catch ex As Exception
                Finally
                    'Set Wait Read DR
                    .Signal.Set()

                    'Set Wait Read SMS
                    Me.ResponseSignal.Set()
                End Try
            End With
        End Sub
#End Region

#Region "Events For NewMessageReceived..."
        ''' <summary>
        ''' Invoked on a thread-pool thread. The event field is copied to a local first, so an
        ''' unsubscribe between the null check and the call cannot leave a null delegate; exceptions
        ''' from handlers are caught and dropped.
        ''' </summary>
        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub RaiseIncomingCall(ByVal e As Object)
            Try
                Dim handler As IncomingCallHandler = IncomingCallEvent
                If handler IsNot Nothing Then handler.Invoke(DirectCast(e, garmeLin.NewIncomingCallEventArgs))
            Catch ex As Exception
            End Try
        End Sub

        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub RaiseMessageReceived(ByVal e As Object)
            Try
                ' While BaseTag equals BlockedAddress, the args are dropped without invoking any
                ' handler.
                If Me.BaseTag <> Me.BlockedAddress Then
                    Dim handler As MessageReceivedHandler = MessageReceivedEvent
                    If handler IsNot Nothing Then handler.Invoke(DirectCast(e, garmeLin.NewMessageReceivedEventArgs))
                End If
            Catch ex As Exception
            End Try
        End Sub

        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub RaiseDeliveryReport(ByVal e As Object)
            Try
                Dim handler As DeliveryReportHandler = DeliveryReportReceivedEvent
                If handler IsNot Nothing Then handler.Invoke(DirectCast(e, garmeLin.NewDeliveryReportEventArgs))
            Catch ex As Exception
            End Try
        End Sub

        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub RaiseUssdReceived(ByVal e As Object)
            Try
                ' Unlike RaiseMessageReceived, USSD args are also dropped when BaseTag equals
                ' DisabledStatus.
                If Me.BaseTag <> Me.BlockedAddress AndAlso Me.BaseTag <> Me.DisabledStatus Then
                    Dim handler As UssdReceivedHandler = UssdReceivedEvent
                    If handler IsNot Nothing Then handler.Invoke(DirectCast(e, garmeLin.NewUSSDReceivedEventArgs))
                End If
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "Event For NewIncomingCall..."
        ''' <summary>
        ''' Hands the response slot to OnResponseWaitComplete and waits for it, then takes queued
        ''' lines one by one and raises one incoming-call event per caller.
        ''' </summary>
        <MethodImplAttribute(MethodImplOptions.NoInlining)> _
        Private Sub ProcessIncomingCalls(ByVal e As Object, ByVal timedOut As Boolean)
            If StringTable.GetFlag(72) Then Exit Sub

            Dim callLine As String = "" : Dim callerNumber As String = ""
            Try
                ' Exits through the Finally, which sets IncomingCallsFinished even when there is
                ' nothing to do.
                If _responseBuffer.IncomingCalls.Count <= 0 Then Exit Sub
                Dim gate As New SyncGate
                ' A timeout of -1 waits without limit, and True runs the callback only once.
                ' WaitOne then blocks until OnResponseWaitComplete has sent its commands and set
                ' the gate.
                System.Threading.ThreadPool.RegisterWaitForSingleObject(Me.ResponseSignal, New System.Threading.WaitOrTimerCallback(AddressOf Me.OnResponseWaitComplete), gate, -1, True)
                gate.Signal.WaitOne()
                gate = Nothing


                'Wait until readsms accepted
                System.Threading.Thread.Sleep(ReadDelayMs)


                While _responseBuffer.IncomingCalls.Count > 0
                    'Check the items collection; lock resources.
                    If Threading.Monitor.TryEnter(_queueLock, _lockTimeout) Then
                        Try
                            ' Checked again under the lock, because another thread may have
                            ' emptied the queue between the loop test and TryEnter.
                            If _responseBuffer.IncomingCalls.Count <= 0 Then Exit Sub
                            ' The collection is 1-based. The first line is removed as soon as it
                            ' is read, so it is handled only once.
                            callLine = _responseBuffer.IncomingCalls.Item(1).ToString
                            _responseBuffer.IncomingCalls.Remove(1)
                        Catch ex As Exception
                        Finally
                            Threading.Monitor.Exit(_queueLock)
                        End Try
                    Else
                        ' If the lock is not obtained within _lockTimeout, error 9011 is reported
                        ' and the drain stops; any remaining lines stay queued.
                        Me.ReportError(9011, StringTable.GetString(42408), StringTable.GetString(42540), DateTime.Now)
                        Me.ReportPendingError() : Exit Sub
                    End If

                    Try
                        ' Lines without the marker throw on purpose, so the Catch below logs them
                        ' and the loop moves on to the next line.
                        If Not callLine.Contains(StringTable.GetString(42558)) Then Throw New System.Exception

                        'Track to Indications of AT+CLIP/AT+CRING..
                        Dim parts As String() = callLine.Split(StringTable.GetString(42564).ToCharArray)

                        ' The caller number is the first field of the split, with one table string
                        ' removed and surrounding whitespace trimmed.
                        callerNumber = parts(0).Replace(StringTable.GetString(42570), "").Trim

                        If _responseBuffer.IncomingCalls.Count >= 1 Then
                            If Threading.Monitor.TryEnter(_queueLock, _lockTimeout) Then
                                Try
                                    For index As Integer = _responseBuffer.IncomingCalls.Count To 1 Step -1
                                        If _responseBuffer.IncomingCalls.Item(index).ToString.Contains(callerNumber) Then
                                            _responseBuffer.IncomingCalls.Remove(index)
                                        End If
                                    Next

                                Catch ex As Exception
                                Finally
                                    Threading.Monitor.Exit(_queueLock)
                                End Try

                            Else
                                ' A lock failure here is handled the same way as the first one:
                                ' error 9011 is reported and the drain ends.
                                Me.ReportError(9011, StringTable.GetString(42586), StringTable.GetString(42718), DateTime.Now)
                                Me.ReportPendingError() : Exit Sub
                            End If
                        End If

                        Dim callArgs As New garmeLin.NewIncomingCallEventArgs(callerNumber.Replace(StringTable.GetString(42736), ""))
                        ' Raising the event on the thread pool means a slow handler does not hold
                        ' up the loop.
                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.RaiseIncomingCall, callArgs)

                    Catch ex As Exception
                        ' A failure while parsing or raising one line is only logged, and the loop
                        ' continues with the next line.
                        Me.Logger.WriteTimestampedLine(StringTable.GetString(42742) & ex.Message, DateTime.Now)
                    End Try
                End While
            Catch ex As Exception
            Finally
                ' Set on every exit from this Try, including the early exits, so a thread waiting
                ' on IncomingCallsFinished is released.
                Me.IncomingCallsFinished.Set()
            End Try
        End Sub
#End Region

    End Class
End Namespace
