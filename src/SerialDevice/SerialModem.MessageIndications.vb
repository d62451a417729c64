' Drains queued new-message indications from the modem, reads each referenced stored SMS through
' ReadStorageEntry, decodes its PDU and raises a message-received event on the thread pool.
' ProcessMessageIndications takes one entry at a time from _responseBuffer.MessageIndications
' under _queueLock, passes a DecodeRequest to ReadStorageEntry through a wait on ResponseSignal,
' and blocks on the request's CompletedSignal for the reply. The PDU hex is then consumed left to
' right: service centre, first octet, sender, coding scheme, timestamp, optional concatenation
' header and text. Parts of a multipart message wait in PartialMessages, guarded by the
' PartialMessagesLock monitor, until every part with the same reference, total and sender is
' present; on exit, parts older than 900 seconds are purged and MessageIndicationsFinished is set.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Resources2
Imports TimedMessageRecords

Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable

#Region "Message Receive Thread"

    ''' <summary>
    ''' Used in this method as the Monitor object for every read or change of PartialMessages, so
    ''' the merge, the removal and the expiry purge do not interleave with other holders of the
    ''' lock.
    ''' </summary>
    Friend PartialMessagesLock As Collection

    ''' <summary>
    ''' NoInlining keeps this method as its own stack frame rather than letting the JIT fold it into
    ''' a caller. The signature fits WaitOrTimerCallback, and neither parameter is read.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ProcessMessageIndications(ByVal state As Object, ByVal timedOut As Boolean)
        ' Stays Nothing for an entry that produces no event, such as a part of a multipart message
        ' whose other parts have not all arrived, and is reset for each entry.
        Dim args As garmeLin.NewMessageReceivedEventArgs = Nothing

        ' This exit comes before the Try, so the expired-part cleanup does not run and
        ' MessageIndicationsFinished is not set.
        If StringTable.GetFlag(76) Then Exit Sub

        Dim trimChars As Char() = StringTable.GetString(42802).ToCharArray()

        ' All parse state is declared once for the whole method and reassigned as each queued
        ' entry is decoded inside the loop.
        Dim merged As String = ""
        Dim sentTime As DateTime
        Dim dataCoding As String = ""
        Dim dataCodingBits As String = ""
        Dim codingLow As String = ""
        Dim codingHigh As String = ""
        Dim codingGroup As String = ""
        Dim dayText As String = ""
        Dim firstOctet As String = ""
        Dim firstOctetBits As String = ""
        Dim zoneOffset As Integer = 0
        Dim zoneText As String = ""
        Dim hourText As String = ""
        Dim seq As Integer = 0
        Dim index As Integer = 0
        Dim senderLength As Integer = 0
        Dim smscLength As Integer = 0
        Dim monthText As String = ""
        Dim minuteText As String = ""
        Dim encodingBits As Integer = 7
        Dim messageType As String = ""
        Dim part As TimedMessageRecord
        Dim found As Boolean = False
        Dim sender As String = ""
        Dim smscNumber As String = ""
        Dim senderLengthRef As Integer = 0
        Dim record As TimedMessageRecord
        Dim request As DecodeRequest
        Dim pdu As String = ""
        Dim headerText As String = ""
        Dim referenceNumber As Integer = 0
        Dim partNumber As Integer = 1
        Dim protocolId As String = ""
        Dim sentTimeText As String = ""
        Dim timestampText As String = ""
        Dim secondText As String = ""
        Dim rawEntry As String = ""
        ' Every DecodeRequest built in the loop names this storage.
        Dim source As String = DefaultStorage
        Dim entryIndex As String = ""
        Dim entryPrefix As String = ""
        Dim headerFlag As String = ""
        Dim response As String = ""
        Dim entryParts As String()
        Dim responseParts As String()
        Dim foundParts As Integer = 0
        Dim totalParts As Integer = 1
        Dim senderType As String = ""
        Dim smscType As String = ""
        Dim zoneHours As String = ""
        Dim zoneMinutes As Long = 0
        Dim zoneMins As String = ""
        Dim zoneCode As String = ""
        Dim messageText As String = ""
        Dim dataLength As Integer = 0
        Dim textLength As Integer = 0
        Dim yearText As String = ""

        Try

            ' Each pass handles one queued entry, and the loop ends when the queue is empty or a
            ' lock cannot be taken within _lockTimeout.
            While _responseBuffer.MessageIndications.Count > 0

                If (Monitor.TryEnter(_queueLock, _lockTimeout)) Then
                    Try
                        ' The count is checked again under the lock because another thread may
                        ' have drained the queue between the While test and TryEnter.
                        If _responseBuffer.MessageIndications.Count <= 0 Then
                            Exit Sub
                        End If

                        ' VB Collection indices start at 1, so this takes the first queued entry
                        ' and removes it before any parsing; an entry that later fails to parse is
                        ' logged and lost, not requeued.
                        rawEntry = _responseBuffer.MessageIndications(1).ToString()
                        _responseBuffer.MessageIndications.Remove(1)
                    Catch ex As Exception
                        'ignore error
                    Finally
                        Monitor.Exit(_queueLock)
                    End Try
                Else
                    ' When the queue lock is not obtained in time, the error is reported and the
                    ' method leaves, leaving the remaining entries queued; the Finally below still
                    ' purges and sets MessageIndicationsFinished.
                    ReportError(9011, StringTable.GetString(42810), StringTable.GetString(42924), DateTime.Now)
                    ReportPendingError()
                    Exit Sub
                End If

                ' The entry is logged as received, before trimming and uppercasing.
                Logger.WriteTimestampedLine(StringTable.GetString(42942) & rawEntry, DateTime.Now)

                Try
                    args = Nothing

                    rawEntry = rawEntry.Trim(trimChars).ToUpper().Trim().Replace(StringTable.GetString(42970), "").Trim()

                    ' Every Throw in this inner Try lands in the Catch at the end of the loop
                    ' body, which logs it and moves on to the next entry.
                    If rawEntry.Length <= 0 OrElse Not rawEntry.Contains(StringTable.GetString(42986)) Then
                        Throw New Exception()
                    End If

                    entryParts = rawEntry.Split(StringTable.GetString(42992).ToCharArray())

                    ' At least two fields are needed: the first becomes the prefix, the second the
                    ' storage index.
                    If entryParts.GetUpperBound(0) < 1 Then
                        Throw New Exception()
                    End If

                    entryPrefix = entryParts(0).Replace(StringTable.GetString(42998), "").Trim()
                    entryIndex = entryParts(1).Trim()

                    request = New DecodeRequest(entryIndex, entryPrefix, source, False)
                    ' ReadStorageEntry runs once, when ResponseSignal is set. The -1 means the
                    ' wait has no timeout.
                    ThreadPool.RegisterWaitForSingleObject(ResponseSignal, New WaitOrTimerCallback(AddressOf ReadStorageEntry), request, -1, True)

                    ' Blocks this thread with no timeout until the request's CompletedSignal is
                    ' set; Reply is read only after that.
                    request.CompletedSignal.WaitOne()

                    response = request.Reply

                    If Not (request Is Nothing) Then request = Nothing

                    ' An empty reply or one containing the string-table error marker means the
                    ' stored entry could not be read.
                    If response.Trim(trimChars).Trim().Length <= 0 OrElse _
                            response.Contains(StringTable.GetString(43004)) Then

                        'no message found so exit
                        Throw New Exception()
                    End If

                    response = NormalizeNumber(response, True, False, False).Trim(trimChars).Trim()

                    If Not response.Contains(StringTable.GetString(43018)) Then
                        'no message found so exit
                        Throw New Exception()
                    End If

                    ' The second field of the split reply is taken as the PDU hex string.
                    responseParts = response.Split(New String() {StringTable.GetString(43026)}, StringSplitOptions.None)

                    If responseParts.GetUpperBound(0) < 1 Then
                        'no message found so exit
                        Throw New Exception()
                    End If

                    pdu = responseParts(1).ToUpper()
                    ' The first octet counts service-centre octets, so doubling gives hex
                    ' characters. Example: an octet of 07 gives 14 characters, 2 for the address
                    ' type and 12 for the number.
                    smscLength = CInt(ParseHex(Left(pdu, 2)) * 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    ' A count of zero means the PDU carries no service-centre address, and parsing
                    ' goes straight to the first octet.
                    If smscLength > 0 Then
                        smscType = Left(pdu, 2)
                        pdu = Right(pdu, pdu.Length - 2)

                        ' SMS address digits are stored as semi-octets with each pair reversed, so
                        ' SwapCharPairs is applied to the number part, which is smscLength minus
                        ' the 2 type characters long.
                        smscNumber = SwapCharPairs(Left(pdu, smscLength - 2))

                        If String.Compare(Right(smscNumber, 1), StringTable.GetString(43034), True) = 0 Then
                            smscNumber = Left(smscNumber, smscNumber.Length - 1)
                        End If

                        If String.Compare(smscType, StringTable.GetString(43040), True) = 0 Then
                            smscNumber = StringTable.GetString(43048) & smscNumber
                        End If

                        ' Removes the smscLength - 2 number characters; the 2 type characters were
                        ' removed above.
                        pdu = Right(pdu, pdu.Length - smscLength + 2)
                    End If

                    firstOctet = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    ' MapToCodes turns the hex octet into a string whose character 2 is read as
                    ' the user-data-header flag and characters 7 and 8 as the message type.
                    firstOctetBits = MapToCodes(firstOctet)

                    headerFlag = Mid(firstOctetBits, 2, 1)
                    messageType = Mid(firstOctetBits, 7, 2)

                    ' If the type does not match, the PDU is parsed again from its start as though
                    ' it had no service-centre field; a second mismatch ends this entry with the
                    ' string-table message.
                    If messageType <> StringTable.GetString(43054) Then
                        pdu = responseParts(1).ToUpper()
                        firstOctet = Left(pdu, 2)
                        pdu = Right(pdu, pdu.Length - 2)

                        firstOctetBits = MapToCodes(firstOctet)

                        headerFlag = Mid(firstOctetBits, 2, 1)
                        messageType = Mid(firstOctetBits, 7, 2)

                        If messageType <> StringTable.GetString(43062) Then
                            Throw New Exception(StringTable.GetString(43070))
                        End If
                    End If

                    ' The sender length counts digits, not characters, and is rounded up to even
                    ' because two digits share one octet. Example: 0B is 11 digits, giving 12 hex
                    ' characters.
                    senderLength = CInt(ParseHex(Left(pdu, 2)))

                    If senderLength Mod 2 <> 0 Then
                        senderLength += 1
                    End If

                    ' The unrounded-to-even copy is what DecodeFrame receives when the sender is
                    ' decoded as 7-bit text.
                    senderLengthRef = senderLength

                    pdu = Right(pdu, pdu.Length - 2)

                    senderType = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    sender = Left(pdu, senderLength)

                    ' The first character of the address type selects a 7-bit text sender through
                    ' DecodeFrame; otherwise the digits are pair-swapped and a trailing filler
                    ' character is dropped.
                    If Mid(senderType, 1, 1) = StringTable.GetString(43148) Then
                        sender = DecodeFrame(sender, 7, StringTable.GetString(43154), senderLengthRef)
                    Else
                        sender = SwapCharPairs(sender)

                        If String.Compare(Right(sender, 1), StringTable.GetString(43160), True) = 0 Then
                            sender = Left(sender, sender.Length - 1)
                        End If
                    End If

                    If String.Compare(senderType, StringTable.GetString(43166), True) = 0 Then
                        sender = StringTable.GetString(43174) & sender
                    End If

                    ' Consumes senderLength characters, the rounded-up count, so the next octet
                    ' starts on an octet boundary.
                    pdu = Right(pdu, pdu.Length - senderLength)

                    protocolId = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    dataCoding = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    ' The coding-scheme octet is split into three two-character fields of the
                    ' MapToCodes result: the group from characters 1–2, then 3–4 and 5–6.
                    dataCodingBits = MapToCodes(dataCoding)

                    codingGroup = Mid(dataCodingBits, 1, 2)
                    codingHigh = Mid(dataCodingBits, 3, 2)
                    codingLow = Mid(dataCodingBits, 5, 2)

                    ' Only the two string-table group patterns are accepted; any other coding
                    ' scheme ends this entry with an error.
                    If codingGroup <> StringTable.GetString(43180) AndAlso codingGroup & codingHigh <> StringTable.GetString(43188) Then
                        Throw New Exception(StringTable.GetString(43492))
                    End If

                    If codingGroup = StringTable.GetString(43200) Then

                        ' In this group, character 3 marks a form that is rejected, and characters
                        ' 5–6 select 7-bit, 8-bit or 16-bit text.
                        If Mid(codingHigh, 1, 1) = StringTable.GetString(43208) Then
                            Throw New Exception(StringTable.GetString(43214))
                        End If

                        Select Case codingLow
                            Case StringTable.GetString(43324)
                                encodingBits = 7

                            Case StringTable.GetString(43332)
                                encodingBits = 8

                            Case StringTable.GetString(43340)
                                encodingBits = 16

                            Case StringTable.GetString(43348)
                                Throw New Exception()
                        End Select
                    End If

                    If codingGroup = StringTable.GetString(43356) Then
                        ' In this group, character 5 marks a form that is rejected, and character
                        ' 6 alone chooses between 7-bit and 8-bit text.
                        If Mid(codingLow, 1, 1) = StringTable.GetString(43364) Then
                            Throw New Exception(StringTable.GetString(43370))
                        End If

                        Select Case Mid(codingLow, 2, 1)
                            Case StringTable.GetString(43480)
                                encodingBits = 7

                            Case StringTable.GetString(43486)
                                encodingBits = 8
                        End Select
                    End If

                    If encodingBits <> 7 _
                            AndAlso encodingBits <> 8 _
                            AndAlso encodingBits <> 16 Then
                        Throw New Exception()
                    End If

                    ' The timestamp is 7 octets, 14 hex characters, pair-swapped into year, month,
                    ' day, hour, minute, second and zone, two digits each.
                    timestampText = SwapCharPairs(Left(pdu, 14))

                    yearText = Mid(timestampText, 1, 2)
                    monthText = Mid(timestampText, 3, 2)
                    dayText = Mid(timestampText, 5, 2)
                    hourText = Mid(timestampText, 7, 2)
                    minuteText = Mid(timestampText, 9, 2)
                    secondText = Mid(timestampText, 11, 2)
                    zoneCode = Mid(timestampText, 13, 2)

                    sentTime = DateSerial(CInt(StringTable.GetString(43574) & yearText), CInt(monthText), CInt(dayText))

                    ' The time of day is added as seconds. Example: 13:45:30 gives 13 × 3600 + 45
                    ' × 60 + 30 = 49530 seconds after midnight.
                    sentTime = DateAdd(DateInterval.Second, (CLng(hourText) * 3600) + (CLng(minuteText) * 60) + CLng(secondText), sentTime)

                    ' The first character of the zone octet's MapToCodes result picks the sign;
                    ' the zone counts quarter-hours, so minutes are the count times 15.
                    If Mid(MapToCodes(zoneCode), 1, 1) = StringTable.GetString(43582) Then
                        Try
                            ' The pair is read as a decimal number, for example 32 gives 480
                            ' minutes; a pair CLng cannot convert yields 0 instead of failing the
                            ' entry.
                            zoneMinutes = CLng(zoneCode) * 15
                        Catch ex As Exception
                            zoneMinutes = 0
                        End Try

                        zoneText = StringTable.GetString(43588)
                        zoneOffset = CInt(zoneMinutes)
                    Else
                        Try
                            zoneMinutes = CLng(DecodeBitGroups(StringTable.GetString(43594) & Mid(MapToCodes(zoneCode), 2, 7), 2)) * 15
                        Catch ex As Exception
                            zoneMinutes = 0
                        End Try

                        zoneText = StringTable.GetString(43600)
                        ' Only this branch stores the offset as negative minutes; the other keeps
                        ' it positive.
                        zoneOffset = -CInt(zoneMinutes)
                    End If

                    ' Minutes split into hours and remainder. Example: 330 minutes gives 5 and 30,
                    ' each padded to two characters with the string-table prefix.
                    zoneHours = Int(zoneMinutes / 60).ToString()
                    zoneMins = (zoneMinutes Mod 60).ToString()

                    If zoneHours.Length < 2 Then zoneHours = StringTable.GetString(43606) & zoneHours
                    If zoneMins.Length < 2 Then zoneMins = StringTable.GetString(43612) & zoneMins

                    ' When both padded parts equal the string-table values, a fixed zone text
                    ' replaces the signed hours and minutes.
                    If zoneHours = StringTable.GetString(43618) AndAlso zoneMins = StringTable.GetString(43626) Then
                        zoneText = StringTable.GetString(43634)
                    Else
                        zoneText = zoneText & zoneHours & StringTable.GetString(43644) & zoneMins
                    End If

                    ' Builds the display text from the weekday and month abbreviations, the
                    ' two-digit day, year, hour, minute and second, and the zone text, joined by
                    ' string-table separators.
                    Dim dateParts As String() = {
                        WeekdayName(Weekday(sentTime, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) _
                        , StringTable.GetString(43650) _
                        , dayText _
                        , StringTable.GetString(43658) _
                        , MonthName(CInt(monthText), True) _
                        , StringTable.GetString(43664) _
                        , yearText _
                        , StringTable.GetString(43674) _
                        , hourText _
                        , StringTable.GetString(43680) _
                        , minuteText _
                        , StringTable.GetString(43686) _
                        , secondText _
                        , StringTable.GetString(43692) _
                        , zoneText}
                    sentTimeText = String.Concat(dateParts)

                    pdu = Right(pdu, pdu.Length - 14)

                    ' The user-data length counts septets for 7-bit text and octets for 8-bit and
                    ' 16-bit text.
                    dataLength = CInt(ParseHex(Left(pdu, 2)))
                    pdu = Right(pdu, pdu.Length - 2)

                    If headerFlag = StringTable.GetString(43698) Then

                        ' The header is taken as 6 octets, 12 hex characters; its first 6
                        ' characters must match a fixed pattern, and characters 7–8, 9–10 and
                        ' 11–12 give the reference, total parts and this part's number.
                        headerText = Mid(pdu, 1, 12)

                        If Mid(headerText, 1, 6) <> StringTable.GetString(43704) Then
                            Throw New Exception()
                        End If

                        pdu = Mid(pdu, 13, pdu.Length - 12)

                        referenceNumber = CInt(ParseHex(Mid(headerText, 7, 2)))
                        totalParts = CInt(ParseHex(Mid(headerText, 9, 2)))
                        partNumber = CInt(ParseHex(Mid(headerText, 11, 2)))

                        Select Case encodingBits
                            Case 7
                                ' Six header octets are 48 bits, which take up 7 septets in 7-bit
                                ' text but 6 units in octet counts. Example: a length of 160
                                ' septets leaves 153 characters.
                                textLength = dataLength - 7

                            Case 8, 16
                                textLength = dataLength - 6
                        End Select

                    Else
                        textLength = dataLength
                        ' A message without a header is whole; no part data from an earlier entry.
                        referenceNumber = 0 : totalParts = 1 : partNumber = 1
                    End If

                    If encodingBits = 16 Then
                        ' Two octets make one 16-bit character. Example: 140 octets minus 6 header
                        ' octets leaves 134, giving 67 characters.
                        textLength = CInt(textLength / 2)
                    End If

                    messageText = DecodeFrame(pdu, encodingBits, headerFlag, textLength)

                    ' The decoded text is cut to textLength when DecodeFrame returns more
                    ' characters than that.
                    If messageText.Length > textLength Then
                        messageText = Left(messageText, textLength)
                    End If

                    ' With multipart handling off, or for a single-part message, each part is
                    ' raised on its own with its partNumber.
                    If totalParts > 1 AndAlso IsMultipartEnabled Then

                        If (Monitor.TryEnter(PartialMessagesLock, _lockTimeout)) Then

                            Try

                                ' CInt(entryIndex) throws on a non-numeric index; the Catch below
                                ' swallows it, so the part is neither stored nor merged.
                                record = New TimedMessageRecord(CInt(entryIndex), 0, sender, messageText _
                                                    , sentTime, sentTimeText, zoneOffset, smscNumber _
                                                    , referenceNumber, totalParts, partNumber)

                                PartialMessages.Add(record)

                                merged = ""
                                foundParts = 0

                                ' Parts are joined in sequence order, not arrival order, matching
                                ' reference, sequence, total and sender. Example: with 3 parts and
                                ' only 1 and 3 stored, sequence 2 is missing, the loop stops with
                                ' foundParts at 1, and no event is raised.
                                For seq = 1 To totalParts

                                    found = False

                                    For index = 1 To PartialMessages.Count

                                        part = CType(PartialMessages.Item(index), TimedMessageRecord)

                                        If part.ReferenceNumber = referenceNumber Then
                                            If part.SequenceNumber = seq Then
                                                If part.TotalParts = totalParts Then
                                                    If part.Phone = sender Then

                                                        merged = merged & part.Text

                                                        found = True

                                                        foundParts += 1
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Next

                                    'There is a part missing so end loop
                                    If Not found Then
                                        Exit For
                                    End If
                                Next

                            Catch ex As Exception

                            Finally
                                Monitor.Exit(PartialMessagesLock)
                            End Try
                        Else
                            ' The entry was already removed from the queue, so this Exit Sub drops
                            ' the part; the Finally still runs.
                            ReportError(9011, StringTable.GetString(43720), StringTable.GetString(43834), DateTime.Now)
                            ReportPendingError()
                            ' The entry has already been removed from MessageIndications, so this part is not
                            ' retried.
                            Exit Sub
                        End If

                        ' Once all parts are present, one matching record per sequence number is
                        ' removed, scanning from the end so removal does not shift unvisited
                        ' indices.
                        If foundParts = totalParts Then
                            If found Then

                                If (Monitor.TryEnter(PartialMessagesLock, _lockTimeout)) Then

                                    Try

                                        For seq = 1 To totalParts

                                            For index = PartialMessages.Count To 1 Step -1

                                                part = CType(PartialMessages.Item(index), TimedMessageRecord)

                                                If part.ReferenceNumber = referenceNumber Then
                                                    If part.SequenceNumber = seq Then
                                                        If part.TotalParts = totalParts Then
                                                            If part.Phone = sender Then

                                                                PartialMessages.Remove(index)
                                                                Exit For

                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            Next
                                        Next

                                    Catch ex As Exception

                                    Finally
                                        Monitor.Exit(PartialMessagesLock)
                                    End Try
                                Else
                                    ReportError(9011, StringTable.GetString(43852), StringTable.GetString(43966), DateTime.Now)
                                    ReportPendingError()
                                    Exit Sub
                                End If

                                ' When BaseTag equals LastTag, MessageCount is counted against
                                ' MessageLimit; past the limit, PreviousText is sent instead of
                                ' the decoded text and the count stops rising.
                                If BaseTag = LastTag Then

                                    If MessageCount > MessageLimit Then
                                        ' A merged message is raised with a part number of 0.
                                        args = New garmeLin.NewMessageReceivedEventArgs(sender, PreviousText, smscNumber, sentTime, sentTimeText, zoneOffset, totalParts, referenceNumber, 0)
                                    Else
                                        args = New garmeLin.NewMessageReceivedEventArgs(sender, merged, smscNumber, sentTime, sentTimeText, zoneOffset, totalParts, referenceNumber, 0)
                                        MessageCount += 1
                                    End If
                                Else
                                    args = New garmeLin.NewMessageReceivedEventArgs(sender, merged, smscNumber, sentTime, sentTimeText, zoneOffset, totalParts, referenceNumber, 0)
                                End If

                            End If
                        End If
                    Else
                        If BaseTag = LastTag Then
                            If MessageCount > MessageLimit Then
                                args = New garmeLin.NewMessageReceivedEventArgs(sender, PreviousText, smscNumber, sentTime, sentTimeText, zoneOffset, totalParts, referenceNumber, partNumber)
                            Else
                                args = New garmeLin.NewMessageReceivedEventArgs(sender, messageText, smscNumber, sentTime, sentTimeText, zoneOffset, totalParts, referenceNumber, partNumber)
                                MessageCount += 1
                            End If
                        Else
                            args = New garmeLin.NewMessageReceivedEventArgs(sender, messageText, smscNumber, sentTime, sentTimeText, zoneOffset, totalParts, referenceNumber, partNumber)
                        End If
                    End If

                    ' Raising the event on a pool thread keeps handlers from holding up this loop,
                    ' so events for different entries may reach handlers in any order.
                    If BaseTag <> BlockedAddress AndAlso args IsNot Nothing Then
                        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf RaiseMessageReceived), args)
                    End If
                Catch ex As Exception
                    ' The exception message is logged, and the While loop continues with the next
                    ' queued entry.
                    Logger.WriteTimestampedLine(StringTable.GetString(43984) & ex.Message, DateTime.Now)
                End Try

            End While

        Catch ex As Exception

        Finally
            'Remove expired message parts
            If (Monitor.TryEnter(PartialMessagesLock, _lockTimeout)) Then
                Try
                    If PartialMessages.Count > 0 Then

                        ' Scanning backwards lets a record be removed without skipping the one
                        ' that moves into its index.
                        For index = PartialMessages.Count To 1 Step -1
                            part = CType(PartialMessages.Item(index), TimedMessageRecord)

                            ' A part whose ReceivedTimeStamp is more than 900 seconds old is
                            ' dropped, whether or not its other parts ever arrived.
                            If DateDiff(DateInterval.Second, part.ReceivedTimeStamp.ToUniversalTime(), DateTime.UtcNow) > 900 Then
                                PartialMessages.Remove(index)
                            End If
                        Next

                    End If
                Catch ex As Exception
                Finally
                    Monitor.Exit(PartialMessagesLock)
                End Try
            Else
                ' If the lock is not obtained in time, no parts are purged on this run, and the
                ' error is reported instead.
                ReportError(9011, StringTable.GetString(44026), StringTable.GetString(44140), DateTime.Now)
                ReportPendingError()
            End If

            ' This is set on every exit after the Try, including the lock-timeout exits, so a
            ' waiter on MessageIndicationsFinished is released.
            MessageIndicationsFinished.Set()
        End Try

    End Sub

#End Region


End Class
End Namespace
