Option Explicit On

Imports System.Threading
Imports SerialDevice

Namespace garmeLin

'The messages read from the modem's memory by Refresh, by 1-based index.
Public Class Inbox
    Implements IInbox

    ''' <summary>
    ''' _objSMS is the owning SMS object. _objSend is its engine, read once in the constructor and
    ''' used for every call afterwards.
    ''' </summary>
    Private _objSMS As SMS
    Private _objSend As SerialModem
    ''' <summary>
    ''' Starts True, so long messages are joined unless a caller turns this off before Refresh.
    ''' </summary>
    Private _concatenate As Boolean = True

    ''' <summary>
    ''' The inbox keeps no message list of its own. Count, Clear and Refresh all work on the
    ''' engine's _inboxMessages.
    ''' </summary>
    Friend Sub New(ByRef SMS_Class As SMS)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
    End Sub

    'Same as SMS.inbox(Index): Nothing and error 5001 when out of range.
    Public Function Message(ByVal Index As Integer) As garmeLin.Message Implements IInbox.Message
        Return _objSMS.inbox(Index)
    End Function

    'Joins the parts of a long message into one message on Refresh.
    Public Property Concatenate() As Boolean Implements IInbox.Concatenate
        Get
            ' Any pending engine error is reported first, in the getter and the setter alike,
            ' before the flag is read or written.
            _objSend.ReportPendingError()
            Return _concatenate
        End Get
        Set(ByVal Value As Boolean)
            _objSend.ReportPendingError()
            _concatenate = Value
        End Set
    End Property

    Public Function Refresh() As Boolean Implements IInbox.Refresh
        Return Refresh(MessageType.ReceivedAllMessages, False)
    End Function

    Public Function Refresh(ByVal ReadMessageType As garmeLin.MessageType) As Boolean Implements IInbox.Refresh
        Return Refresh(ReadMessageType, False)
    End Function

    'Reads the messages of the given type; CleanUpMemory then deletes them from the modem.
    Public Function Refresh(ByVal ReadMessageType As garmeLin.MessageType, ByVal CleanUpMemory As Boolean) As Boolean Implements IInbox.Refresh
        Dim objParameters As New InboxRequest(CInt(ReadMessageType), CleanUpMemory)

        ' Registers a one-shot wait (True) with no timeout (-1) on ResponseSignal. The read itself
        ' runs in _RefreshCallback on a pool thread once the signal is set, and objParameters
        ' carries the arguments and the result between the two threads.
        ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, New WaitOrTimerCallback(AddressOf _RefreshCallback), objParameters, -1, True)

        ' Polls every millisecond and pumps Windows messages with DoEvents, so the calling UI
        ' thread keeps responding. A UI event handled here can therefore enter Inbox code again
        ' before this call returns.
        Do While objParameters.IsPending
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Loop

        ' _succeeded starts False, so an exception in the callback before ExecuteCommand finishes
        ' yields False.
        Return objParameters._succeeded
    End Function

    Public ReadOnly Property HasMessages() As Boolean Implements IInbox.HasMessages
        Get
            ' HasMessages and IsEmpty both read Count, so they also report any pending engine
            ' error first.
            Return Count > 0
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean Implements IInbox.IsEmpty
        Get
            Return Count = 0
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IInbox.Count
        Get
            _objSend.ReportPendingError()
            Return _objSend._inboxMessages.Count
        End Get
    End Property

    'Empties the inbox; the modem's memory is left as it is.
    Public Function Clear() As Boolean Implements IInbox.Clear
        _objSend.ReportPendingError()
        Try
            ' The list is cleared before SimStore. If clearing the list throws, SimStore is left
            ' untouched, and the method logs and returns False.
            _objSend._inboxMessages.Clear()
            _objSend.SimStore.ClearQueue()
            Return True
        Catch ex As Exception
            _objSend.Logger.WriteTimestampedLine("Inbox.Clear: " & ex.Message, System.DateTime.Now)
            Return False
        End Try
    End Function

    Private Sub _RefreshCallback(ByVal state As Object, ByVal timedOut As Boolean)
        Dim objParameters As InboxRequest = DirectCast(state, InboxRequest)

        Try
            _objSend.ReportPendingError()
            ' The shared list is emptied before the read, so a failed read leaves the inbox empty
            ' instead of holding its previous contents.
            _objSend._inboxMessages.Clear()
            ' The engine takes this inbox's Concatenate value just before ExecuteCommand. A change
            ' to Concatenate therefore affects the next Refresh, not messages already read.
            _objSend.InboxConcatenate = _concatenate

            ' ExecuteCommand's codes 0, 1 and 2 are MessageType's values.
            objParameters._succeeded = _objSend.ExecuteCommand(objParameters._type, False)

            If objParameters._succeeded Then
                ' Messages are deleted from the modem only after a successful read, and only the
                ' ones now in the list.
                If objParameters._cleanUp Then
                    For Each objMessage As Message In _objSend._inboxMessages
                        objMessage._DeleteFromModem()
                    Next
                End If
            ElseIf _objSend.ErrorCode > 0 Then
                _objSend.ReportError(_objSend.ErrorCode, _objSend.ErrorMessage & "", "Inbox.Refresh", System.DateTime.Now)
            ElseIf _objSend.LastErrorCode > 0 Then
                _objSend.ReportError(_objSend.LastErrorCode, _objSend.LastError & "", "Inbox.Refresh", System.DateTime.Now)
            End If
        Catch ex As Exception
            _objSend.Logger.WriteTimestampedLine("Inbox.Refresh: " & ex.Message, System.DateTime.Now)
        Finally
            ' The Finally always runs. Clearing IsPending ends the wait loop in Refresh, and
            ' setting ResponseSignal again leaves it raised for the next request that waits on it.
            objParameters.IsPending = False
            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    'One Refresh or Delete call; IsPending stays True until its callback ends.
    Friend Class InboxRequest
        ''' <summary>
        ''' Starts True, and only the Finally in the callback sets it False, so the wait loop ends
        ''' even when the read throws.
        ''' </summary>
        Friend IsPending As Boolean = True
        Friend _succeeded As Boolean = False
        Friend _type As Integer
        Friend _cleanUp As Boolean

        Friend Sub New(ByVal type As Integer, ByVal cleanUp As Boolean)
            _type = type
            _cleanUp = cleanUp
        End Sub
    End Class

End Class

End Namespace
