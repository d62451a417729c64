Option Explicit On

Imports System.Threading
Imports SerialDevice

Namespace garmeLin

'One message read from the modem's memory into the inbox.
Public Class Message
    Implements IMessage

    Public ReadOnly Property Index As Integer Implements IMessage.Index
    Public ReadOnly Property Phone As String Implements IMessage.Phone
    Public ReadOnly Property Text As String Implements IMessage.Text
    Public ReadOnly Property TimeStamp As DateTime Implements IMessage.TimeStamp
    Public ReadOnly Property TimeStampRFC As String Implements IMessage.TimeStampRFC
    Public ReadOnly Property TimeZone As Integer Implements IMessage.TimeZone
    Public ReadOnly Property SMSC As String Implements IMessage.SMSC

    ''' <summary>
    ''' Owning SMS object; its Engine supplies the ResponseSignal, SendCommand, the logger and the
    ''' inbox collection that Delete works with.
    ''' </summary>
    Private _objSMS As SMS

    'Memory slots of the message's parts on the modem; without them Index is the slot.
    Friend _memoryIndexes As New List(Of Integer)

    ''' <summary>
    ''' Built by MessageQueueAdapter.AddMessage.
    ''' </summary>
    Friend Sub New(ByVal sms As SMS, ByVal ID As Integer, ByVal Number As String, ByVal Text As String, ByVal StoreTime As Date, ByVal TimeStampRFC As String, ByVal TimeZone As Integer, ByVal SMSC As String)
        _objSMS = sms
        Index = ID : Phone = Number : Me.Text = Text : TimeStamp = StoreTime
        Me.TimeStampRFC = TimeStampRFC : Me.TimeZone = TimeZone : Me.SMSC = SMSC
    End Sub

    'Deletes the message from the modem's memory and from the inbox.
    Public Function Delete() As Boolean Implements IMessage.Delete
        ' The request object is shared with _DeleteCallback: the callback sets _succeeded and
        ' clears IsPending, and this thread reads both.
        Dim objParameters As New Inbox.InboxRequest(0, False)

        ' A one-shot wait with no timeout (-1) runs _DeleteCallback on a pool thread once
        ' ResponseSignal is signalled, so the delete commands do not interleave with other engine
        ' exchanges.
        ThreadPool.RegisterWaitForSingleObject(_objSMS.Engine.ResponseSignal, New WaitOrTimerCallback(AddressOf _DeleteCallback), objParameters, -1, True)

        ' IsPending is cleared in the callback's Finally, so this loop ends even when the callback
        ' throws; DoEvents keeps a calling UI thread responsive meanwhile.
        Do While objParameters.IsPending
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        ' False if any slot was refused by the modem or an exception was logged.
        Return objParameters._succeeded
    End Function

    Private Sub _DeleteCallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim objParameters As Inbox.InboxRequest = DirectCast(state, Inbox.InboxRequest)
        Dim objSend As SerialModem = _objSMS.Engine

        Try
            objSend.ReportPendingError()
            If _DeleteFromModem() Then
                objSend._inboxMessages.Remove(Index.ToString)
                objParameters._succeeded = True
            End If
        Catch ex As Exception
            objSend.Logger.WriteTimestampedLine("Message.Delete: " & ex.Message, System.DateTime.Now)
        Finally
            objParameters.IsPending = False
            ' Clearing IsPending before signalling lets Delete return. Setting ResponseSignal
            ' hands the engine to the next waiter, such as the queue worker, which would otherwise
            ' block forever.
            objSend.ResponseSignal.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the message's memory slots on the modem; the caller holds ResponseSignal. A reply
    ''' without OK records 5002.
    ''' </summary>
    Friend Function _DeleteFromModem() As Boolean
        Dim objSend As SerialModem = _objSMS.Engine

        ' With no part slots recorded, Index itself becomes the only slot; the list keeps it
        ' afterwards.
        If _memoryIndexes.Count = 0 Then _memoryIndexes.Add(Index)
        For Each slot As Integer In _memoryIndexes
            ' Sends AT+CMGD=slot and a carriage return, then accepts any reply containing OK in
            ' any case. For slots {3, 4}, AT+CMGD=3 is sent, then AT+CMGD=4.
            If Not objSend.SendCommand("AT+CMGD=" & slot.ToString & Chr(13)).ToUpper.Contains("OK") Then
                objSend.ReportError(5002, "The message could not be deleted from the modem memory", "Message.Delete", System.DateTime.Now)
                ' The loop stops at the first refused slot. Slots before it stay deleted, and the
                ' inbox entry is kept.
                Return False
            End If
        Next
        Return True
    End Function

End Class

End Namespace
