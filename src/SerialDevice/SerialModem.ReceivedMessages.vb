' Drains two queues that other code in the class fills: raw message entries in
' _responseBuffer.ReceivedPdus and report objects in _responseBuffer.DecodedReports.
' ProcessReceivedMessages takes each entry under _queueLock and parses its hex PDU text field by
' field: SMSC, first octet, sender, protocol id, coding scheme, timestamp, user-data header and
' text. It then either raises a message event at once or stores the part in PartialMessages,
' guarded by PartialMessagesLock, until every part of a multipart message is present.
' ProcessDeliveryReports takes reports the same way and forwards each one. Both hand events to the
' thread pool and set their own finished event in Finally.
Imports System.Threading

Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable

    ''' <summary>
    ''' The parameters match WaitOrTimerCallback, so this can be registered as a wait callback, and
    ''' neither is read. The loop runs until ReceivedPdus is empty. A lock timeout reports error
    ''' 9011 and ends the call early. On every exit path the Finally block removes stale partial
    ''' records and sets ReceivedMessagesFinished.
    ''' </summary>
    Private Sub ProcessReceivedMessages(ByVal e As Object, ByVal timedOut As Boolean)
        ' These locals are declared once per call and reused for every PDU the loop handles, so a
        ' value not reassigned on a parsing path keeps what the previous PDU left in it.
        Dim messageArgs As garmeLin.NewMessageReceivedEventArgs = Nothing
        Dim trimChars As Char() = Resources2.StringTable.GetString(44158).ToCharArray
        Dim timeStamp As Date
        Dim part As TimedMessageRecords.TimedMessageRecord
        Dim record As TimedMessageRecords.TimedMessageRecord
        Dim waitState As WaitState
        Dim pdu As String = ""
        Dim parts As String()
        Dim messageText As String = ""
        Dim smscLength As Integer = 0
        Dim smscType As String = ""
        Dim smscNumber As String = ""
        Dim firstOctet As String = ""
        Dim firstOctetBits As String = ""
        Dim udhi As String = ""
        Dim messageType As String = ""
        Dim addressLength As Integer = 0
        Dim addressLengthRef As Integer = 0
        Dim addressType As String = ""
        Dim sender As String = ""
        Dim protocolId As String = ""
        Dim dcs As String = ""
        Dim dcsBits As String = ""
        Dim codingGroup As String = ""
        Dim codingBits As String = ""
        Dim alphabetBits As String = ""
        Dim encoding As Integer = 7
        Dim timeStampDigits As String = ""
        Dim yearText As String = ""
        Dim monthText As String = ""
        Dim dayText As String = ""
        Dim hourText As String = ""
        Dim minuteText As String = ""
        Dim secondText As String = ""
        Dim timeZoneText As String = ""
        Dim userDataLength As Integer = 0
        Dim totalParts As Integer = 1
        Dim sequenceNumber As Integer = 1
        Dim referenceNumber As Integer = 0
        Dim userDataHeader As String = ""
        Dim textLength As Integer = 0
        Dim offsetMinutes As Long = 0
        Dim timeZone As String = ""
        Dim offsetHours As String = ""
        Dim offsetRest As String = ""
        Dim timeStampText As String = ""
        Dim partIndex As Integer = 0
        Dim itemIndex As Integer = 0
        Dim found As Boolean = False
        Dim foundCount As Integer = 0
        Dim combinedText As String = ""
        Dim rawMessage As String = ""
        Dim offsetValue As Integer = 0
        Dim headerId As Long = 0
        Dim headerLength As Long = 0

        Try

            ' The count is checked here without the lock, which is why it is checked again once
            ' _queueLock is held.
            While Me._responseBuffer.ReceivedPdus.Count > 0

                ' While _isWaiting is set, RunCommand is registered to run once when
                ' ResponseSignal fires, with no timeout (-1). This thread then blocks on
                ' waitState.Signal before it takes the next entry.
                If Me._isWaiting Then
                    waitState = New WaitState
                    ThreadPool.RegisterWaitForSingleObject(Me.ResponseSignal, New WaitOrTimerCallback(AddressOf RunCommand), waitState, -1, True)
                    waitState.Signal.WaitOne()
                    If Not waitState Is Nothing Then
                        waitState = Nothing
                    End If
                End If

                If Monitor.TryEnter(Me._queueLock, Me._lockTimeout) Then
                    Try
                        ' Another thread may have emptied the queue between the unlocked check and
                        ' acquiring the lock. Exit Sub here still runs the outer Finally.
                        If Me._responseBuffer.ReceivedPdus.Count <= 0 Then
                            Exit Sub
                        End If
                        ' Index 1 is the front of the 1-based collection. Reading and removing it
                        ' under the same lock keeps two threads from taking the same entry.
                        rawMessage = Me._responseBuffer.ReceivedPdus(1).ToString
                        Me._responseBuffer.ReceivedPdus.Remove(1)
                    Catch ex As Exception
                    Finally
                        Monitor.Exit(Me._queueLock)
                    End Try
                Else
                    ' If the queue lock is not acquired within _lockTimeout, error 9011 is
                    ' reported and the call ends, and the remaining entries stay queued.
                    ReportError(9011, Resources2.StringTable.GetString(44166), Resources2.StringTable.GetString(44278), System.DateTime.Now)
                    Me.ReportPendingError()
                    Exit Sub
                End If

                ' The raw entry is logged before any parsing, so entries that later fail to parse
                ' still appear in the log.
                Me.Logger.WriteTimestampedLine(Resources2.StringTable.GetString(44296) & rawMessage, System.DateTime.Now)

                Try

                    messageArgs = Nothing

                    ' The entry is normalised before parsing: table characters are trimmed, the
                    ' text is upper-cased and a table substring is removed. All later comparisons
                    ' assume this upper-case form.
                    rawMessage = rawMessage.Trim(trimChars).ToUpper.Trim.Replace(Resources2.StringTable.GetString(44324), "").Trim

                    ' Entries without the marker, or without text after the separator, are thrown
                    ' out here. The inner Catch logs them and the loop moves on to the next entry.
                    If Not rawMessage.Contains(Resources2.StringTable.GetString(44338)) Then
                        Throw New Exception()
                    End If

                    parts = rawMessage.Split(New String() {Resources2.StringTable.GetString(44346)}, StringSplitOptions.None)

                    If parts.GetUpperBound(0) < 1 Then
                        Throw New Exception()
                    End If

                    pdu = parts(1).ToUpper
                    ' The first octet gives the SMSC length in octets, and doubling it gives hex
                    ' characters. For example, "07" gives 14 characters: 2 for the type and 12 for
                    ' the number.
                    smscLength = CInt(ParseHex(Left(pdu, 2)) * 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    If smscLength > 0 Then
                        smscType = Left(pdu, 2)
                        pdu = Right(pdu, pdu.Length - 2)
                        ' After the 2-character type is removed, the number occupies smscLength -
                        ' 2 characters. SwapCharPairs reverses each pair into reading order.
                        smscNumber = SwapCharPairs(Left(pdu, smscLength - 2))
                        If String.Compare(Right(smscNumber, 1), Resources2.StringTable.GetString(44354), True) = 0 Then
                            smscNumber = Left(smscNumber, smscNumber.Length - 1)
                        End If
                        If String.Compare(smscType, Resources2.StringTable.GetString(44360), True) = 0 Then
                            smscNumber = Resources2.StringTable.GetString(44368) & smscNumber
                        End If
                        ' With smscLength 14 this drops the remaining 12 number characters,
                        ' leaving the first octet at the front.
                        pdu = Right(pdu, pdu.Length - smscLength + 2)
                    End If

                    firstOctet = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    ' Characters of the MapToCodes result are read by position: the 2nd gives the
                    ' header flag and the 7th and 8th give the message type.
                    firstOctetBits = MapToCodes(firstOctet)
                    udhi = Mid(firstOctetBits, 2, 1)
                    messageType = Mid(firstOctetBits, 7, 2)

                    ' On a type mismatch the PDU is parsed again from its very start, as if it had
                    ' no SMSC prefix. A second mismatch throws and the entry is dropped.
                    If messageType <> Resources2.StringTable.GetString(44374) Then

                        pdu = parts(1).ToUpper
                        firstOctet = Left(pdu, 2)
                        pdu = Right(pdu, pdu.Length - 2)

                        firstOctetBits = MapToCodes(firstOctet)
                        udhi = Mid(firstOctetBits, 2, 1)
                        messageType = Mid(firstOctetBits, 7, 2)

                        If messageType <> Resources2.StringTable.GetString(44382) Then
                            Throw New Exception(Resources2.StringTable.GetString(44390))
                        End If

                    End If

                    ' The length counts address digits, and the digits are stored in pairs. An odd
                    ' count such as 11 is rounded up to 12 so the padded final pair is consumed.
                    addressLength = CInt(ParseHex(Left(pdu, 2)))

                    If addressLength Mod 2 <> 0 Then
                        addressLength = addressLength + 1
                    End If

                    ' addressLengthRef keeps the rounded length so it can be passed to DecodeFrame
                    ' as the length of the alphanumeric form.
                    addressLengthRef = addressLength
                    pdu = Right(pdu, pdu.Length - 2)

                    addressType = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    sender = Left(pdu, addressLength)

                    ' The first character of the address type picks the decoding. One table value
                    ' means the address is decoded as 7-bit text; anything else means pair-swapped
                    ' digits with a trailing pad character stripped.
                    If Mid(addressType, 1, 1) = Resources2.StringTable.GetString(44468) Then

                        sender = DecodeFrame(sender, 7, Resources2.StringTable.GetString(44474), addressLengthRef)

                    Else

                        sender = SwapCharPairs(sender)

                        If String.Compare(Right(sender, 1), Resources2.StringTable.GetString(44480), True) = 0 Then
                            sender = Left(sender, sender.Length - 1)
                        End If

                    End If

                    If String.Compare(addressType, Resources2.StringTable.GetString(44486), True) = 0 Then
                        sender = Resources2.StringTable.GetString(44494) & sender
                    End If

                    ' This removes exactly the rounded addressLength characters, so the protocol
                    ' id starts at the front of pdu.
                    pdu = Right(pdu, pdu.Length - addressLength)

                    protocolId = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    dcs = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)

                    dcsBits = MapToCodes(dcs)

                    ' The coding-scheme octet is split into three 2-character slices of its
                    ' MapToCodes result. A scheme that matches neither accepted group throws.
                    codingGroup = Mid(dcsBits, 1, 2)
                    codingBits = Mid(dcsBits, 3, 2)
                    alphabetBits = Mid(dcsBits, 5, 2)

                    If codingGroup = Resources2.StringTable.GetString(44500) _
                        OrElse codingGroup & codingBits = Resources2.StringTable.GetString(44508) Then

                        ' In the first group, a table value in the coding bits throws. The
                        ' alphabet bits select a width of 7, 8 or 16, and a fourth value throws.
                        ' Any other value leaves encoding as it was.
                        If codingGroup = Resources2.StringTable.GetString(44520) Then

                            If Mid(codingBits, 1, 1) = Resources2.StringTable.GetString(44528) Then
                                Throw New Exception(Resources2.StringTable.GetString(44534))
                            End If

                            Select Case alphabetBits

                                Case Resources2.StringTable.GetString(44644)
                                    encoding = 7

                                Case Resources2.StringTable.GetString(44652)
                                    encoding = 8

                                Case Resources2.StringTable.GetString(44660)
                                    encoding = 16

                                Case Resources2.StringTable.GetString(44668)
                                    Throw New Exception(Resources2.StringTable.GetString(44676))

                            End Select

                        End If

                        ' In the second group, a table value as the first alphabet character
                        ' throws. The second character selects 7 or 8.
                        If codingGroup = Resources2.StringTable.GetString(44756) Then

                            If Mid(alphabetBits, 1, 1) = Resources2.StringTable.GetString(44764) Then
                                Throw New Exception(Resources2.StringTable.GetString(44770))
                            End If

                            Select Case Mid(alphabetBits, 2, 1)

                                Case Resources2.StringTable.GetString(44880)
                                    encoding = 7

                                Case Resources2.StringTable.GetString(44886)
                                    encoding = 8

                            End Select

                        End If

                    Else
                        Throw New Exception(Resources2.StringTable.GetString(44892))
                    End If

                    If encoding <> 7 AndAlso encoding <> 8 AndAlso encoding <> 16 Then
                        Throw New Exception()
                    End If

                    ' The timestamp is 14 characters, each pair stored swapped. After
                    ' SwapCharPairs, Mid splits it into year, month, day, hour, minute, second and
                    ' zone, two characters each.
                    timeStampDigits = SwapCharPairs(Left(pdu, 14))

                    yearText = Mid(timeStampDigits, 1, 2)
                    monthText = Mid(timeStampDigits, 3, 2)
                    dayText = Mid(timeStampDigits, 5, 2)
                    hourText = Mid(timeStampDigits, 7, 2)
                    minuteText = Mid(timeStampDigits, 9, 2)
                    secondText = Mid(timeStampDigits, 11, 2)
                    timeZoneText = Mid(timeStampDigits, 13, 2)

                    ' The two-digit year is given a table prefix before CInt. DateSerial then
                    ' builds the date at midnight.
                    timeStamp = DateSerial(CInt(Resources2.StringTable.GetString(44974) & yearText), CInt(monthText), CInt(dayText))

                    ' The time of day is added as seconds. For example, 13:05:09 gives 13*3600 +
                    ' 5*60 + 9 = 47109 seconds.
                    timeStamp = DateAdd(DateInterval.Second, CLng(hourText) * 3600 _
                    + CLng(minuteText) * 60 _
                    + CLng(secondText), timeStamp)

                    ' The first coded character of the zone field picks the branch. One branch
                    ' takes the field digits as the offset. The other rebuilds the value from the
                    ' remaining seven positions through DecodeBitGroups and negates offsetValue.
                    ' Each unit is 15 minutes, and a parse failure gives 0.
                    If Mid(MapToCodes(timeZoneText), 1, 1) = Resources2.StringTable.GetString(44982) Then

                        Try
                            offsetMinutes = CLng(timeZoneText) * 15
                        Catch ex As Exception
                            offsetMinutes = 0
                        End Try

                        timeZone = Resources2.StringTable.GetString(44988)
                        offsetValue = CInt(offsetMinutes)

                    Else

                        Try
                            offsetMinutes = CLng(DecodeBitGroups(Resources2.StringTable.GetString(44994) & Mid(MapToCodes(timeZoneText), 2, 7), 2)) * 15
                        Catch ex As Exception
                            offsetMinutes = 0
                        End Try

                        timeZone = Resources2.StringTable.GetString(45000)
                        offsetValue = -CInt(offsetMinutes)

                    End If

                    ' Minutes are split into hour and remainder text. For example, 330 gives "5"
                    ' and "30", and each part is prefixed when it is shorter than two characters.
                    offsetHours = Int(offsetMinutes / 60).ToString
                    offsetRest = (offsetMinutes Mod 60).ToString

                    If offsetHours.Length < 2 Then
                        offsetHours = Resources2.StringTable.GetString(45006) & offsetHours
                    End If

                    If offsetRest.Length < 2 Then
                        offsetRest = Resources2.StringTable.GetString(45012) & offsetRest
                    End If

                    ' When both parts equal their table values, the signed zone text is replaced
                    ' by a single table string.
                    If offsetHours = Resources2.StringTable.GetString(45018) _
                        AndAlso offsetRest = Resources2.StringTable.GetString(45026) Then
                        timeZone = Resources2.StringTable.GetString(45034)
                    Else
                        timeZone = timeZone & offsetHours & Resources2.StringTable.GetString(45044) & offsetRest
                    End If

                    ' Builds the display timestamp from the abbreviated weekday, day, abbreviated
                    ' month name, two-digit year, time and zone, joined by table separators.
                    timeStampText = WeekdayName(Weekday(timeStamp, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) _
                        & Resources2.StringTable.GetString(45050) _
                        & dayText _
                        & Resources2.StringTable.GetString(45058) _
                        & MonthName(CInt(monthText), True) _
                        & Resources2.StringTable.GetString(45064) _
                        & yearText _
                        & Resources2.StringTable.GetString(45074) _
                        & hourText _
                        & Resources2.StringTable.GetString(45080) _
                        & minuteText _
                        & Resources2.StringTable.GetString(45086) _
                        & secondText _
                        & Resources2.StringTable.GetString(45092) _
                        & timeZone

                    pdu = Right(pdu, pdu.Length - 14)

                    ' The user-data length is one octet. The header handling and encoding then
                    ' turn it into the number of characters to decode.
                    userDataLength = CInt(ParseHex(Left(pdu, 2)))
                    pdu = Right(pdu, pdu.Length - 2)

                    ' Only a 12-character (six-octet) header is read. It must start with a table
                    ' value, and its id and length must then match one of the accepted forms, or
                    ' the message is thrown out.
                    If udhi = Resources2.StringTable.GetString(45098) Then

                        userDataHeader = Mid(pdu, 1, 12)

                        If Mid(userDataHeader, 1, 2) = Resources2.StringTable.GetString(45104) Then

                            headerId = ParseHex(Mid(userDataHeader, 3, 2))
                            headerLength = ParseHex(Mid(userDataHeader, 5, 2))

                            ' Accepted headers are id 0 with length 3, or any id from 192 through
                            ' 223. Bytes 4 to 6 then give reference, total parts and sequence
                            ' number.
                            If (headerId = 0 And headerLength = 3) Or (headerId >= 192 And headerId <= 223) Then

                                pdu = Mid(pdu, 13, pdu.Length - 12)
                                referenceNumber = CInt(ParseHex(Mid(userDataHeader, 7, 2)))

                                totalParts = CInt(ParseHex(Mid(userDataHeader, 9, 2)))
                                sequenceNumber = CInt(ParseHex(Mid(userDataHeader, 11, 2)))

                                ' The six header octets are subtracted from the length. For 7-bit
                                ' text they occupy seven 7-bit units (48 bits round up to 49), so
                                ' 7 is subtracted instead of 6.
                                Select Case encoding

                                    Case 7
                                        textLength = userDataLength - 7
                                    Case 8, 16
                                        textLength = userDataLength - 6

                                End Select

                            Else
                                Throw New Exception(Resources2.StringTable.GetString(45112))
                            End If

                        Else
                            Throw New Exception(Resources2.StringTable.GetString(45280))
                        End If

                    Else
                        textLength = userDataLength
                        ' A message without a header is whole; no part data from an earlier entry.
                        referenceNumber = 0 : totalParts = 1 : sequenceNumber = 1
                    End If

                    ' For 16-bit text the octet count is halved into characters. For example, a
                    ' length of 140 with a header gives 134 and then 67 characters.
                    If encoding = 16 Then
                        textLength = CInt(textLength / 2)
                    End If

                    messageText = DecodeFrame(pdu, encoding, udhi, textLength)
                    ' DecodeFrame can return more characters than the computed length, so the text
                    ' is cut to textLength.
                    If messageText.Length > textLength Then
                        messageText = Left(messageText, textLength)
                    End If

                    ' Parts are only joined when multipart handling is enabled. Otherwise each
                    ' part is raised on its own with its own sequence number.
                    If totalParts > 1 AndAlso Me.IsMultipartEnabled Then

                        If Monitor.TryEnter(Me.PartialMessagesLock, Me._lockTimeout) Then

                            Try

                                ' The new part is stored before the assembly search, so the search
                                ' finds it too, whatever order the parts arrived in.
                                record = New TimedMessageRecords.TimedMessageRecord(0, 0, sender, messageText, timeStamp, timeStampText, offsetValue, smscNumber, referenceNumber, totalParts, sequenceNumber)

                                Me.PartialMessages.Add(record)

                                combinedText = ""
                                foundCount = 0

                                ' For each sequence number from 1 to totalParts, the first record
                                ' matching reference, number, total and sender is appended. For
                                ' example, if part 2 arrives after part 1, the text becomes part 1
                                ' followed by part 2.
                                For partIndex = 1 To totalParts

                                    found = False

                                    For itemIndex = 1 To Me.PartialMessages.Count
                                        part = DirectCast(Me.PartialMessages(itemIndex), TimedMessageRecords.TimedMessageRecord)
                                        If part.ReferenceNumber = referenceNumber AndAlso _
                                            part.SequenceNumber = partIndex AndAlso _
                                            part.TotalParts = totalParts AndAlso _
                                            part.Phone = sender Then

                                            combinedText = combinedText & part.Text
                                            found = True
                                            foundCount = foundCount + 1
                                            Exit For
                                        End If
                                    Next

                                    ' The search stops at the first missing sequence number.
                                    ' foundCount then stays below totalParts and nothing is
                                    ' raised. The stored part waits for the rest, or for the age
                                    ' sweep.
                                    If Not found Then
                                        Exit For
                                    End If

                                Next


                            Catch ex As Exception

                            Finally
                                Monitor.Exit(Me.PartialMessagesLock)
                            End Try

                        Else
                            ' If the lock times out here, the part is never stored and the call
                            ' ends after reporting error 9011.
                            ReportError(9011, Resources2.StringTable.GetString(45384), Resources2.StringTable.GetString(45496), System.DateTime.Now)
                            Me.ReportPendingError()
                            Exit Sub
                        End If

                        ' A message is raised only when every sequence number from 1 to totalParts
                        ' was matched.
                        If foundCount = totalParts Then

                            If found Then

                                If Monitor.TryEnter(Me.PartialMessagesLock, Me._lockTimeout) Then

                                    Try

                                        For partIndex = 1 To totalParts

                                            ' The loop walks from the end, so removing an item
                                            ' does not shift the items still to be visited.
                                            For itemIndex = Me.PartialMessages.Count To 1 Step -1

                                                part = DirectCast(Me.PartialMessages(itemIndex), TimedMessageRecords.TimedMessageRecord)

                                                ' Same match as the assembly loop. It
                                                ' removes one record per sequence number, newest
                                                ' first, so a duplicate of a part stays in the
                                                ' collection until the age sweep in the Finally
                                                ' block.
                                                If part.ReferenceNumber = referenceNumber AndAlso _
                                                    part.SequenceNumber = partIndex AndAlso _
                                                    part.TotalParts = totalParts AndAlso _
                                                    part.Phone = sender Then

                                                    Me.PartialMessages.Remove(itemIndex)
                                                    Exit For

                                                End If

                                            Next

                                        Next


                                    Catch ex As Exception

                                    Finally
                                        Monitor.Exit(Me.PartialMessagesLock)
                                    End Try

                                Else
                                    ' If this second lock times out, the matched parts stay stored
                                    ' and no event is raised for them.
                                    ReportError(9011, Resources2.StringTable.GetString(45514), Resources2.StringTable.GetString(45626), System.DateTime.Now)
                                    Me.ReportPendingError()
                                    Exit Sub
                                End If

                                ' When BaseTag equals LastTag, raised messages are counted against
                                ' MessageLimit. Past the limit, PreviousText replaces the text and
                                ' the count stops rising. A joined message carries sequence number
                                ' 0.
                                If Me.BaseTag = Me.LastTag Then
                                    If Me.MessageCount > Me.MessageLimit Then
                                        messageArgs = New garmeLin.NewMessageReceivedEventArgs(sender, Me.PreviousText, smscNumber, timeStamp, timeStampText, offsetValue, totalParts, referenceNumber, 0)
                                    Else
                                        messageArgs = New garmeLin.NewMessageReceivedEventArgs(sender, combinedText, smscNumber, timeStamp, timeStampText, offsetValue, totalParts, referenceNumber, 0)
                                        Me.MessageCount = Me.MessageCount + 1
                                    End If
                                Else
                                    messageArgs = New garmeLin.NewMessageReceivedEventArgs(sender, combinedText, smscNumber, timeStamp, timeStampText, offsetValue, totalParts, referenceNumber, 0)
                                End If

                            End If

                        End If

                    Else

                        ' A message that is not joined follows the same counting rule, but it
                        ' carries its own sequence number.
                        If Me.BaseTag = Me.LastTag Then
                            If Me.MessageCount > Me.MessageLimit Then
                                messageArgs = New garmeLin.NewMessageReceivedEventArgs(sender, Me.PreviousText, smscNumber, timeStamp, timeStampText, offsetValue, totalParts, referenceNumber, sequenceNumber)
                            Else
                                messageArgs = New garmeLin.NewMessageReceivedEventArgs(sender, messageText, smscNumber, timeStamp, timeStampText, offsetValue, totalParts, referenceNumber, sequenceNumber)
                                Me.MessageCount = Me.MessageCount + 1
                            End If
                        Else
                            messageArgs = New garmeLin.NewMessageReceivedEventArgs(sender, messageText, smscNumber, timeStamp, timeStampText, offsetValue, totalParts, referenceNumber, sequenceNumber)
                        End If

                    End If

                    ' messageArgs was reset at the top of the iteration, so an incomplete
                    ' multipart message raises nothing. Raising is also skipped when BaseTag
                    ' equals BlockedAddress.
                    If Me.BaseTag <> Me.BlockedAddress AndAlso Not messageArgs Is Nothing Then
                        ' Handlers run on a pool thread, so the loop does not wait for them before
                        ' taking the next entry.
                        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf RaiseMessageReceived), messageArgs)
                    End If

                Catch ex As Exception

                    ' A parsing failure affects only this entry: its message is logged and the
                    ' loop goes on with the next one.
                    Me.Logger.WriteTimestampedLine(Resources2.StringTable.GetString(45644) & ex.Message, System.DateTime.Now)

                End Try

            End While

        Catch ex As Exception
        Finally

            ' This sweep runs at the end of every call, including after a lock timeout or an
            ' exception.
            If Monitor.TryEnter(Me.PartialMessagesLock, Me._lockTimeout) Then
                Try
                    If Me.PartialMessages.Count > 0 Then
                        For itemIndex = Me.PartialMessages.Count To 1 Step -1
                            part = DirectCast(Me.PartialMessages(itemIndex), TimedMessageRecords.TimedMessageRecord)
                            ' Both times are compared in UTC, and records older than 900 seconds
                            ' are removed. For example, a part stored 16 minutes ago (960 seconds)
                            ' is dropped.
                            If DateDiff(DateInterval.Second, part.ReceivedTimeStamp.ToUniversalTime(), System.DateTime.UtcNow) > 900 Then
                                Me.PartialMessages.Remove(itemIndex)
                            End If
                        Next
                    End If
                Catch ex As Exception
                Finally
                    Monitor.Exit(Me.PartialMessagesLock)
                End Try
            Else
                ' If the lock is not acquired, the sweep is skipped for this call and error 9011
                ' is reported. The finished event below is still set.
                ReportError(9011, Resources2.StringTable.GetString(45684), Resources2.StringTable.GetString(45796), System.DateTime.Now)
                Me.ReportPendingError()
            End If

            ' This runs in Finally, so ReceivedMessagesFinished is set even after a lock timeout or an early
            ' Exit Sub.
            Me.ReceivedMessagesFinished.Set()

        End Try

    End Sub


    ''' <summary>
    ''' Works like ProcessReceivedMessages without any parsing: each queued report is taken from the
    ''' front under _queueLock and passed on. DeliveryReportsFinished is set on every exit path.
    ''' </summary>
    Private Sub ProcessDeliveryReports(ByVal e As Object, ByVal timedOut As Boolean)

        Dim report As garmeLin.NewDeliveryReportEventArgs = Nothing

        Try

            While Me._responseBuffer.DecodedReports.Count > 0

                If Monitor.TryEnter(Me._queueLock, Me._lockTimeout) Then
                    Try
                        ' The count is checked again under the lock, since another thread may have
                        ' emptied the queue after the unlocked check.
                        If Me._responseBuffer.DecodedReports.Count <= 0 Then
                            Exit Sub
                        End If
                        report = DirectCast(Me._responseBuffer.DecodedReports(1), garmeLin.NewDeliveryReportEventArgs)
                        Me._responseBuffer.DecodedReports.Remove(1)
                    Catch ex As Exception
                        ' Unlike the message queue, a failure while taking a report is logged with
                        ' its message.
                        Me.Logger.WriteTimestampedLine(Resources2.StringTable.GetString(45814) & ex.Message, System.DateTime.Now)
                    Finally
                        Monitor.Exit(Me._queueLock)
                    End Try
                Else
                    ' A lock timeout reports error 9011 and ends the call, and the reports that
                    ' are left stay queued.
                    ReportError(9011, Resources2.StringTable.GetString(45864), Resources2.StringTable.GetString(45986), System.DateTime.Now)
                    Me.ReportPendingError()
                    Exit Sub
                End If

                ' Each report goes to RaiseDeliveryReport on a pool thread, so this loop does not
                ' wait for the handlers.
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf RaiseDeliveryReport), report)

            End While

        Catch ex As Exception
        Finally

            ' This is set in Finally, so any thread waiting for report processing to end is
            ' released after every exit.
            Me.DeliveryReportsFinished.Set()

        End Try

    End Sub

End Class

End Namespace
