Option Explicit On

Imports System.Threading
Imports SerialDevice

Namespace garmeLin

'Kind of a queued item; it picks the engine sender and the events raised for it.
Friend Enum QueueItemKind
    ''' <summary>
    ''' The kind decides the engine call. Sms uses SendMessage and VCalendar uses _SendCalendar.
    ''' Every other kind goes through SendSmartMessage with the item's ports.
    ''' </summary>
    Sms
    WapPush
    VCard
    VCalendar
    SmartMessage
    PictureSms
End Enum

'Holds the messages waiting to be sent and sends them, one at a time, while Enabled.
Public Class Queue
    Implements IQueue

    ''' <summary>
    ''' Sending events are raised on the worker thread before it waits for ResponseSignal. Sent
    ''' events come after the send, with its outcome. Handlers therefore run on the worker thread,
    ''' not the caller's.
    ''' </summary>
    Friend Event QueuedSmsSending(ByVal e As QueueSMSSendingEventArgs)
    Friend Event QueuedWapPushSending(ByVal e As QueueWapPushSendingEventArgs)
    Friend Event QueuedVCardSending(ByVal e As QueueVCardSendingEventArgs)
    Friend Event QueuedVCalendarSending(ByVal e As QueueVCalendarSendingEventArgs)
    Friend Event QueuedSmartMessageSending(ByVal e As QueueSmartMessageSendingEventArgs)
    Friend Event QueuedPictureSmsSending(ByVal e As QueuePictureSMSSendingEventArgs)
    Friend Event QueuedSmsSent(ByVal e As QueueSMSSentEventArgs)
    Friend Event QueuedWapPushSent(ByVal e As QueueWapPushSentEventArgs)
    Friend Event QueuedVCardSent(ByVal e As QueueVCardSentEventArgs)
    Friend Event QueuedVCalendarSent(ByVal e As QueueVCalendarSentEventArgs)
    Friend Event QueuedSmartMessageSent(ByVal e As QueueSmartMessageSentEventArgs)
    Friend Event QueuedPictureSmsSent(ByVal e As QueuePictureSMSSentEventArgs)

    Private _objSMS As SMS
    Private _objSend As SerialModem
    ''' <summary>
    ''' Shared by _Add, Count, Clear and the worker; every access locks the list itself.
    ''' </summary>
    Private _items As New List(Of QueueItem)
    Private _enabled As Boolean = True
    ''' <summary>
    ''' Wakes the worker early when an item is added or Enabled changes; otherwise the worker
    ''' rechecks every second.
    ''' </summary>
    Private _wake As New AutoResetEvent(False)
    ''' <summary>
    ''' Created by the first _Add and never replaced. It is a background thread, so it does not keep
    ''' the process alive.
    ''' </summary>
    Private _worker As Thread

    ''' <summary>
    ''' Built before the engine's logger and licence are set, so it only keeps the references.
    ''' </summary>
    Friend Sub New(ByRef SMS_Class As SMS)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
    End Sub

    'False holds the items; True (the default) lets the worker send them.
    Public Property Enabled() As Boolean Implements IQueue.Enabled
        Get
            _objSend.ReportPendingError()
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _objSend.ReportPendingError()
            _enabled = Value
            ' Wakes the worker at once instead of after its one-second wait.
            _wake.Set()
        End Set
    End Property

    'Number of items still waiting to be sent.
    Public ReadOnly Property Count() As Integer Implements IQueue.Count
        Get
            _objSend.ReportPendingError()
            SyncLock _items
                Return _items.Count
            End SyncLock
        End Get
    End Property

    'Drops every waiting item.
    Public Function Clear() As Boolean Implements IQueue.Clear
        _objSend.ReportPendingError()
        Try
            SyncLock _items
                ' Only waiting items are dropped; one the worker has already taken is still sent
                ' and still raises its events.
                _items.Clear()
            End SyncLock
            Return True
        Catch ex As Exception
            _objSend.Logger.WriteTimestampedLine("Queue.Clear: " & ex.Message, System.DateTime.Now)
            Return False
        End Try
    End Function

    Friend Function EnqueueSms(ByVal destinationNumber As String, ByVal textMessage As String, ByVal priority As Integer, ByVal alertMessage As Boolean, ByVal dataCoding As Integer, ByVal longMessageMode As Integer, ByVal deliveryReport As Boolean, ByVal validity As Integer) As String
        ' Sms items carry the alert, data coding and long-mode options; their ports stay 0.
        Dim item As New QueueItem(QueueItemKind.Sms, destinationNumber, textMessage, priority, deliveryReport, validity)
        item.Alert = alertMessage : item.DataCoding = dataCoding : item.LongMode = longMessageMode
        Return _Add(item)
    End Function

    'Smart messages, and the kinds sent like them: destination port before source port.
    Friend Function EnqueueSmartMessage(ByVal destinationNumber As String, ByVal textMessage As String, ByVal priority As Integer, ByVal deliveryReport As Boolean, ByVal validity As Integer, ByVal destinationPort As Integer, ByVal sourcePort As Integer, Optional ByVal Kind As QueueItemKind = QueueItemKind.SmartMessage) As String
        ' PortMessage passes WapPush, VCard or PictureSms here; other callers get SmartMessage by
        ' default.
        Dim item As New QueueItem(Kind, destinationNumber, textMessage, priority, deliveryReport, validity)
        item.DestinationPort = destinationPort : item.SourcePort = sourcePort
        Return _Add(item)
    End Function

    'vCalendar content, already built by the caller.
    Friend Function _AddItemToQueue(ByVal destination As String, ByVal content As String, ByVal priority As Integer, ByVal validity As Integer, ByVal deliveryReport As Boolean) As String
        Return _Add(New QueueItem(QueueItemKind.VCalendar, destination, content, priority, deliveryReport, validity))
    End Function

    ''' <summary>
    ''' Callers hold ResponseSignal here, so this only stores the item and wakes the worker.
    ''' Returns the item's key, or "" on failure.
    ''' </summary>
    Private Function _Add(ByVal item As QueueItem) As String
        Try
            ' A new GUID string is returned to the caller and repeated in the Sending and Sent
            ' events, so each event can be matched to this call.
            item.Key = Guid.NewGuid().ToString()
            SyncLock _items
                _items.Add(item)
                ' Starting the worker inside the lock means two concurrent adds cannot start two
                ' workers.
                If _worker Is Nothing Then
                    _worker = New Thread(AddressOf _Work)
                    _worker.IsBackground = True
                    _worker.Start()
                End If
            End SyncLock
            _wake.Set()
            Return item.Key
        Catch ex As Exception
            _objSend.Logger.WriteTimestampedLine("Queue.Add: " & ex.Message, System.DateTime.Now)
            Return ""
        End Try
    End Function

    'Takes the highest priority (lowest value), oldest first, while Enabled; ends once SMS is disposed.
    Private Sub _Work()
        ' The worker ends when the engine reference becomes Nothing. This is checked once per
        ' pass, so it can take up to a second, or the length of a send.
        Do While _objSMS.Engine IsNot Nothing
            Dim item As QueueItem = Nothing
            SyncLock _items
                ' While disabled, nothing is taken; the worker wakes every second or on _wake and
                ' leaves the items in place.
                If _enabled Then
                    For Each i As QueueItem In _items
                        ' Lowest value wins, and a strict less-than keeps the earliest of equal
                        ' priorities, since items are appended in add order. Priorities [2, 1, 1]
                        ' pick the second item.
                        If item Is Nothing OrElse i.Priority < item.Priority Then item = i
                    Next
                    If item IsNot Nothing Then _items.Remove(item)
                End If
            End SyncLock
            ' The send happens outside the lock, so Count, Clear and _Add are not blocked during a
            ' modem exchange.
            If item Is Nothing Then _wake.WaitOne(1000) Else _Send(item)
        Loop
    End Sub

    'Raises Sending, sends through the engine under ResponseSignal, then raises Sent.
    Private Sub _Send(ByVal item As QueueItem)
        Dim response As String = ""
        Dim code As Long = 0
        Dim text As String = ""
        Dim ok As Boolean = False
        ' Converted back to the public enum only for the event arguments.
        Dim priority As QueuePriority = CType(item.Priority, QueuePriority)

        Try
            Select Case item.Kind
                Case QueueItemKind.Sms : RaiseEvent QueuedSmsSending(New QueueSMSSendingEventArgs(item.Key, item.Destination, priority))
                Case QueueItemKind.WapPush : RaiseEvent QueuedWapPushSending(New QueueWapPushSendingEventArgs(item.Key, item.Destination, priority))
                Case QueueItemKind.VCard : RaiseEvent QueuedVCardSending(New QueueVCardSendingEventArgs(item.Key, item.Destination, priority))
                Case QueueItemKind.VCalendar : RaiseEvent QueuedVCalendarSending(New QueueVCalendarSendingEventArgs(item.Key, item.Destination, priority))
                Case QueueItemKind.SmartMessage : RaiseEvent QueuedSmartMessageSending(New QueueSmartMessageSendingEventArgs(item.Key, item.Destination, priority))
                Case QueueItemKind.PictureSms : RaiseEvent QueuedPictureSmsSending(New QueuePictureSMSSendingEventArgs(item.Key, item.Destination, priority))
            End Select

            ' Waits with no timeout for the engine, so a Sent event may follow its Sending event
            ' much later.
            _objSend.ResponseSignal.WaitOne()
            Try
                _objSend.ReportPendingError()
                Select Case item.Kind
                    Case QueueItemKind.Sms
                        response = _objSend.SendMessage(item.Destination, item.Text, item.Alert, item.DataCoding, item.LongMode, item.Report, item.Validity)
                        ' Each sender reports its failure through different engine properties, so
                        ' the code and text are read right after the matching call.
                        code = _objSend.LastErrorCode : text = _objSend.LastError
                    Case QueueItemKind.VCalendar
                        response = _objSend._SendCalendar(item.Text, item.Destination, item.Validity, item.Report)
                        code = _objSend.ErrorCode : text = _objSend.ErrorMessage
                    Case Else
                        response = _objSend.SendSmartMessage(item.Text, item.Destination, item.Validity, item.Report, item.SourcePort, item.DestinationPort)
                        code = _objSend.SmartErrorCode : text = _objSend.SmartErrorText
                End Select
                ' A failure the sender did not describe itself is the engine's recorded error.
                ok = response.Length > 0
                ' Any non-empty response counts as sent, and its code and text are cleared even if
                ' the engine holds older values.
                If ok Then
                    code = 0 : text = ""
                ElseIf code = 0 Then
                    code = _objSend.CurrentErrorCode : text = _objSend.CurrentErrorText
                End If
            Finally
                ' Releases the engine even when a sender throws, so PortMessage, Message.Delete
                ' and later items can proceed.
                _objSend.ResponseSignal.Set()
            End Try
        Catch ex As Exception
            ' After an exception, ok stays False and the response stays empty; the Sent event
            ' below is still raised.
            _objSend.Logger.WriteTimestampedLine("Queue.Send: " & ex.Message, System.DateTime.Now)
        End Try

        ' Exactly one Sent event per taken item, raised after ResponseSignal has been released.
        Select Case item.Kind
            Case QueueItemKind.Sms : RaiseEvent QueuedSmsSent(New QueueSMSSentEventArgs(item.Key, item.Destination, ok, response, code, text))
            Case QueueItemKind.WapPush : RaiseEvent QueuedWapPushSent(New QueueWapPushSentEventArgs(item.Key, item.Destination, ok, response, code, text))
            Case QueueItemKind.VCard : RaiseEvent QueuedVCardSent(New QueueVCardSentEventArgs(item.Key, item.Destination, ok, response, code, text))
            Case QueueItemKind.VCalendar : RaiseEvent QueuedVCalendarSent(New QueueVCalendarSentEventArgs(item.Key, item.Destination, ok, response, code, text))
            Case QueueItemKind.SmartMessage : RaiseEvent QueuedSmartMessageSent(New QueueSmartMessageSentEventArgs(item.Key, item.Destination, ok, response, code, text))
            Case QueueItemKind.PictureSms : RaiseEvent QueuedPictureSmsSent(New QueuePictureSMSSentEventArgs(item.Key, item.Destination, ok, response, code, text))
        End Select
    End Sub

    'One waiting message: the common send settings, plus the SMS options or the ports.
    Private Class QueueItem
        ''' <summary>
        ''' Filled by _Add; empty until then.
        ''' </summary>
        Friend Key As String = ""
        Friend Kind As QueueItemKind
        Friend Destination As String
        Friend Text As String
        Friend Priority As Integer
        Friend Report As Boolean
        Friend Validity As Integer
        Friend Alert As Boolean
        Friend DataCoding As Integer
        Friend LongMode As Integer
        ''' <summary>
        ''' Used only for kinds other than Sms and VCalendar.
        ''' </summary>
        Friend SourcePort As Integer
        Friend DestinationPort As Integer

        Friend Sub New(ByVal kind As QueueItemKind, ByVal destination As String, ByVal text As String, ByVal priority As Integer, ByVal report As Boolean, ByVal validity As Integer)
            Me.Kind = kind : Me.Destination = destination : Me.Text = text
            Me.Priority = priority : Me.Report = report : Me.Validity = validity
        End Sub
    End Class

End Class

End Namespace
