' Sends a text as one or more SMS messages in PDU mode over a serial modem and returns the message
' references the modem reports. SendMessage fixes a per-frame capacity from the coding and mode,
' then splits the text into parts. For each part it builds a hex PDU through BuildPdu, which in
' turn packs the characters through EncodeUserData. Each part goes through a two-step exchange: a
' length command and its acknowledgement, then the PDU and a reply carrying a numeric reference.
' The instance state it relies on includes MessageReference, the cached ServiceCentrePart, the
' _lastSendTime and LastActivity pacing, the busy flags, _queueLock over _responseBuffer, and
' LastError/LastErrorCode.
Imports System.IO.Ports
Imports Buffers
Imports Diagnostics2

Namespace SerialDevice
    Partial Friend Class SerialModem
        Implements IDisposable

        ''' <summary>
        ''' Message counter kept across calls. It is raised once per part in modes 0 to 2 and once
        ''' per message in mode 3, and it wraps from 255 to 1.
        ''' </summary>
        Friend MessageReference As Integer

        ''' <summary>
        ''' bits is the coding (7, 8 or 16) and mode picks the splitting scheme: 0 truncates to one
        ''' frame, 1 sends up to 255 separate frames, 2 adds a part marker and allows up to 9 parts,
        ''' and 3 sends one concatenated message. On success it returns the references, in part
        ''' order, joined by a table separator. On any failure it returns "" with LastError and
        ''' LastErrorCode describing the cause.
        ''' </summary>
        Friend Function SendMessage(ByVal number As String, ByVal text As String, ByVal flash As Boolean, ByVal bits As Integer, ByVal mode As Integer, ByVal statusReport As Boolean, ByVal validity As Integer) As String

            Dim ackReceived As Boolean
            Dim dataConfirmed As Boolean
            Dim splitDone As Boolean
            Dim parts As Collection
            Dim sentAt As DateTime
            Dim elapsedMs As Double

            Dim index As Integer
            Dim singleLength As Integer
            Dim chunkLength As Integer
            Dim reference As Integer
            Dim sendMode As Integer
            Dim coding As Integer
            Dim partCount As Integer
            Dim attempt As Integer
            Dim partNumber As Integer
            Dim totalParts As Integer
            Dim suffixLength As Integer
            Dim partKey As Integer
            Dim pduLength As Long

            Dim pdu As String

            Dim command As String
            Dim trimChars As String
            Dim messageRef As String
            Dim response As String
            Dim references As String

            Dim chunk As String
            Dim fields() As String
            Dim suffix As String
            Dim result As String

            command = ""
            response = ""
            ' Only a placeholder; a confirmed reply overwrites it before it is added to
            ' references.
            messageRef = Resources2.StringTable.GetString(25544)
            pdu = ""
            chunk = ""
            references = ""
            ' These characters are stripped from the end of 7-bit text and of each 7-bit chunk.
            trimChars = Resources2.StringTable.GetString(25550)
            suffix = ""
            elapsedMs = 0
            result = ""
            LastError = ""
            LastErrorCode = 0
            ' This default also covers a coding other than 7, 8 or 16, because the Select below
            ' has no Else branch.
            chunkLength = 160
            coding = bits
            sendMode = mode
            ' Read once at entry and passed to every BuildPdu call, so increments made during this
            ' call only show up in the next call's PDUs.
            reference = MessageReference

            parts = New Collection

            ' The suffix is kept only when BaseTag equals LastTag; otherwise each mode clears it.
            ' Its length is taken now so the modes can reserve room for it.
            suffix = XorWithRandomKey(Resources2.StringTable.GetString(25556))

            suffixLength = suffix.Length

            Try

                Logger.WriteTimestampedLine(Resources2.StringTable.GetString(25616) & number & Resources2.StringTable.GetString(25658) & sendMode.ToString() & Resources2.StringTable.GetString(25682) & coding.ToString() & Resources2.StringTable.GetString(25710), DateTime.Now)

                ' Per-frame character capacity of a single SMS: 160 septets, 140 octets, or 70
                ' two-byte characters.
                Select Case coding
                    Case 7
                        chunkLength = 160
                    Case 8
                        chunkLength = 140
                    Case 16
                        chunkLength = 70
                End Select

                ' Keeps the unreduced single-frame capacity for the fits-in-one-frame check made
                ' after the mode reductions.
                singleLength = chunkLength

                ' Encoding happens before any length check, so every limit below counts encoded
                ' characters.
                If coding = 7 Then text = EncodeText(text)

                If Not LicenseValidated Then License.ValidateLicense(True)

                ' Example for mode 0 with 7-bit coding and a 10-character suffix: capacity becomes
                ' 150, and a 200-character text is cut to 150 so that text plus suffix fits 160.
                If sendMode = 0 Then

                    If BaseTag = LastTag Then
                        chunkLength -= suffixLength
                    Else
                        suffix = ""
                    End If

                    If text.Length > chunkLength Then
                        text = text.Substring(0, chunkLength)
                    End If

                    If coding = 7 AndAlso text.Length > 0 Then text = text.TrimEnd(trimChars.ToCharArray())

                End If

                ' Same reduction as mode 0, but the text may fill up to 255 chunks, and each chunk
                ' later gets its own suffix.
                If sendMode = 1 Then

                    If BaseTag = LastTag Then
                        chunkLength -= suffixLength
                    Else
                        suffix = ""
                    End If

                    If text.Length > chunkLength * 255 Then
                        text = text.Substring(0, chunkLength * 255)
                    End If

                    If coding = 7 AndAlso text.Length > 0 Then text = text.TrimEnd(trimChars.ToCharArray())

                End If

                ' Twelve characters per part are held back for the part marker that mode 2
                ' appends. Example, 7-bit with a 10-character suffix: 160 - 12 - 10 = 138 per
                ' part, and the text is capped at 138 × 9 = 1242.
                If sendMode = 2 Then
                    chunkLength -= 12

                    If BaseTag = LastTag Then
                        chunkLength -= suffixLength
                    Else
                        suffix = ""
                    End If

                    If text.Length > chunkLength * 9 Then
                        text = text.Substring(0, chunkLength * 9)
                    End If

                    If coding = 7 AndAlso text.Length > 0 Then text = text.TrimEnd(trimChars.ToCharArray())

                End If

                ' Capacities here are smaller than the single-frame ones and override the earlier
                ' Select. BuildPdu adds a header to each part and counts it in the length: 152 + 7
                ' = 159 septets, and 134 + 6 = 140 or 67 × 2 + 6 = 140 octets.
                If sendMode = 3 Then

                    Select Case coding
                        Case 7
                            chunkLength = 152
                        Case 8
                            chunkLength = 134
                        Case 16
                            chunkLength = 67
                    End Select

                    If BaseTag = LastTag Then
                        If text.Length > chunkLength * 255 - suffixLength Then
                            text = text.Substring(0, chunkLength * 255 - suffixLength)
                        End If
                    Else
                        If text.Length > chunkLength * 255 Then
                            text = text.Substring(0, chunkLength * 255)
                        End If
                        suffix = ""
                    End If

                    ' In mode 3 the suffix joins the text once, before splitting, so it ends up
                    ' only at the end of the last part. The cap above leaves it room within 255
                    ' parts.
                    text = text + suffix

                    If coding = 7 AndAlso text.Length > 0 Then text = text.TrimEnd(trimChars.ToCharArray())

                End If

                ' Unless activation is in place, the port must pass EnsureReady. Otherwise the
                ' call ends with the default error before anything is sent.
                If Not IsActivated OrElse ActivationKey <> Resources2.StringTable.GetString(25726) Then

                    Logger.WriteTimestampedLine(Resources2.StringTable.GetString(25740), DateTime.Now)

                    If Not EnsureReady() Then

                        LastError = DefaultErrorMessage
                        LastErrorCode = DefaultErrorCode

                        'Ende
                        Return result

                    End If

                End If

                ' Failure here gives code 4008, before any part is built or sent.
                If Not HasMatch Then

                    If Not TryVerify() Then

                        LastError = Resources2.StringTable.GetString(25818)
                        LastErrorCode = 4008

                        'Ende
                        Return result

                    End If

                End If

                ' An unauthorized instance stops with code 4009, again before anything reaches the
                ' port.
                If Not IsAuthorized Then

                    LastError = Resources2.StringTable.GetString(25880)

                    LastErrorCode = 4009

                    'Ende
                    Return result

                End If

                ' The mode reductions apply only when splitting. A text that fits one frame,
                ' with the suffix modes 0 to 2 append to it, gets the full capacity back.
                If text.Length <= singleLength - If(sendMode < 3, suffix.Length, 0) Then

                    ' Example, 7-bit in mode 2 with no suffix: capacity was cut to 148, but a
                    ' 150-character text fits 160, so it goes as one part with the full capacity.
                    chunkLength = singleLength

                End If

                splitDone = False
                index = 0
                partKey = 1

                ' Mid is 1-based, hence index + 1. The index advances by the trimmed chunk length,
                ' so trimmed characters open the next chunk; a chunk that trims to nothing is
                ' passed over whole. An empty text still yields one empty part, so partCount is at
                ' least 1.
                Do While Not splitDone

                    chunk = Mid(text, index + 1, chunkLength)

                    If coding = 7 AndAlso chunk.Length > 0 Then chunk = chunk.TrimEnd(trimChars.ToCharArray())
                    ' Parts are keyed "1", "2", … so the sending loop can fetch them by
                    ' index.ToString().
                    parts.Add(chunk, partKey.ToString(), Nothing, Nothing)

                    index = index + If(chunk.Length > 0, chunk.Length, chunkLength)
                    partKey = partKey + 1

                    ' Since index only ever increases, the loop ends once the whole text has been
                    ' consumed.
                    If index >= text.Length Then splitDone = True

                Loop

                partCount = parts.Count

                If partCount > 0 Then

                    ' Only mode 3 passes the real part count to BuildPdu. In the other modes each
                    ' part is built as a standalone single-frame PDU with totalParts 1.
                    If sendMode = 3 Then
                        totalParts = partCount
                    Else
                        totalParts = 1
                    End If

                    'iteration
                    For index = 1 To partCount

                        ' Any error still pending is reported before the next part starts.
                        ReportPendingError()
                        partNumber = index 'aktuellen Zaehler zwischenspeichern
                        attempt = 0

                        chunk = parts(index.ToString()).ToString

                        ' Modes 0 and 1 append the suffix to every part. Mode 2 appends a marker
                        ' built from partNumber and partCount, with different table text for the
                        ' last part, and then the suffix. Mode 3 adds nothing, because its suffix
                        ' is already in the text.
                        Select Case sendMode
                            Case 0, 1
                                chunk = chunk + suffix
                            Case 2

                                If partCount > 1 Then

                                    If partNumber < partCount Then

                                        chunk = chunk & Resources2.StringTable.GetString(25946) & partNumber.ToString & Resources2.StringTable.GetString(25966) & partCount & Resources2.StringTable.GetString(25972) & suffix

                                    Else

                                        chunk = chunk & Resources2.StringTable.GetString(25978) & partNumber.ToString & Resources2.StringTable.GetString(25994) & partCount & Resources2.StringTable.GetString(26000) & suffix

                                    End If

                                Else

                                    chunk = chunk + suffix

                                End If

                            Case 3

                        End Select

                        ' And binds tighter than OrElse. Since partNumber is at least 1 inside
                        ' this loop, modes 0 to 2 increment on every part and mode 3 only on the
                        ' first.
                        If partNumber > 0 AndAlso sendMode < 3 OrElse partNumber = 1 AndAlso sendMode = 3 Then

                            MessageReference += 1

                            ' Example: 255 becomes 256 here and is reset to 1, so the counter
                            ' stays in 1..255.
                            If MessageReference > 255 Then
                                MessageReference = 1
                            End If

                        End If

                        ' The fourth argument is always 0. The reference is the value read at
                        ' entry, and partNumber/totalParts only matter to BuildPdu when totalParts
                        ' exceeds 1.
                        pdu = BuildPdu(number, chunk, coding, 0, reference, partNumber, totalParts, flash, statusReport, validity)

                        ' A pending CurrentErrorCode aborts without touching LastError, leaving that
                        ' error for the caller.
                        If CurrentErrorCode > 0 Then

                            Return result

                        Else

                            pduLength = pdu.Length

                            ' BuildPdu returns "" when the number is rejected, when no
                            ' service-centre number is found, or when it throws. Each of those
                            ' ends the whole send with code 4010.
                            If pduLength = 0 Then

                                LastError = Resources2.StringTable.GetString(26006)
                                LastErrorCode = 4010
                                Return result
                            End If

                        End If

                        ' Each part gets at most MaxRetries + 1 attempts. A confirmed reply leaves
                        ' through Exit While; every failure falls through to NextAttempt.
                        While attempt <= MaxRetries

                            ReportPendingError()
                            'CHECKING CONNECTION
                            If Not objComm.IsOpen Then OpenPort()

                            ' A port that is still closed, or an error raised while opening it,
                            ' costs one attempt with code 4012.
                            If Not objComm.IsOpen OrElse CurrentErrorCode <> 0 Then

                                LastError = Resources2.StringTable.GetString(26066)
                                LastErrorCode = 4012 'verbindung getrennt

                            Else

                                ' The first attempt of the first part waits until DelayMs has
                                ' passed since LastActivity; every other attempt sleeps a fixed
                                ' DelayMs. DateDiff counts whole second boundaries. Example with
                                ' DelayMs 1500: the loop continues while the difference is 0 or 1
                                ' and stops at 2.
                                If partNumber <> 1 OrElse attempt <> 0 Then
                                    Threading.Thread.Sleep(DelayMs)
                                Else
                                    'bei erster Wiederholung ein Wartezeit kalkulieren
                                    Do While DateDiff(DateInterval.Second, LastActivity, DateTime.UtcNow) < DelayMs / 1000
                                        Threading.Thread.Sleep(10)
                                    Loop
                                End If

                                ackReceived = False

                                ' The PDU is hex, two characters per octet, and the length
                                ' excludes the leading ServiceCentrePart prefix. Example: a
                                ' 60-character PDU with a 2-character prefix gives (60 - 2) / 2 =
                                ' 29.
                                command = Resources2.StringTable.GetString(26156) & ((pduLength - ServiceCentrePart.Length) / 2).ToString() & Resources2.StringTable.GetString(26176)

                                Try

                                    IsBusy = True
                                    IsSending = True

                                    ' The shared response buffer is cleared under _queueLock so
                                    ' that only replies to this command get collected. If the lock
                                    ' cannot be taken within _lockTimeout, the attempt fails with
                                    ' 9011 and the port is closed.
                                    If Threading.Monitor.TryEnter(_queueLock, _lockTimeout) Then
                                        Try
                                            _responseBuffer.ReceivedText = ""
                                        Catch ex As Exception
                                        Finally
                                            Threading.Monitor.Exit(_queueLock)
                                        End Try
                                    Else
                                        LastError = Resources2.StringTable.GetString(26182)
                                        LastErrorCode = 9011
                                        ClosePort()
                                        GoTo NextAttempt
                                    End If

                                    ' Keeps at least MinSendIntervalMs between writes. Example:
                                    ' interval 500 and 200 ms elapsed gives a 300 ms sleep.
                                    elapsedMs = DateTime.UtcNow.Subtract(_lastSendTime).TotalMilliseconds
                                    If elapsedMs < MinSendIntervalMs Then
                                        Threading.Thread.Sleep(CInt(MinSendIntervalMs - elapsedMs))
                                    End If
                                    _lastSendTime = DateTime.UtcNow

                                    ' First step of the exchange: the length command. The PDU
                                    ' itself is written only after this command is acknowledged.
                                    objComm.Write(command)
                                    sentAt = DateTime.UtcNow

                                    Logger.WriteTimestampedLine(Resources2.StringTable.GetString(26302) & command, DateTime.Now)

                                Catch ex As InvalidOperationException

                                    ' A port closed or otherwise unusable during the write costs
                                    ' the attempt with 4013, and the port is closed so the next
                                    ' attempt reopens it.
                                    LastError = Resources2.StringTable.GetString(26336) & ex.Message
                                    LastErrorCode = 4013 'verbindung getrennt
                                    ClosePort()
                                    GoTo NextAttempt

                                Catch ex As TimeoutException

                                    ' A write timeout costs the attempt with 4014 and also closes
                                    ' the port.
                                    LastError = Resources2.StringTable.GetString(26428) & ex.Message
                                    LastErrorCode = 4014
                                    ClosePort()
                                    GoTo NextAttempt

                                End Try

                                'Reset String
                                response = ""
                                ' The timeout check has whole-second resolution. Example:
                                ' ResponseTimeoutMs 5000 allows polling until five second
                                ' boundaries have passed since the write.
                                While ackReceived = False AndAlso DateDiff(DateInterval.Second, sentAt, DateTime.UtcNow) < ResponseTimeoutMs / 1000

                                    Threading.Thread.Sleep(CInt(PollIntervalMs / 2))
                                    ' Replies are collected across polls, so a marker split over
                                    ' two reads is still found.
                                    response = response + DrainPendingText()

                                    'LOGIC: RECEIVED VALID ACK
                                    If response.Length > 0 _
                                        AndAlso response.ToUpper.Contains(Resources2.StringTable.GetString(26508)) AndAlso Not response.ToUpper.Contains(Resources2.StringTable.GetString(26514)) Then

                                        ' Acknowledgement means one table marker is present and
                                        ' another is absent, compared in upper case.
                                        ackReceived = True
                                        Exit While

                                    End If

                                    'LOGIC: RECEIVED INVALID ACK
                                    If response.ToUpper.Contains(Resources2.StringTable.GetString(26528)) Then Exit While
                                    ' Pumps the UI message queue so a form-hosted caller stays
                                    ' responsive during the wait.
                                    Application.DoEvents()

                                End While

                                IsSending = False
                                IsBusy = False
                                ' Both phases stamp _lastSendTime on completion as well, so the
                                ' pacing interval is counted from the end of an exchange.
                                _lastSendTime = DateTime.UtcNow

                                ' With no acknowledgement, the attempt fails with 4015 and the
                                ' port is closed. Control then falls through the outer If to
                                ' NextAttempt.
                                If ackReceived = False Then

                                    Logger.WriteTimestampedLine(Resources2.StringTable.GetString(26542) & response, DateTime.Now)

                                    LastError = Resources2.StringTable.GetString(26578)
                                    LastErrorCode = 4015
                                    ClosePort()

                                Else

                                    'SEND DATA
                                    Try

                                        IsBusy = True
                                        IsReceiving = True

                                        ' Cleared again so the PDU reply is not mixed with what
                                        ' was left over from the command phase.
                                        If Threading.Monitor.TryEnter(_queueLock, _lockTimeout) Then
                                            Try
                                                _responseBuffer.ReceivedText = ""
                                            Catch ex As Exception
                                            Finally
                                                Threading.Monitor.Exit(_queueLock)
                                            End Try
                                        Else
                                            LastError = Resources2.StringTable.GetString(26680)
                                            LastErrorCode = 9011
                                            ClosePort()
                                            GoTo NextAttempt
                                        End If

                                        elapsedMs = DateTime.UtcNow.Subtract(_lastSendTime).TotalMilliseconds
                                        If elapsedMs < MinSendIntervalMs Then
                                            Threading.Thread.Sleep(CInt(MinSendIntervalMs - elapsedMs))
                                        End If
                                        _lastSendTime = DateTime.UtcNow

                                        ' Second step: the PDU followed by a terminator string
                                        ' from the table.
                                        objComm.Write(pdu & Resources2.StringTable.GetString(26800))
                                        sentAt = DateTime.UtcNow

                                        Logger.WriteTimestampedLine(Resources2.StringTable.GetString(26806) & pdu, DateTime.Now)

                                    Catch ex As InvalidOperationException

                                        ' These catches mirror the command phase with codes 4016
                                        ' and 4017, and they also close the port.
                                        LastError = Resources2.StringTable.GetString(26820) & ex.Message
                                        LastErrorCode = 4016 'verbindung getrennt
                                        ClosePort()
                                        GoTo NextAttempt

                                    Catch ex As TimeoutException

                                        LastError = Resources2.StringTable.GetString(26892) & ex.Message
                                        LastErrorCode = 4017
                                        ClosePort()
                                        GoTo NextAttempt

                                    End Try

                                    'WARTEN AUF ACK
                                    dataConfirmed = False
                                    ' One half-interval pause before the first read gives the
                                    ' modem time to start replying.
                                    Threading.Thread.Sleep(CInt(PollIntervalMs / 2))
                                    'Reset String
                                    response = ""

                                    While dataConfirmed = False AndAlso DateDiff(DateInterval.Second, sentAt, DateTime.UtcNow) < ResponseTimeoutMs / 1000

                                        ' Each piece is upper-cased on arrival, so the marker
                                        ' checks below ignore case.
                                        response = response + DrainPendingText().ToUpper

                                        'LOGIC: RECEIVED VALID ACK
                                        If response.Length > 0 _
                                            AndAlso String.Compare(response, pdu & Resources2.StringTable.GetString(26952), True) <> 0 AndAlso Not response.Contains(Resources2.StringTable.GetString(26958)) AndAlso response.Contains(Resources2.StringTable.GetString(26972)) Then

                                            ' The reference is taken from the reply in four steps.
                                            ' The echoed PDU is removed, then the text is cut just
                                            ' after one marker and read from six characters past
                                            ' another. The result is normalized and trimmed, and
                                            ' only the first field is kept if a separator is
                                            ' present. Any exception is swallowed, so polling
                                            ' simply goes on.
                                            Try
                                                messageRef = response.Replace(pdu & Resources2.StringTable.GetString(26988), "")

                                                ' InStr is 1-based, so Mid keeps everything up to
                                                ' three characters past the start of the match.
                                                If messageRef.Contains(Resources2.StringTable.GetString(26994)) Then messageRef = Mid(messageRef, 1, InStr(messageRef, Resources2.StringTable.GetString(27006), CompareMethod.Text) + 3)

                                                messageRef = NormalizeNumber(messageRef.Substring(messageRef.IndexOf(Resources2.StringTable.GetString(27018)) + 6), True, True, True).Trim()

                                                If messageRef.Contains(Resources2.StringTable.GetString(27034)) Then

                                                    fields = messageRef.Split(Resources2.StringTable.GetString(27040).ToCharArray())

                                                    ' An upper bound of 1 or more means at least two
                                                    ' fields. Only the first one is kept as the
                                                    ' reference.
                                                    If fields.GetUpperBound(0) >= 1 Then messageRef = fields(0)

                                                End If

                                                ' The reply counts as confirmed only when what is
                                                ' left is numeric. Anything else keeps the loop
                                                ' polling until timeout or until the rejection
                                                ' marker appears.
                                                If IsNumeric(messageRef) Then

                                                    dataConfirmed = True
                                                    Exit While

                                                End If

                                            Catch ex As Exception

                                            End Try

                                        End If

                                        'LOGIC: RECEIVED INVALID ACK
                                        If response.ToUpper.Contains(Resources2.StringTable.GetString(27046)) Then Exit While

                                        Application.DoEvents()
                                        Threading.Thread.Sleep(CInt(PollIntervalMs / 2))

                                    End While

                                    IsReceiving = False
                                    IsBusy = False
                                    _lastSendTime = DateTime.UtcNow

                                    ' The echoed PDU is removed before logging so the log shows
                                    ' only the modem's answer.
                                    response = response.Replace(pdu & Resources2.StringTable.GetString(27060), "")
                                    Logger.WriteTimestampedLine(Resources2.StringTable.GetString(27066) & response, DateTime.Now)

                                    If dataConfirmed = False Then

                                        LastError = Resources2.StringTable.GetString(27102) & response & Resources2.StringTable.GetString(27190)
                                        LastErrorCode = 4018

                                        ' An unconfirmed reply costs the attempt with 4018. The
                                        ' port is closed only when the reply is empty or contains
                                        ' a particular table string.
                                        If response.Trim.Length <= 0 OrElse response.Trim.Contains(Resources2.StringTable.GetString(27196)) Then ClosePort()

                                    Else

                                        ' References are joined in part order, and the first one
                                        ' gets no leading separator.
                                        If references.Length <= 0 Then

                                            references = messageRef

                                        Else

                                            references = references & Resources2.StringTable.GetString(27210) & messageRef

                                        End If

                                        'Ende
                                        LastActivity = DateTime.UtcNow
                                        ' This leaves the retry loop without passing NextAttempt,
                                        ' so attempt stays within MaxRetries and the For loop goes
                                        ' on to the next part.
                                        Exit While

                                    End If

                                End If

                            End If

' Reached by falling through after a failed attempt or by GoTo from a failed write or lock. The
' flags are reset here so an aborted exchange does not leave the instance marked busy.
NextAttempt:
                            IsBusy = False
                            IsSending = False
                            IsReceiving = False

                            attempt = attempt + 1

                            ' A failure path that set no code is recorded as 4019, which keeps the
                            ' check after the loop from reading it as success.
                            If LastErrorCode = 0 Then
                                LastErrorCode = 4019
                                LastError = Resources2.StringTable.GetString(27216)
                            End If

                            ' While retries remain, the error is reported with the attempt number
                            ' and then cleared. After the last attempt it is kept, so the caller
                            ' sees why the send failed.
                            If attempt <= MaxRetries Then

                                ReportError(LastErrorCode, LastError & Resources2.StringTable.GetString(27290) & attempt.ToString() & Resources2.StringTable.GetString(27326), Resources2.StringTable.GetString(27332), DateTime.Now)
                                LastErrorCode = 0
                                LastError = ""

                            End If

                            If CloseAfterSend AndAlso objComm.IsOpen Then ClosePort()

                            LastActivity = DateTime.UtcNow

                        End While

                        ' Only reached when every attempt for this part failed. The call returns
                        ' "" and sends no later parts; parts already sent are not undone by this
                        ' method.
                        If attempt > MaxRetries Then Return result

                    Next

                    parts = Nothing

                    If LastErrorCode = 0 Then

                        Logger.WriteTimestampedLine(Resources2.StringTable.GetString(27350) & references & Resources2.StringTable.GetString(27398), DateTime.Now)
                        result = references

                    Else
                        Logger.WriteTimestampedLine(Resources2.StringTable.GetString(27404), DateTime.Now)
                        result = ""

                    End If

                Else

                    Return result

                End If

            Catch ex As Exception

                ' Any unexpected exception resets the flags and returns "" with code 4021 and the
                ' exception text in LastError.
                IsBusy = False
                IsSending = False
                IsReceiving = False
                LastErrorCode = 4021
                LastError = Resources2.StringTable.GetString(27452) & ex.Message & Resources2.StringTable.GetString(27484)
                Logger.WriteTimestampedLine(Resources2.StringTable.GetString(27490), DateTime.Now)

                result = ""

            End Try

            ' Returns inside the Try skip these lines. Those returns come either before any flag
            ' is set or after NextAttempt has already reset the flags.
            IsBusy = False
            IsSending = False
            IsReceiving = False

            Return result

        End Function

        ''' <summary>
        ''' Builds the hex PDU from ServiceCentrePart, first octet, reference field, address, protocol
        ''' id, coding, validity, length and user data. It returns "" when the number is rejected or
        ''' no device name can be read.
        ''' </summary>
        Friend Function BuildPdu(ByVal number As String, ByVal text As String, ByVal bits As Integer, ByVal reserved As Integer, ByVal reference As Integer, _
          ByVal partNumber As Integer, ByVal totalParts As Integer, ByVal flash As Boolean, ByVal statusReport As Boolean, ByVal validity As Integer) As String

            ' Always True, so comparing requestReport with it below only tests whether
            ' requestReport is True.
            Dim enabled As Boolean = True

            Dim requestReport As Boolean

            Dim address As String
            Dim numberType As String
            Dim dataCoding As String
            Dim padding As String
            Dim firstOctet As String
            Dim messageRefField As String
            Dim protocolId As String

            Dim smscPart As String
            Dim result As String
            Dim userData As String
            Dim dataLength As String
            Dim validityField As String

            smscPart = ""
            firstOctet = ""
            messageRefField = ""
            address = ""
            numberType = ""
            protocolId = ""
            dataLength = ""
            userData = ""
            validityField = ""
            dataCoding = ""
            padding = ""

            ' A local copy, so a report can be switched off for non-final parts without changing
            ' the caller's flag.
            requestReport = statusReport

            result = ""

            Try

                ' ServiceCentrePart is read once and reused on later calls; the fallback applies only
                ' when a device name was found.
                If ServiceCentrePart.Length = 0 Then

                    ' ReadServiceCentre is expected to fill ServiceCentreNumber and possibly
                    ' ServiceCentrePart from the device.
                    ReadServiceCentre()

                    If ServiceCentreNumber.Length <= 0 Then

                        ' Error 4011 is reported here, and "" is returned. SendMessage then sees
                        ' the empty PDU and stops with 4010.
                        ReportError(4011, Resources2.StringTable.GetString(27538), Resources2.StringTable.GetString(27578), DateTime.Now)

                        result = ""

                        'Ende
                        Exit Try

                    End If

                    If ServiceCentrePart.Length = 0 Then ServiceCentrePart = Resources2.StringTable.GetString(27596)

                End If

                smscPart = ServiceCentrePart

                ' In a multipart message only the last part asks for a status report. Example:
                ' with totalParts 3, parts 1 and 2 request none and part 3 does.
                If requestReport AndAlso totalParts > 1 AndAlso partNumber < totalParts Then
                    requestReport = False
                End If

                ' One of four first-octet strings is chosen, by whether the message is multipart
                ' and whether a report is wanted.
                If totalParts > 1 Then 'number of iterations:
                    If requestReport = False Then
                        firstOctet = Resources2.StringTable.GetString(27612)
                    ElseIf requestReport = enabled Then
                        firstOctet = Resources2.StringTable.GetString(27604)
                    End If
                Else
                    If requestReport = False Then
                        firstOctet = Resources2.StringTable.GetString(27628)
                    ElseIf requestReport = enabled Then
                        firstOctet = Resources2.StringTable.GetString(27620)
                    End If
                End If


                messageRefField = Resources2.StringTable.GetString(27636)

                ' A prefixed number loses its first character and gets one type code; a plain
                ' number gets the other. Anything else makes the PDU "".
                If IsPrefixedNumber(number) Then

                    number = number.Substring(1, number.Length - 1)
                    numberType = Resources2.StringTable.GetString(27644)

                Else

                    If IsNumber(number) Then

                        numberType = Resources2.StringTable.GetString(27652)
                    Else

                        result = ""
                        Exit Try

                    End If

                End If

                ' The address field is the digit count as two hex digits, then the type, then the
                ' digits pair-swapped. Example: an 11-digit number gives the length "0B".
                address = ToHexPadded(number.Length, 2) & numberType & SwapCharPairs(number)

                protocolId = Resources2.StringTable.GetString(27660)

                'Format
                If flash Then
                    ' The coding byte depends on flash and on bits. For any other bits value the
                    ' field stays empty.
                    Select Case bits
                        Case 7 : dataCoding = Resources2.StringTable.GetString(27668)
                        Case 8 : dataCoding = Resources2.StringTable.GetString(27676)
                        Case 16 : dataCoding = Resources2.StringTable.GetString(27684)
                    End Select
                Else
                    Select Case bits
                        Case 7 : dataCoding = Resources2.StringTable.GetString(27692)
                        Case 8 : dataCoding = Resources2.StringTable.GetString(27700)
                        Case 16 : dataCoding = Resources2.StringTable.GetString(27708)
                    End Select
                End If


                ' The validity value is passed in as given and written as two hex digits.
                validityField = ToHexPadded(validity, 2)

                ' For multipart messages the length covers the header: 6 octets, or 7 septets in
                ' 7-bit coding because the header is followed by one fill bit. Example: a
                ' 152-character 7-bit part gives 159.
                If totalParts > 1 Then

                    If bits = 7 Then
                        ' The padding bits are placed ahead of the first character so that the
                        ' septets start right after the header.
                        padding = Resources2.StringTable.GetString(27716)
                    End If

                    Select Case bits
                        Case 7 : dataLength = ToHexPadded(text.Length + 7, 2)
                        Case 8 : dataLength = ToHexPadded(text.Length + 6, 2)
                        Case 16 : dataLength = ToHexPadded(text.Length * 2 + 6, 2)
                    End Select

                    ' The header is a fixed table prefix followed by reference, totalParts and
                    ' partNumber, each as two hex digits. It comes before the encoded text.
                    userData = Resources2.StringTable.GetString(27722) & ToHexPadded(reference, 2) & ToHexPadded(totalParts, 2) & ToHexPadded(partNumber, 2) & EncodeUserData(text, bits, padding)

                Else

                    Select Case bits
                        ' For a single frame the length counts characters in 7- and 8-bit coding
                        ' and octets (two per character) in 16-bit coding.
                        Case 7, 8 : dataLength = ToHexPadded(text.Length, 2)
                        Case 16 : dataLength = ToHexPadded(text.Length * 2, 2)
                    End Select

                    userData = EncodeUserData(text, bits, padding)

                End If

                ' Fields are joined in the order the modem expects: service centre, first octet,
                ' reference field, address, protocol id, coding, validity, length, user data.
                result = smscPart & firstOctet & messageRefField & address & protocolId & dataCoding & validityField & dataLength & userData

            Catch ex As Exception

                ' Since result is only assigned at the end, any exception leaves it "", and
                ' SendMessage treats that as 4010.
                Logger.WriteTimestampedLine(Resources2.StringTable.GetString(27738) & ex.Message, DateTime.Now)

            End Try


            Return result

        End Function

        ''' <summary>
        ''' Turns text into hex user data. Each character's code is written as a bits-wide binary
        ''' string and prepended, so the first character ends up at the right-hand end. The string
        ''' is then filled on the left to a whole number of groups and read in groups from the
        ''' right, each group becoming hex digits through DecodeBitGroups. For 7-bit coding this
        ''' yields the septet packing used in SMS PDUs.
        ''' </summary>
        Friend Function EncodeUserData(ByVal text As String, ByVal bits As Integer, ByVal padding As String) As String

            Dim groupCount As Integer
            Dim i As Integer
            Dim bitString As String = ""
            Dim character As String = ""
            Dim groupSize As Integer
            Dim encoded As String = ""
            Dim remainder As Integer
            Dim result As String = ""


            Try

                ' For any coding other than 7, 8 or 16 the result is "", so the PDU carries no
                ' user data.
                If bits <> 7 AndAlso bits <> 8 AndAlso bits <> 16 Then
                    result = ""
                    Exit Try
                End If

                ' Starting from the padding puts the padding bits at the low end, below the first
                ' character's bits.
                bitString = padding

                encoded = ""

                For i = 1 To text.Length

                    character = text.Substring(i - 1, 1)
                    bitString = IntToBitString(AscW(character), bits) & bitString

                Next

                Select Case bits
                    Case 7, 8
                        groupSize = 8
                    Case 16
                        groupSize = 16
                End Select

                ' Example: two 7-bit characters give 14 bits. 14 Mod 8 leaves 6, so two fill
                ' entries are added at the front to reach 16 bits.
                remainder = bitString.Length Mod groupSize

                If remainder > 0 Then
                    For i = 1 To groupSize - remainder
                        bitString = Resources2.StringTable.GetString(27778) & bitString
                    Next
                End If

                ' Integer division. It is exact here because of the filling just done.
                groupCount = bitString.Length \ groupSize

                For i = 1 To groupCount
                    ' Groups are read from the right end inwards, so i = 1 takes the lowest bits,
                    ' the first character's. 8-bit groups give 2 hex digits and 16-bit groups give
                    ' 4.
                    encoded = encoded & DecodeBitGroups(Mid(bitString, bitString.Length + 1 - groupSize * i, groupSize), CInt(groupSize / 4))
                Next

                result = encoded

            Catch ex As Exception
                ' On an exception the error is logged and "" is returned, since result is assigned
                ' only after the loop completes.
                Logger.WriteTimestampedLine(Resources2.StringTable.GetString(27784) & ex.Message, DateTime.Now)
            End Try

            Return result

        End Function

    End Class
End Namespace
