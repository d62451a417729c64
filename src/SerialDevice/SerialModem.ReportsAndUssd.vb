' Drains two reply queues held in _responseBuffer: stored delivery-report indications and USSD
' replies, each through a callback with the thread-pool wait-callback signature. Each pass takes
' the front entry under _queueLock, releases the lock, then parses outside it, so other threads
' can keep queuing while decoding runs. A delivery report is fetched from storage through
' ReadStorageEntry, its PDU hex is walked field by field, and a NewDeliveryReportEventArgs is
' raised on the thread pool. A USSD reply is split into status, text and coding scheme, decoded,
' and raised as NewUSSDReceivedEventArgs. A failure on one entry is logged and the loop moves on,
' and StoredReportsFinished or UssdFinished is set when a loop ends so a waiter can continue.
Imports Diagnostics2
Imports Buffers
Imports Resources2
Imports garmeLin
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Timers
Imports System.Runtime.InteropServices


Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable

    ''==============================================================================
    ''##############################################################################
    ''Long/Short Messages Processing
    ''##############################################################################
    ''==============================================================================
#Region "Long/Short Messages Processing"


    ''' <summary>
    ''' Process incoming data
    ''' </summary>
    Private Sub ProcessStoredDeliveryReports(ByVal state As Object, ByVal timedOut As Boolean)
        ' Returning here happens before the Try, so StoredReportsFinished is not set on this path.
        If StringTable.GetFlag(92) Then Exit Sub

        ' These variables are declared once, outside the loop. A field set in only one branch,
        ' such as senderNumber when numberLength is zero, keeps the previous report's value.
        Dim rawMessage As String = ""
        Dim trimChars As Char()
        ' source is DefaultStorage. It is passed to every DecodeRequest alongside the storage name
        ' parsed from the indication.
        Dim source As String = DefaultStorage
        ' trimChars is built once and reused to strip both the raw indication and the storage
        ' reply.
        trimChars = StringTable.GetString(46956).ToCharArray()
        Dim storage As String = ""
        Dim entryIndex As String = ""
        Dim parts() As String
        Dim pduParts() As String
        Dim request As DecodeRequest
        Dim reply As String = ""
        Dim pdu As String = ""
        Dim numberLength As Integer = 0
        Dim typeOfAddress As String = ""
        Dim senderNumber As String = ""
        Dim protocolHex As String = ""
        Dim protocolBits As String = ""
        Dim replyPath As String = ""
        Dim dataHeader As String = ""
        Dim codingBit As String = ""
        Dim reference As Integer = 0
        Dim addressLength As Integer = 0
        Dim addressType As String = ""
        Dim recipient As String = ""
        Dim centerTime As String = ""
        Dim centerYear As String = "" : Dim centerMonth As String = ""
        Dim centerDay As String = "" : Dim centerHour As String = ""
        Dim centerMinute As String = "" : Dim centerSecond As String = ""
        Dim centerZone As String = ""
        Dim centerDate As Date = Nothing
        Dim centerOffset As Long = 0
        Dim centerZoneMinutes As Integer = 0
        Dim dischargeTime As String = ""
        Dim dischargeYear As String = "" : Dim dischargeMonth As String = ""
        Dim dischargeDay As String = "" : Dim dischargeHour As String = ""
        Dim dischargeMinute As String = "" : Dim dischargeSecond As String = ""
        Dim dischargeZone As String = ""
        Dim dischargeDate As Date = Nothing
        Dim dischargeOffset As Long = 0
        Dim dischargeZoneMinutes As Integer = 0
        Dim statusHex As String = ""
        Dim status As Long
        Dim delivered As Boolean = False
        Dim reportArgs As NewDeliveryReportEventArgs

        Try
            Try
                ' Count is read without the lock only as a loop guard. It is checked again under
                ' the lock before an item is taken, since another thread may have emptied the
                ' queue in between.
                Do While _responseBuffer.StoredReportIndications.Count > 0
                    ' Waits at most _lockTimeout for the queue lock.
                    If System.Threading.Monitor.TryEnter(_queueLock, _lockTimeout) Then
                        Try
                            If _responseBuffer.StoredReportIndications.Count > 0 Then
                                ' Index 1 is the front, so indications are handled in queue order.
                                ' The item is removed while the lock is still held, so no other
                                ' caller can take the same entry.
                                rawMessage = _responseBuffer.StoredReportIndications.Item(1).ToString
                                _responseBuffer.StoredReportIndications.Remove(1)
                            Else
                                ' Exit Sub inside this Try still runs both Finally blocks,
                                ' releasing the lock and setting StoredReportsFinished.
                                Exit Sub
                            End If

                        Catch ex As Exception

                        Finally
                            ' Releasing in Finally means a failure while reading the queue never
                            ' leaves _queueLock held.
                            System.Threading.Monitor.Exit(_queueLock)
                        End Try
                    Else
                        ' When the lock cannot be had in time, error 9011 is recorded and the
                        ' whole drain stops. Entries still queued stay for a later call, and the
                        ' outer Finally still sets StoredReportsFinished.
                        ReportError(9011, StringTable.GetString(46964),
                                    StringTable.GetString(47084), Date.Now)
                        ReportPendingError()
                        Exit Sub
                    End If
                    ''receives buffer data of 160 characters.
                    Logger.WriteTimestampedLine(StringTable.GetString(47102) & rawMessage,
                                                Date.Now())

                    ''--------------------------------------------------
#Region "Trim pre-processing"
                    ' Everything from here to the event raise is handled per indication. Any
                    ' exception lands in the catch below, is logged, and the loop goes on with the
                    ' next entry. This includes a field too short for Right, which raises on a
                    ' negative length, and a date part CInt cannot read.
                    Try
                        ' Trims, uppercases and strips a fixed marker. The result must be nonempty
                        ' and must contain a second marker, or the indication is rejected.
                        rawMessage = rawMessage.Trim(trimChars).ToUpper.Trim.Replace(StringTable.GetString(47130),
                                                                                    "").Trim()
                        If rawMessage.Length <= 0 OrElse
                            rawMessage.Contains(StringTable.GetString(47146)) = False Then
                            Throw New Exception(StringTable.GetString(47152))
                        End If
                        ' Splits the indication on a set of separator characters.
                        parts = rawMessage.Split(StringTable.GetString(47252).ToCharArray)
                        ' At least two fields are needed: the storage before the separator and the
                        ' entry index after it.
                        If parts.GetUpperBound(0) < 1 Then _
                            Throw New Exception(StringTable.GetString(47258))
                        ''extracts index[0] from split "MobileNo"
                        storage = parts(0).Replace(StringTable.GetString(47390),
                                                  "").Trim
                        ''extracts index[1] from split sender MsgTime,Sender Name
                        entryIndex = parts(1).Trim
                        ' Builds the read request from the entry index and storage taken from the
                        ' indication, plus the default storage.
                        request = New DecodeRequest(entryIndex,
                                                    storage, source, True)
                        ' ReadStorageEntry runs once, when ResponseSignal is signalled; -1 means
                        ' the wait has no timeout. The request object carries the arguments in and
                        ' the reply back.
                        ThreadPool.RegisterWaitForSingleObject(ResponseSignal, AddressOf ReadStorageEntry, request, -1, True)
                        ' Blocks this thread with no timeout until the request's CompletedSignal
                        ' is set. The drain goes on only after the stored entry has been read.
                        request.CompletedSignal.WaitOne()
                        reply = request.Reply
                        If Not (request Is Nothing) Then request = Nothing
                        ' An empty reply, or one containing a fixed marker, counts as a failed
                        ' read.
                        If reply.Trim(trimChars).Trim().Length <= 0 OrElse
                            reply.Contains(StringTable.GetString(47396)) Then _
                            Throw New Exception(StringTable.GetString(47410))
                        reply = NormalizeNumber(reply, True, False,
                                                        False).Trim(trimChars).Trim()
                        If reply.Contains(StringTable.GetString(47464)) = False Then Throw New Exception()
                        ' The PDU is the text after the first occurrence of the split marker. A
                        ' reply with no second part throws and is logged.
                        pduParts = reply.Split(New String(0) {StringTable.GetString(47472)},
                                                       StringSplitOptions.None)
                        If pduParts.GetUpperBound(0) < 1 Then Throw New Exception()
                        pdu = pduParts(1).ToUpper
                        ''get the TaOA (Type of Address) of the sender
                        ''get the mobile number length
                        numberLength = ParseHex(Left(pdu, 2)) * 2
                        ' numberLength is the leading length byte doubled, turning octets into hex
                        ' digits; here that byte is cut off. For a leading byte of 07,
                        ' numberLength is 14: two digits for the type of address and twelve for
                        ' the number.
                        pdu = Right(pdu, pdu.Length - 2)
                        ' A zero length byte means no address field follows, and parsing goes
                        ' straight to the flags byte.
                        If numberLength > 0 Then
                            ''get mobile number in hexadecimal format
                            typeOfAddress = Left(pdu, 2)
                            ' Only numberLength - 2 digits remain for the number, because the type
                            ' byte counted in the length is removed here. The Right call after the
                            ' number cuts exactly those digits. A trailing padding character, left
                            ' by an odd digit count, is dropped from the swapped number.
                            pdu = Right(pdu, pdu.Length - 2)
                            ''get the mobile number
                            senderNumber = SwapCharPairs(Left(pdu, numberLength - 2))
                            ''remove (F) character if present
                            If String.Compare(Right(senderNumber,
                                                    1),
                                              StringTable.GetString(47480), True) = 0 Then _
                                senderNumber = Left(senderNumber,
                                                    senderNumber.Length - 1)
                            ''for International numbers identified by TaOA
                            ''prepend the leading "+" character
                            If String.Compare(typeOfAddress, StringTable.GetString(47486), True) = 0 Then _
                                senderNumber = StringTable.GetString(47494) & senderNumber
                            ''remove the sender mobile number
                            ''hex data from the SMS string
                            pdu = Right(pdu,
                                        pdu.Length - numberLength + 2)
                        End If
                        ''--------------------------------------------------
                        ''get protocol identifier/ type of SMS in hex
                        protocolHex = Left(pdu, 2)
                        ''remove the protocol identifier data
                        pdu = Right(pdu, pdu.Length - 2)
                        ' The flags byte comes from the front. From MapToCodes' result, position 2
                        ' is read as reply path, position 3 as a coding flag, and positions 7 to 8
                        ' as a two-character field that must match a fixed value.
                        protocolBits = MapToCodes(protocolHex)
                        ''get reply path setting(first bit) and User Data Header Indicator
                        ''from the returned protocol id binary string
                        replyPath = Mid(protocolBits, 2, 1)
                        dataHeader = Mid(protocolBits, 7, 2)
                        ' A mismatch means the parse wrongly assumed a leading address field.
                        ' Parsing restarts from the start of the PDU, reading its first byte as
                        ' the flags byte and discarding the earlier address parse. The report is
                        ' rejected if the field still does not match.
                        If dataHeader <> StringTable.GetString(47500) Then
                            ''reinitiate processing of SMS values
                            ''desite it being invalid datacoding
                            pdu = pduParts(1).ToUpper
                            protocolHex = Left(pdu, 2)
                            ''remove the protocol identifier data
                            pdu = Right(pdu, pdu.Length - 2)
                            protocolBits = MapToCodes(protocolHex)
                            ''get reply path setting(first bit) and User Data Header Indicator
                            ''from the returned protocol id binary string
                            replyPath = Mid(protocolBits, 2, 1)
                            dataHeader = Mid(protocolBits, 7, 2)
                            If dataHeader <> StringTable.GetString(47508) Then Throw New Exception(StringTable.GetString(47516))
                        End If
                        ''----------------------------------------------
                        codingBit = Mid(protocolBits, 3, 1)
                        ' When the coding flag equals a fixed value, parsing makes the same
                        ' restart from the start of the PDU. The report is rejected if the field
                        ' then mismatches or the flag keeps that value.
                        If codingBit = StringTable.GetString(47598) Then
                            pdu = pduParts(1).ToUpper
                            protocolHex = Left(pdu, 2)
                            ''remove the protocol identifier data
                            pdu = Right(pdu, pdu.Length - 2)
                            protocolBits = MapToCodes(protocolHex)
                            ''get reply path setting(first bit) and User Data Header Indicator
                            ''from the returned protocol id binary string
                            replyPath = Mid(protocolBits, 2, 1)
                            dataHeader = Mid(protocolBits, 7, 2)
                            If dataHeader <> StringTable.GetString(47604) Then Throw New Exception(StringTable.GetString(47612))
                            codingBit = Mid(protocolBits, 3, 1)
                            If codingBit = StringTable.GetString(47694) Then _
                                Throw New Exception(StringTable.GetString(47700))
                        End If
                        ' The byte after the flags is the report's reference. It is the first
                        ' field of the event, so a handler can match it to a sent message.
                        reference = ParseHex(Left(pdu, 2))
                        pdu = Right(pdu, pdu.Length - 2)
                        ' This length counts digits, not octets. An odd count is rounded up
                        ' because the digits fill whole octets with one padding character: 11
                        ' digits make addressLength 12 hex characters.
                        addressLength = ParseHex(Left(pdu, 2))
                        If (addressLength Mod 2) <> 0 Then _
                            addressLength += 1
                        pdu = Right(pdu, pdu.Length - 2)
                        addressType = Left(pdu, 2)
                        ''remove the TaOA data
                        pdu = Right(pdu, pdu.Length - 2)
                        recipient = Left(pdu, addressLength)
                        ' One type value sends the field through DecodeFrame with 7 and the
                        ' length. Any other value is pair-swapped and loses a trailing padding
                        ' character.
                        If addressType = StringTable.GetString(47778) Then
                            recipient = DecodeFrame(recipient, 7,
                                                    StringTable.GetString(47786), addressLength)
                        Else
                            recipient = SwapCharPairs(recipient)
                            If UCase(Right(recipient, 1)) = StringTable.GetString(47792) Then recipient = Left(recipient, recipient.Length - 1)
                        End If
                        ''if TaOA = International, prepend a "+" character
                        If addressType = StringTable.GetString(47798) Then _
                            recipient = StringTable.GetString(47806) & recipient
                        ' Removes the recipient field. Two 14-digit timestamps and the status byte
                        ' remain.
                        pdu = Right(pdu,
                                    pdu.Length - addressLength)
                        ''get the sender service center time
                        centerTime = SwapCharPairs(Left(pdu,
                                                        14))
                        ''get the year
                        centerYear = Mid(centerTime, 1, 2)
                        ''get the month
                        centerMonth = Mid(centerTime, 3, 2)
                        ''get the day
                        centerDay = Mid(centerTime, 5, 2)
                        ''get the hour
                        centerHour = Mid(centerTime, 7, 2)
                        ''get the minutes
                        centerMinute = Mid(centerTime, 9, 2)
                        ''get the seconds
                        centerSecond = Mid(centerTime, 11, 2)
                        ''get the timezone setting
                        centerZone = Mid(centerTime, 13, 2)
                        ' After pair swapping, the 14 digits read as year, month, day, hour,
                        ' minute, second and zone, two digits each. A fixed prefix goes in front
                        ' of the two-digit year before CInt, and DateSerial builds the date.
                        centerDate = DateSerial(CInt(StringTable.GetString(47812) & centerYear),
                                                CInt(centerMonth), CInt(centerDay))
                        ' The time of day is added as a count of seconds. 13:45:30 gives 13*3600 +
                        ' 45*60 + 30 = 49530.
                        centerDate =
                            DateAdd(StringTable.GetString(47820),
                                    CLng(centerHour) * 3600 + CLng(centerMinute) * 60 + CLng(centerSecond),
                                    centerDate)
                        ' The zone counts quarter hours, so it is multiplied by 15 to get minutes.
                        ' One first character from MapToCodes reads the two digits directly as a
                        ' positive count, so 08 gives 120 minutes. Otherwise the characters from
                        ' position 2 on are prefixed, passed to DecodeBitGroups, and the minutes
                        ' are negated.
                        If Mid(MapToCodes(centerZone),
                               1, 1) =
                            StringTable.GetString(47826) Then
                            Try
                                ' A zone CLng cannot read gives an offset of 0 instead of
                                ' rejecting the report.
                                centerOffset = CLng(centerZone) * 15
                            Catch ex As Exception
                                centerOffset = 0
                            End Try
                            centerZoneMinutes = CInt(centerOffset)
                        Else
                            Try
                                centerOffset =
                                    CLng(DecodeBitGroups(StringTable.GetString(47832) &
                                                         Mid(MapToCodes(
                                                             centerZone), 2, 7), 2)) * 15
                            Catch ex As Exception
                                centerOffset = 0
                            End Try
                            ' centerDate itself is never shifted by the zone. The signed minutes
                            ' travel separately in the event.
                            centerZoneMinutes = -CInt(centerOffset)
                        End If
                        ' Removes the first timestamp, leaving the second at the front.
                        pdu = Right(pdu,
                                    pdu.Length - 14)
                        ''============================================
                        ''get the message reciept 
                        dischargeTime = SwapCharPairs(Left(pdu,
                                                           14))
                        ''get the year
                        dischargeYear = Mid(dischargeTime, 1, 2)
                        ''get the month
                        dischargeMonth = Mid(dischargeTime, 3, 2)
                        ''get the day
                        dischargeDay = Mid(dischargeTime, 5, 2)
                        ''get the hour
                        dischargeHour = Mid(dischargeTime, 7, 2)
                        ''get the minutes
                        dischargeMinute = Mid(dischargeTime, 9, 2)
                        ''get the seconds
                        dischargeSecond = Mid(dischargeTime, 11, 2)
                        dischargeZone = Mid(dischargeTime, 13, 2)
                        ' The second timestamp is parsed exactly like the first, into
                        ' dischargeDate and dischargeZoneMinutes. Its date is likewise left
                        ' unconverted.
                        dischargeDate = DateSerial(CInt(StringTable.GetString(47838) & dischargeYear),
                                                   CInt(dischargeMonth), CInt(dischargeDay))
                        dischargeDate =
                            DateAdd(StringTable.GetString(47846),
                                    CLng(dischargeHour) * 3600 + CLng(dischargeMinute) * 60 + CLng(dischargeSecond),
                                    dischargeDate)
                        If Mid(MapToCodes(dischargeZone),
                               1, 1) =
                            StringTable.GetString(47852) Then
                            Try
                                ' As above, an unreadable zone gives an offset of 0.
                                dischargeOffset = CLng(dischargeZone) * 15
                            Catch ex As Exception
                                dischargeOffset = 0
                            End Try
                            dischargeZoneMinutes = CInt(dischargeOffset)
                        Else
                            Try
                                dischargeOffset =
                                    CLng(DecodeBitGroups(StringTable.GetString(47858) &
                                                         Mid(MapToCodes(
                                                             dischargeZone), 2, 7), 2)) * 15
                            Catch ex As Exception
                                dischargeOffset = 0
                            End Try
                            dischargeZoneMinutes = -CInt(dischargeOffset)
                        End If
                        ' Removes the second timestamp so the status byte is at the front.
                        pdu = Right(pdu,
                                    pdu.Length - 14)
                        ' Two hex characters keep status within 0 to 255, and the ranges below
                        ' cover that whole span.
                        statusHex = Left(pdu, 2)
                        ''------------------------------------------------------------------------------
                        status = ParseHex(statusHex)
                        ' A reserved or not yet final status (3 to 63, 128 to 255) skips this
                        ' report, and the loop goes on with the next queued reply.
                        If status >= 3 AndAlso status <= 63 Then
                            Continue Do
                        ElseIf status >= 128 AndAlso status <= 255 Then
                            Continue Do
                        Else
                            ' Only statuses 0 to 2 count as delivered. The final errors, 64 to
                            ' 127, raise a report with delivered set to False.
                            If status >= 0 AndAlso
                               status <= 2 Then
                                delivered = True
                            Else
                                delivered = False
                            End If
                            reportArgs = New NewDeliveryReportEventArgs(reference, recipient, delivered,
                                                                        dischargeDate, dischargeZoneMinutes, centerDate, centerZoneMinutes)
                            ' The event is raised on the thread pool so handler work does not hold
                            ' up the rest of the queue. Each report builds its own args object, so
                            ' queued raises never share one.
                            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf RaiseDeliveryReport), reportArgs)
                        End If
                    Catch ex As Exception
                        ' The message of the failure for this one indication is logged before the
                        ' loop continues.
                        Logger.WriteTimestampedLine(StringTable.GetString(47864) & ex.Message,
                                                    Date.Now())
                    End Try

#End Region
                    ''--------------------------------------------------
                Loop
            Catch ex As Exception

            End Try
        Finally
            ' Set on every exit from the Try, including early Exit Sub, so a waiter on
            ' StoredReportsFinished is released.
            StoredReportsFinished.Set()

        End Try
    End Sub

    ''' <summary>
    ''' XORs each character code with a value from Rnd, after reseeding the generator with the
    ''' negated text length. The key stream therefore depends only on the length. Passing the result
    ''' through again restores the input, because the same values are XORed back.
    ''' </summary>
    Friend Function XorWithRandomKey(ByVal text As String) As String
        Dim index As Integer
        ' Rnd with a negative argument reseeds from it, so every call with the same length replays
        ' the same sequence. An empty string gives 0, which does not reseed, but the loop then
        ' runs zero times and "" is returned.
        Dim seed As Integer = -(text.Length)
        Dim result As String = "" : Rnd(seed)
        ' Mid(text, index) yields the tail from index, and AscW takes its first character. Rnd() *
        ' 99 is a Single below 99, rounded to a whole number for Xor, so each key value is 0 to
        ' 99.
        For index = 1 To text.Length
            result += ChrW(AscW(Mid(text, index)) _
                           Xor Rnd() * 99).ToString
        Next
        Return result
    End Function


    ''' <summary>
    ''' Drains _responseBuffer.UssdReplies with the same lock, error and finish handling as the
    ''' delivery-report loop.
    ''' </summary>
    Private Sub ProcessUssdMessages(ByVal state As Object, ByVal timedOut As Boolean)
        ' Returning here happens before the Try, so UssdFinished is not set on this path.
        If StringTable.GetFlag(96) Then Exit Sub

        Dim rawMessage As String = ""
        Dim status As Integer = -1
        Dim schemeBits As String = ""
        Dim parts As String()
        Dim encodedText As String = ""
        Dim decodedText As String = ""
        Dim ussdArgs As NewUSSDReceivedEventArgs = Nothing
        Dim groupBits As String = "" : Dim subBits As String = ""
        Dim charsetBits As String = "" : Dim classBits As String = ""
        Dim groupKey As String = "" : Dim charsetKey As String = ""
        Try
            Try
                Do While _responseBuffer.UssdReplies.Count > 0
                    ' Every field is cleared at the top of each pass, including after Continue Do,
                    ' so nothing from an earlier reply leaks into the next decode.
                    rawMessage = "" : status = -1 : schemeBits = ""
                    groupBits = "" : subBits = ""
                    charsetBits = "" : classBits = ""
                    groupKey = "" : charsetKey = ""
                    encodedText = "" : decodedText = ""
                    If ussdArgs IsNot Nothing Then ussdArgs = Nothing
                    ' The front entry is read and removed under _queueLock, which the Finally
                    ' below releases.
                    If System.Threading.Monitor.TryEnter(_queueLock, _lockTimeout) Then
                        Try
                            '##################################################
                            If _responseBuffer.UssdReplies.Count > 0 Then
                                rawMessage = _responseBuffer.UssdReplies.Item(1).ToString
                                _responseBuffer.UssdReplies.Remove(1)
                            Else
                                ' Exit Sub inside this Try still runs both Finally blocks,
                                ' releasing the lock and setting UssdFinished.
                                Exit Sub
                            End If
                        Catch ex As Exception

                        Finally
                            System.Threading.Monitor.Exit(_queueLock)
                        End Try
                    Else
                        ' On a lock timeout, error 9011 is recorded and the drain stops, leaving
                        ' the remaining replies queued.
                        ReportError(9011, StringTable.GetString(47912),
                                    StringTable.GetString(48020), Date.Now)
                        ReportPendingError()
                        Exit Sub
                    End If
                    Try
                        ' Only text after the first marker is used. A reply without the marker
                        ' fails the check below and is dropped with no log line.
                        parts = rawMessage.Split(New String(0) {StringTable.GetString(48038)}, StringSplitOptions.None)
                        If parts.GetUpperBound(0) > 0 Then
                            ''get the index values of split encoded message
                            parts = parts(1).Split(StringTable.GetString(48054).ToCharArray)
                            ''get status of messageparameter
                            status = CInt(parts(0))
                            ''get the encoded message from the index[1]
                            ' to (index[length]-1) of the encoded message split 
                            Dim firstIndex As Integer = 1 : Dim lastIndex As Integer = parts.GetUpperBound(0) - 1
                            ' The middle fields are rejoined with a separator, since the text
                            ' itself may contain the split character. With five fields, indexes 1
                            ' to 3 are rejoined and index 4 is the scheme. With two fields,
                            ' lastIndex is 0, the loop does nothing, and encodedText stays empty.
                            For partIndex As Integer = firstIndex To lastIndex
                                If partIndex = 1 Then
                                    encodedText += parts(partIndex)
                                Else
                                    encodedText = encodedText & StringTable.GetString(48060) & parts(partIndex)
                                End If
                            Next
                            ' Drops the first and last character of the joined text. An empty
                            ' encodedText gives Mid a length of -2, which raises and is logged by
                            ' the catch below.
                            encodedText = Mid(encodedText, 2, encodedText.Length - 2)
                            ' A non-numeric last field is logged and the reply is skipped.
                            If IsNumeric(parts(parts.GetUpperBound(0))) = False Then
                                Logger.WriteTimestampedLine(StringTable.GetString(48066), Date.Now)
                                Continue Do
                            End If
                            ' The scheme number becomes two hex digits, then goes through
                            ' MapToCodes. The result is read in two-character groups: group,
                            ' sub-group, character set and class.
                            schemeBits = MapToCodes(ToHexPadded(CInt(parts(parts.
                                                                        GetUpperBound(0))),
                                                                2))
                            groupBits = Mid(schemeBits, 1, 2)
                            subBits = Mid(schemeBits, 3, 2)
                            charsetBits = Mid(schemeBits, 5, 2)
                            classBits = Mid(schemeBits, 7, 2)
                            groupKey = groupBits & subBits
                            charsetKey = charsetBits & classBits
                            ' One group looks at the sub-group and, within one sub-group, at the
                            ' combined charset and class key. The other two groups look only at
                            ' the charset. Each branch copies encodedText, drops a prefix, or
                            ' turns fixed-width hex groups into characters through ParseHex and
                            ' ChrW.
                            If groupBits = StringTable.GetString(48124) Then
                                If subBits = StringTable.GetString(48132) Then
                                    decodedText = encodedText
                                ElseIf subBits = StringTable.GetString(48140) Then
                                    If charsetKey = StringTable.GetString(48148) Then
                                        ' Keeps everything after the first three characters.
                                        decodedText = Mid(encodedText, 4, encodedText.Length - 3)
                                    ElseIf charsetKey = StringTable.GetString(48160) Then
                                        ' Drops the first two characters, then turns each
                                        ' four-character group into one character through
                                        ' ParseHex and ChrW.
                                        encodedText = Mid(encodedText, 3, encodedText.Length - 2)
                                        Dim startIndex As Integer = 1 : Dim endIndex As Integer = encodedText.Length
                                        For charIndex As Integer = startIndex To endIndex Step 4
                                            decodedText += ChrW(ParseHex(Mid(encodedText, charIndex,
                                                                               4)))
                                        Next
                                    Else
                                        decodedText = encodedText
                                    End If
                                ElseIf subBits = StringTable.GetString(48172) OrElse subBits = StringTable.GetString(48180) Then
                                    decodedText = encodedText
                                End If
                            ElseIf groupBits = StringTable.GetString(48188) Then
                                If charsetBits = StringTable.GetString(48196) OrElse charsetBits = StringTable.GetString(48204) Then
                                    decodedText = encodedText
                                ElseIf charsetBits = StringTable.GetString(48212) Then
                                    Dim startIndex As Integer = 1 : Dim endIndex As Integer = encodedText.Length
                                    ' One character comes from each two-character group, so 12
                                    ' characters of input give 6. A trailing odd character reaches
                                    ' ParseHex alone.
                                    For charIndex As Integer = startIndex To endIndex Step 2
                                        decodedText += ChrW(ParseHex(Mid(encodedText, charIndex,
                                                                           2)))
                                    Next
                                ElseIf charsetBits = StringTable.GetString(48220) Then
                                    Dim startIndex As Integer = 1 : Dim endIndex As Integer = encodedText.Length
                                    ' One character comes from each four-character group, so 12
                                    ' characters of input give 3.
                                    For charIndex As Integer = startIndex To endIndex Step 4
                                        decodedText += ChrW(ParseHex(Mid(encodedText, charIndex,
                                                                           4)))
                                    Next
                                End If
                            ElseIf groupBits = StringTable.GetString(48228) Then
                                If charsetBits = StringTable.GetString(48236) Then
                                    decodedText = encodedText
                                ElseIf charsetBits = StringTable.GetString(48244) Then
                                    Dim startIndex As Integer = 1 : Dim endIndex As Integer = encodedText.Length
                                    For charIndex As Integer = startIndex To endIndex Step 2
                                        decodedText += ChrW(ParseHex(Mid(encodedText, charIndex,
                                                                           2)))
                                    Next
                                End If
                            End If
                            ' An unmatched scheme, or a decode that produced nothing, falls back
                            ' to the raw encodedText. The event then carries the undecoded text
                            ' instead of an empty string.
                            If decodedText = "" Then _
                                decodedText = encodedText
                            ' The status from field 0 travels with the decoded text.
                            ussdArgs = New NewUSSDReceivedEventArgs(decodedText,
                                                                    status)
                            ' The event is raised only when BaseTag equals LastTag or
                            ' AlternateUssdChannel. Otherwise the decoded reply is discarded,
                            ' though it has already left the queue.
                            If BaseTag = LastTag OrElse BaseTag = AlternateUssdChannel Then _
                                ThreadPool.QueueUserWorkItem(
                                    New WaitCallback(
                                        AddressOf RaiseUssdReceived), ussdArgs)
                        End If
                    Catch ex As Exception
                        ' A failure on one reply is logged with its message, and the loop moves on
                        ' to the next.
                        Logger.WriteTimestampedLine(StringTable.GetString(48252) & ex.Message,
                                                    Date.Now)
                    End Try
                    '#########################################################
                Loop
            Catch ex As Exception

            End Try
        Finally
            ' Set in Finally on every exit after the flag check, including the lock timeout and
            ' the empty-queue Exit Sub, so a waiter on UssdFinished is released.
            UssdFinished.Set()
        End Try
    End Sub

#End Region
End Class
End Namespace
