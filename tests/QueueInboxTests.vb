Imports System.Collections.Generic
Imports System.Threading

' The queue, the inbox and vCalendar through garmeLin.SMS. No modem answers here, so sends fail.
Public Class QueueInboxTests

    ''' <summary>
    ''' Every send uses this destination, and the Sent event must report it back unchanged.
    ''' </summary>
    Private Const Number As String = "+4917012345678"

    <Fact>
    Public Sub QueuedItemsWaitWhileDisabledAndClearEmpties()
        Using gsm As New SMS()
            ' Disabling the queue before adding holds the items, so Count can be checked.
            gsm.Queue().Enabled = False
            Dim smsKey As String = gsm.SendSMSToQueue(Number, "Hello")
            Dim smartKey As String = gsm.SendSmartMessageToQueue(Number, "Hi", 5000)
            Assert.NotEqual("", smsKey)
            Assert.NotEqual("", smartKey)
            ' Each queue call returns its own non-empty key, even for two kinds of message.
            Assert.NotEqual(smsKey, smartKey)
            ' The pause gives any worker time to act, so a Count of 2 shows that a disabled queue
            ' keeps its items.
            Thread.Sleep(300)
            Assert.Equal(2, gsm.Queue().Count)
            Assert.True(gsm.Queue().Clear())
            Assert.Equal(0, gsm.Queue().Count)
        End Using
    End Sub

    <Fact>
    Public Sub EnabledQueueRaisesSendingAndSentForTheKey()
        Using gsm As New SMS()
            Dim sending As QueueSMSSendingEventArgs = Nothing
            Dim sent As QueueSMSSentEventArgs = Nothing
            ' Events arrive on another thread, so the Sent handler sets this event for the test
            ' thread to wait on.
            Dim done As New ManualResetEvent(False)
            AddHandler gsm.QueueSMSSending, Sub(s, e) sending = e
            AddHandler gsm.QueueSMSSent, Sub(s, e)
                                             sent = e
                                             done.Set()
                                         End Sub
            ' The queue is not disabled here, so the item goes out with no further call.
            Dim key As String = gsm.SendSMSToQueue(Number, "Hello", QueuePriority.High)
            Assert.True(done.WaitOne(60000))
            Assert.Equal(key, sending.QueueMessageKey)
            Assert.Equal(QueuePriority.High, sending.Priority)
            Assert.Equal(key, sent.QueueMessageKey)
            Assert.Equal(Number, sent.DestinationNumber)
            ' With no modem the send fails, reporting 4008, and the item is still removed from the
            ' queue.
            Assert.False(sent.SendResult)
            Assert.Equal(4008L, sent.ErrorCode)
            Assert.Equal(0, gsm.Queue().Count)
        End Using
    End Sub

    <Fact>
    Public Sub QueueSendsHighestPriorityFirstThenOldest()
        Using gsm As New SMS()
            Dim order As New List(Of String)
            ' Reaches zero once three Sent events have arrived.
            Dim done As New CountdownEvent(3)
            AddHandler gsm.QueueSMSSending, Sub(s, e) order.Add(e.QueueMessageKey)
            AddHandler gsm.QueueSMSSent, Sub(s, e) done.Signal()
            ' All three are queued while disabled, so the order sent follows priority rather than
            ' arrival; enabling the queue releases them.
            gsm.Queue().Enabled = False
            Dim low As String = gsm.SendSMSToQueue(Number, "a", QueuePriority.Low)
            Dim high1 As String = gsm.SendSMSToQueue(Number, "b", QueuePriority.High)
            Dim high2 As String = gsm.SendSMSToQueue(Number, "c", QueuePriority.High)
            gsm.Queue().Enabled = True
            Assert.True(done.Wait(60000))
            ' High comes before Low, and of the two High items the earlier one, high1, goes first.
            Assert.Equal(New String() {high1, high2, low}, order.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub VCalendarRejectsBadValuesAndQueues()
        Using gsm As New SMS()
            Dim cal As vCalendar = gsm.vCalendar()
            ' ChrW(7) is a control character and is refused with 8033.
            cal.Description = "Meeting" & ChrW(7)
            Assert.Equal(8033L, gsm.ErrorCode)
            cal.Destination = "abc"
            Assert.Equal(8027L, gsm.ErrorCode)
            cal.EndDateTime = New Date(2027, 1, 1, 10, 0, 0)
            ' With an explicit end of 10:00, a start of 11:00 is refused with 8028.
            cal.StartDateTime = New Date(2027, 1, 1, 11, 0, 0)
            Assert.Equal(8028L, gsm.ErrorCode)
            cal.Destination = Number
            cal.StartDateTime = New Date(2027, 1, 1, 9, 0, 0)
            cal.Description = "Meeting"
            gsm.Queue().Enabled = False
            ' Once every value is valid, SendToQueue returns a key and the disabled queue holds
            ' the one item.
            Assert.NotEqual("", cal.SendToQueue())
            Assert.Equal(1, gsm.Queue().Count)
        End Using
    End Sub

    ' A later start moves a derived end along with it instead of being refused.
    <Fact>
    Public Sub VCalendarStartMovesPastItsDerivedEnd()
        Using gsm As New SMS()
            Dim cal As vCalendar = gsm.vCalendar()
            cal.StartDateTime = New Date(2027, 1, 1, 9, 0, 0)
            cal.StartDateTime = New Date(2027, 1, 1, 11, 0, 0)
            Assert.Equal(0L, gsm.ErrorCode)
            ' No end was ever set here, unlike the previous test, so moving the start past it is
            ' accepted.
            Assert.Equal(New Date(2027, 1, 1, 11, 0, 0), cal.StartDateTime)
        End Using
    End Sub

    ' Read records are keyed by their memory slot as text, not by their position.
    <Fact>
    Public Sub ReadRecordIsFoundAndRemovedByItsSlot()
        Using gsm As New SMS()
            ' The first argument, 7, is the slot, and both the lookup and the removal use it
            ' although the store holds one record.
            gsm._simStore.AddQueuedMessage(7, 0, Number, "Hi", Date.Now, "", 0, "", 0, 1, 1)
            Assert.Equal("Hi", gsm._simStore.GetQueuedMessage(7).Text)
            gsm._simStore.RemoveItem(7)
            Assert.Equal(0L, gsm._simStore.GetQueueCount())
        End Using
    End Sub

    <Fact>
    Public Sub InboxIndexOutOfRangeAndRefreshWithoutModem()
        Using gsm As New SMS()
            ' Index 1 of an empty inbox returns Nothing with 5001.
            Assert.Null(gsm.inbox(1))
            Assert.Equal(5001L, gsm.ErrorCode)
            ' Refresh needs the modem, so it fails at the port check with 1002 and leaves the
            ' inbox empty.
            Assert.False(gsm.inbox().Refresh(MessageType.ReceivedUnreadMessages))
            Assert.Equal(1002L, gsm.ErrorCode)
            Assert.Equal(0, gsm.inbox().Count)
        End Using
    End Sub

End Class
