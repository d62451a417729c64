' Parses one modem reply made of a header line with the storage index and a hex PDU line, and
' turns it into either a queued incoming text or a delivery report. The PDU string is consumed
' from the left: each field is read with Left or Mid and then removed with Right, so every step
' relies on the steps before it having removed exactly their own characters. Incoming texts go to
' SimStore.AddQueuedMessage with the sender, decoded text, sent time, zone offset, service centre
' number and concatenation fields. Status reports are added to _responseBuffer.DecodedReports, and
' a pool thread wait on DeliveryReportsFinished is registered so that ProcessDeliveryReports runs
' later. Exceptions are logged and give a False result.
Imports System.Threading
Imports Resources2

Namespace SerialDevice

    Partial Friend Class SerialModem
        Implements IDisposable

        ''' <summary>
        ''' Returns True when a text or report was stored, or when the message type matches neither
        ''' branch. Returns False for a bad index, a PDU line shorter than two characters, an
        ''' unsupported coding, header or status, or any exception. logUnsupported only controls
        ''' some of the log lines.
        ''' </summary>
        Friend Function ProcessIncomingMessage(ByVal response As String, ByVal logUnsupported As Boolean) As Boolean
            Dim dataCoding As Integer
            Dim textLength As Integer
            Dim pdu As String = ""
            Dim smscType As String = ""
            Dim smscNumber As String = ""
            Dim firstOctet As String = ""
            Dim firstOctetBits As String = ""
            Dim udhiFlag As String = ""
            Dim messageType As String = ""
            Dim messageIndex As Integer
            Dim smscLength As Integer
            Dim addressLength As Integer
            Dim addressLengthCopy As Integer
            Dim addressType As String = ""
            Dim address As String = ""
            Dim protocolId As String = ""
            Dim dcsHex As String = ""
            Dim dcsBits As String = ""
            Dim dcsGroup As String = ""
            Dim dcsCompression As String = ""
            Dim dcsAlphabet As String = ""
            Dim timestamp As String = ""
            Dim yearText, monthText, dayText, hourText, minuteText, secondText, zoneDigits As String
            Dim sentTime As Date
            Dim zoneMinutes As Long
            Dim zoneText As String = ""
            Dim zoneOffset As Integer
            Dim zoneHours As String = ""
            Dim zoneRest As String = ""
            Dim sentTimeText As String = ""
            Dim userDataLength As Integer
            Dim header As String = ""
            Dim headerId As Long
            Dim headerLength As Long
            Dim reference As Integer
            Dim totalParts As Integer
            Dim partNumber As Integer
            Dim messageText As String = ""
            Dim logResult As String = ""
            Dim statusReportFlag As String = ""
            Dim messageReference As Integer
            Dim centreZoneMinutes As Long
            Dim centreZoneOffset As Integer
            Dim dischargeStamp As String = ""
            Dim dischargeYear, dischargeMonth, dischargeDay, dischargeHour, dischargeMinute, dischargeSecond, dischargeZone As String
            Dim dischargeTime As Date
            Dim dischargeZoneMinutes As Long
            Dim dischargeZoneOffset As Integer
            Dim statusHex As String = ""
            Dim status As Long
            Dim delivered As Boolean = False
            Dim report As garmeLin.NewDeliveryReportEventArgs
            Dim result As Boolean = False

            Try

                ' lines(0) holds the comma separated header and lines(1) the PDU. A reply with no
                ' CRLF has no lines(1), so the check below throws and the Catch returns False.
                Dim lines() As String = response.Split(New String() {vbCrLf}, StringSplitOptions.None)
                Dim fields() As String = lines(0).Split(",".ToCharArray())

                ' The first field must be a whole number, because IsNumeric accepts text such as
                ' "1.5". For example "3,0,,25" gives index 3.
                If IsNumeric(fields(0)) Then
                    If fields(0).Contains(".") Then
                        GoTo label_error1
                    ElseIf fields(0).Contains(",") Then
                        GoTo label_error1
                    End If
                Else
                    GoTo label_error1
                End If

                ' Two characters are needed to read the service centre length octet.
                If lines(1).Length < 2 Then
                    result = False
                    GoTo label_fin
                End If

                messageIndex = CInt(fields(0))
                pdu = lines(1)
                ' The first octet counts the service centre octets, type octet included, and
                ' doubling turns that into hex characters. For example "07" gives 14 characters: 2
                ' for the type and 12 for the digits.
                smscLength = CInt(ParseHex(Left(pdu, 2)) * 2)
                pdu = Right(pdu, (pdu.Length - 2))
                If smscLength > 0 Then
                    smscType = Left(pdu, 2)
                    pdu = Right(pdu, pdu.Length - 2)
                    ' The digits are stored as swapped nibble pairs with an F pad. For example
                    ' "21436587F9" swaps to "123456789F", and the check below turns that into
                    ' "123456789".
                    smscNumber = SwapCharPairs(Left(pdu, smscLength - 2))
                    If String.Compare(Right(smscNumber, 1), "F", True) = 0 Then
                        smscNumber = Left(smscNumber, (smscNumber.Length - 1))
                    End If
                    ' Type 91 marks an international number, so a "+" is added.
                    If String.Compare(smscType, "91", True) = 0 Then
                        smscNumber = "+" & smscNumber
                    End If
                    ' The type octet is already gone, so only the smscLength - 2 digit characters
                    ' are removed here.
                    pdu = Right(pdu, (pdu.Length - smscLength + 2))
                End If

                firstOctet = Left(pdu, 2)
                pdu = Right(pdu, (pdu.Length - 2))

                ' The second char of the first octet's bit string is the user data header flag.
                ' The last two chars choose the branch: "00" is read as an incoming text and "10"
                ' as a status report.
                firstOctetBits = MapToCodes(firstOctet)
                udhiFlag = Mid(firstOctetBits, 2, 1)
                messageType = Mid(firstOctetBits, 7, 2)

                If messageType = "00" Then
                    ' The sender length counts digits, not octets, so it is rounded up to an even
                    ' number of hex characters. For example 11 digits take 12 characters, the last
                    ' one being the F pad.
                    addressLength = CInt(ParseHex(Left(pdu, 2)))
                    If addressLength Mod 2 <> 0 Then
                        addressLength = addressLength + 1
                    End If
                    addressLengthCopy = addressLength
                    pdu = Right(pdu, (pdu.Length - 2))
                    addressType = Left(pdu, 2)
                    pdu = Right(pdu, (pdu.Length - 2))
                    address = Left(pdu, addressLength)
                    ' When the first hex digit of the type octet matches the table entry, the
                    ' address goes to DecodeFrame as a 7 bit frame. Otherwise it is read as
                    ' swapped digits with a trailing pad removed.
                    If Mid(addressType, 1, 1) = StringTable.GetString(27876) Then
                        address = DecodeFrame(address, 7, StringTable.GetString(27882), addressLengthCopy)
                    Else
                        address = SwapCharPairs(address)
                        If String.Compare(Right(address, 1), StringTable.GetString(27888), True) = 0 Then
                            address = Left(address, (address.Length - 1))
                        End If
                    End If
                    If addressType = StringTable.GetString(27894) Then
                        address = StringTable.GetString(27902) & address
                    End If
                    ' Removes exactly the rounded address length, so the protocol id starts at the
                    ' front.
                    pdu = Right(pdu, (pdu.Length - addressLength))
                    protocolId = Left(pdu, 2)
                    pdu = Right(pdu, (pdu.Length - 2))
                    dcsHex = Left(pdu, 2)
                    pdu = Right(pdu, (pdu.Length - 2))
                    ' Only the first six bits of the coding scheme are used: the group, the
                    ' compression pair and the alphabet pair.
                    dcsBits = MapToCodes(dcsHex)
                    dcsGroup = Mid(dcsBits, 1, 2)
                    dcsCompression = Mid(dcsBits, 3, 2)
                    dcsAlphabet = Mid(dcsBits, 5, 2)

                    ' Only two coding layouts are accepted. Any other layout leaves the method
                    ' with result still False and writes no log line.
                    If dcsGroup = StringTable.GetString(27908) OrElse dcsGroup & dcsCompression = StringTable.GetString(27916) Then
                        If dcsGroup = StringTable.GetString(27928) Then
                            If Mid(dcsCompression, 1, 1) = StringTable.GetString(27936) Then
                                result = False
                                GoTo label_fin
                            End If
                            ' The alphabet pair selects 7, 8 or 16 bit decoding, and its fourth
                            ' value is rejected.
                            Select Case dcsAlphabet
                                Case StringTable.GetString(27942)
                                    dataCoding = 7
                                Case StringTable.GetString(27950)
                                    dataCoding = 8
                                Case StringTable.GetString(27958)
                                    dataCoding = 16
                                Case StringTable.GetString(27966)
                                    result = False
                                    GoTo label_fin
                            End Select
                        End If
                        If dcsGroup = StringTable.GetString(27974) Then
                            If Mid(dcsAlphabet, 1, 1) = StringTable.GetString(27982) Then
                                result = False
                                GoTo label_fin
                            End If
                            ' In this group the second alphabet bit alone chooses between 7 and 8
                            ' bit decoding.
                            Select Case Mid(dcsAlphabet, 2, 1)
                                Case StringTable.GetString(27988)
                                    dataCoding = 7
                                Case StringTable.GetString(27994)
                                    dataCoding = 8
                            End Select
                        End If
                    Else
                        GoTo label_fin
                    End If

                    ' dataCoding starts at 0, so this check catches every path where no Case
                    ' matched.
                    If dataCoding <> 7 AndAlso dataCoding <> 8 AndAlso dataCoding <> 16 Then
                        result = False
                        GoTo label_fin
                    End If

                    ' The timestamp takes seven octets. After the pairs are swapped, they read as
                    ' year, month, day, hour, minute, second and zone, two digits each.
                    timestamp = SwapCharPairs(Left(pdu, 14))

                    yearText = Mid(timestamp, 1, 2)
                    monthText = Mid(timestamp, 3, 2)
                    dayText = Mid(timestamp, 5, 2)
                    hourText = Mid(timestamp, 7, 2)
                    minuteText = Mid(timestamp, 9, 2)
                    secondText = Mid(timestamp, 11, 2)
                    zoneDigits = Mid(timestamp, 13, 2)

                    ' The year is prefixed with "20", and the time of day is then added as a
                    ' number of seconds.
                    sentTime = DateSerial(CInt("20" & yearText), CInt(monthText), CInt(dayText))
                    sentTime = DateAdd(DateInterval.Second, CLng(hourText) * (3600) + CLng(minuteText) * (60) + CLng(secondText), sentTime)
                    ' The first bit of the zone octet is its sign. When it is clear, the digits
                    ' count quarter hours. For example "08" gives 120 minutes, so zoneOffset is
                    ' 120 and the zone text is "+02:00". A parse failure gives 0.
                    If Mid(MapToCodes(Mid(timestamp, 13, 2)), 1, 1) = "0" Then
                        Try
                            zoneMinutes = CLng(zoneDigits) * 15
                        Catch ex As Exception
                            zoneMinutes = 0
                        End Try
                        zoneText = "+"
                        zoneOffset = CInt(zoneMinutes)
                    Else
                        Try
                            ' When the sign bit is set, the other seven bits are passed with a
                            ' leading zero to DecodeBitGroups. The result times 15 gives the
                            ' minutes, and the stored offset is negated.
                            zoneMinutes = CLng(DecodeBitGroups("0" & Mid(MapToCodes(zoneDigits), 2, 7), 2)) * 15
                        Catch ex As Exception
                            zoneMinutes = 0
                        End Try
                        zoneText = "-"
                        zoneOffset = 0 - CInt(zoneMinutes)
                    End If

                    ' Hours and minutes are padded to two digits. A zero offset is shown as a bare
                    ' "+".
                    zoneHours = Int(zoneMinutes / (60)).ToString
                    zoneRest = (zoneMinutes Mod (60)).ToString
                    If zoneHours.Length < 2 Then zoneHours = "0" & zoneHours
                    If zoneRest.Length < 2 Then zoneRest = "0" & zoneRest
                    If zoneHours = "00" AndAlso zoneRest = "00" Then
                        zoneText = "+"
                    Else
                        zoneText = zoneText & zoneHours & ":" & zoneRest
                    End If

                    ' The display text is an abbreviated weekday, the day, an abbreviated month
                    ' name from the current culture, a two digit year, the time and the zone text.
                    sentTimeText = WeekdayName(Weekday(sentTime, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) & ", " &
                        dayText & " " & MonthName(CInt(monthText), True) & ", " & yearText & " " & hourText & ":" & minuteText & ":" & secondText & " " & zoneText

                    pdu = Right(pdu, (pdu.Length - 14))

                    ' The user data length counts septets for 7 bit text and octets otherwise.
                    userDataLength = CInt(ParseHex(Left(pdu, 2)))
                    pdu = Right(pdu, (pdu.Length - 2))

                    totalParts = 1
                    partNumber = 1
                    reference = 0
                    If udhiFlag = "1" Then
                        ' A header of 12 hex characters is six octets: header length 05, element
                        ' id, element length, reference, total parts and part number.
                        header = Mid(pdu, 1, 12)

                        If Mid(header, 1, 2) = "05" Then
                            headerId = ParseHex(Mid(header, 3, 2))
                            headerLength = ParseHex(Mid(header, 5, 2))
                            ' Accepted headers are element id 0 with length 3, or ids 192 to 223.
                            ' Any other header logs a line only if logUnsupported is set and
                            ' returns False.
                            If ((headerId = 0) And (headerLength = 3)) Or ((headerId >= 192) And (headerId <= 223)) Then

                                ' Removes the six header octets so that the text starts at the
                                ' front of pdu.
                                pdu = Mid(pdu, 13, pdu.Length - 12)
                                reference = CInt(ParseHex(Mid(header, 7, 2)))
                                totalParts = CInt(ParseHex(Mid(header, 9, 2)))
                                partNumber = CInt(ParseHex(Mid(header, 11, 2)))

                                Select Case dataCoding
                                    Case 7
                                        ' For 7 bit text the 48 header bits fill 7 septets, so a
                                        ' length of 160 leaves 153 characters. For 8 and 16 bit
                                        ' the header takes 6 octets, so 140 leaves 134.
                                        textLength = userDataLength - 7
                                    Case 8, 16
                                        textLength = userDataLength - 6
                                End Select

                            Else
                                If logUnsupported = True Then
                                    Logger.WriteTimestampedLine("Receive DELIVERY REPORT for " & messageIndex.ToString & " , but doesn't support", DateTime.Now)
                                End If
                                GoTo label_fin
                            End If
                        Else
                            If logUnsupported = True Then
                                Logger.WriteTimestampedLine("Receive DELIVERY REPORT for " & messageIndex.ToString & " , but doesn't support", DateTime.Now)
                            End If
                            GoTo label_fin
                        End If
                    Else
                        textLength = userDataLength
                    End If

                    If dataCoding = 16 Then
                        ' Each UCS2 character takes two octets, so 134 octets give 67 characters.
                        textLength = CInt(textLength / 2)
                    End If

                    ' DecodeFrame gets the remaining data, the coding, the header flag and the
                    ' character count. Any surplus output is cut back to textLength.
                    messageText = DecodeFrame(pdu, dataCoding, udhiFlag, textLength)
                    If messageText.Length > textLength Then
                        messageText = Left(messageText, textLength)
                    End If

                    ' Text parts are queued with the storage index, sender, timestamps, zone
                    ' offset, service centre and concatenation fields. A text without a header is
                    ' stored as part 1 of 1 with reference 0.
                    SimStore.AddQueuedMessage(messageIndex, 0, address, messageText, sentTime, sentTimeText, zoneOffset, smscNumber, reference, totalParts, partNumber)
                    result = True
                    GoTo label_fin

                ElseIf messageType = "10" Then

                    ' The third bit of the first octet is checked here. When it is set, the Throw
                    ' goes to the outer Catch, which logs it and returns False.
                    statusReportFlag = Mid(firstOctetBits, 3, 1)
                    If statusReportFlag = "1" Then
                        Throw New Exception()
                    End If

                    ' A status report starts with the message reference octet, and the recipient
                    ' address follows with the same length and pad rules as the sender above.
                    messageReference = CInt(ParseHex(Left(pdu, 2)))
                    pdu = Right(pdu, (pdu.Length - 2))
                    addressLength = CInt(ParseHex(Left(pdu, 2)))
                    If addressLength Mod 2 <> 0 Then
                        addressLength = addressLength + 1
                    End If
                    pdu = Right(pdu, (pdu.Length - 2))
                    addressType = Left(pdu, 2)
                    pdu = Right(pdu, (pdu.Length - 2))
                    address = Left(pdu, addressLength)
                    If Mid(addressType, 1, 1) = StringTable.GetString(27876) Then
                        address = DecodeFrame(address, 7, "+", addressLength)
                    Else
                        address = SwapCharPairs(address)
                        If (UCase(Right(address, 1)) = "F") Then
                            address = Left(address, (address.Length - 1))
                        End If
                    End If

                    If addressType = "91" Then
                        address = "+" & address
                    End If
                    pdu = Right(pdu, (pdu.Length - addressLength))

                    ' The first timestamp is the service centre time, stored in sentTime with
                    ' centreZoneOffset. The second, read below, is the discharge time.
                    timestamp = SwapCharPairs(Left(pdu, 14))

                    yearText = Mid(timestamp, 1, 2)
                    monthText = Mid(timestamp, 3, 2)
                    dayText = Mid(timestamp, 5, 2)
                    hourText = Mid(timestamp, 7, 2)
                    minuteText = Mid(timestamp, 9, 2)
                    secondText = Mid(timestamp, 11, 2)
                    zoneDigits = Mid(timestamp, 13, 2)

                    sentTime = DateSerial(CInt("20" & yearText), CInt(monthText), CInt(dayText))
                    sentTime = DateAdd("S", CLng(hourText) * (3600) + CLng(minuteText) * (60) + CLng(secondText), sentTime)
                    ' The sign handling is the same as in the text branch, but no display text is
                    ' built.
                    If Mid(MapToCodes(zoneDigits), 1, 1) = "0" Then
                        Try
                            centreZoneMinutes = CLng(zoneDigits) * 15
                        Catch ex As Exception
                            centreZoneMinutes = 0
                        End Try
                        centreZoneOffset = CInt(centreZoneMinutes)
                    Else
                        Try
                            centreZoneMinutes = CLng(DecodeBitGroups("0" & Mid(MapToCodes(zoneDigits), 2, 7), 2)) * 15
                        Catch ex As Exception
                            centreZoneMinutes = 0
                        End Try
                        centreZoneOffset = 0 - CInt(centreZoneMinutes)
                    End If

                    pdu = Right(pdu, (pdu.Length - 14))

                    dischargeStamp = SwapCharPairs(Left(pdu, 14))

                    dischargeYear = Mid(dischargeStamp, 1, 2)
                    dischargeMonth = Mid(dischargeStamp, 3, 2)
                    dischargeDay = Mid(dischargeStamp, 5, 2)
                    dischargeHour = Mid(dischargeStamp, 7, 2)
                    dischargeMinute = Mid(dischargeStamp, 9, 2)
                    dischargeSecond = Mid(dischargeStamp, 11, 2)
                    dischargeZone = Mid(dischargeStamp, 13, 2)

                    dischargeTime = DateSerial(CInt("20" & dischargeYear), CInt(dischargeMonth), CInt(dischargeDay))
                    dischargeTime = DateAdd("S", CLng(dischargeHour) * (3600) + CLng(dischargeMinute) * (60) + CLng(dischargeSecond), dischargeTime)

                    ' The discharge zone uses the same sign bit and quarter hour rules as the
                    ' other two timestamps.
                    If Mid(MapToCodes(dischargeZone), 1, 1) = "0" Then
                        Try
                            dischargeZoneMinutes = CLng(dischargeZone) * 15
                        Catch ex As Exception
                            dischargeZoneMinutes = 0
                        End Try
                        dischargeZoneOffset = CInt(dischargeZoneMinutes)
                    Else
                        Try
                            dischargeZoneMinutes = CLng(DecodeBitGroups("0" & Mid(MapToCodes(dischargeZone), 2, 7), 2)) * 15
                        Catch ex As Exception
                            dischargeZoneMinutes = 0
                        End Try
                        dischargeZoneOffset = 0 - CInt(dischargeZoneMinutes)
                    End If

                    pdu = Right(pdu, (pdu.Length - 14))

                    ' Two hex characters limit the status to the range 0 to 255.
                    statusHex = Left(pdu, 2)
                    status = ParseHex(statusHex)

                    ' Status values 0x03 to 0x3F and 0x80 to 0xFF are logged even when
                    ' logUnsupported is False, and they return False. The final errors 0x40 to
                    ' 0x7F are kept as a not delivered report.
                    If status >= &H3 AndAlso status <= &H3F OrElse status >= &H80 AndAlso status <= &HFF Then
                        Logger.WriteTimestampedLine("Receive DELIVERY REPORT for " & messageIndex.ToString & " , but doesn't support", DateTime.Now)
                        result = False
                        GoTo label_fin
                    End If

                    ' After the filter above, only 0 to 2 (delivered) and 0x40 to 0x7F (not
                    ' delivered) reach this point.
                    If status >= 0 AndAlso status <= 2 Then
                        delivered = True
                    Else
                        delivered = False
                    End If

                    ' The report carries the reference, recipient, outcome, discharge time and
                    ' offset, and the centre time and offset. It is stored under the index text.
                    report = New garmeLin.NewDeliveryReportEventArgs(messageReference, address, delivered, dischargeTime, dischargeZoneOffset, sentTime, centreZoneOffset)
                    _responseBuffer.DecodedReports.Add(report, messageIndex.ToString, Nothing, Nothing)
                    Logger.WriteTimestampedLine("Receive DELIVERY REPORT(MMSC) for " & messageIndex.ToString & " , TODO FUNCTION must implementation", DateTime.Now)
                    ' Each report adds its own single use wait on DeliveryReportsFinished with no timeout.
                    ' ProcessDeliveryReports runs on a pool thread once the event is set.
                    ThreadPool.RegisterWaitForSingleObject(DeliveryReportsFinished, AddressOf ProcessDeliveryReports, Nothing, -1, True)

                    result = True
                    GoTo label_fin
                Else
                    ' Other message types are logged only on request, and they return True, so the
                    ' caller treats them as handled.
                    If logUnsupported = True Then
                        Logger.WriteTimestampedLine("Receive DELIVERY REPORT for " & messageIndex.ToString & " , but doesn't support", DateTime.Now)
                    End If

                    result = True
                    GoTo label_fin
                End If
' Only the index check jumps here.
label_error1:
                result = False
' Every other exit jumps here with result already set and falls through to the Return.
label_fin:
            Catch ex As Exception
                ' This also catches malformed PDUs: Right with a negative length, and CInt or
                ' DateSerial on bad digits, all throw and end up here.
                Logger.WriteTimestampedLine("ERROR ReceiveCnmiDeliverProcess: " & ex.Message, DateTime.Now)
                result = False

            End Try
            ' result is False unless a branch set it to True.
            Return result

        End Function

    End Class

End Namespace
