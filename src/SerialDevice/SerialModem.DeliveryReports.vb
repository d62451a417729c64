' Drains the modem's queued raw delivery-report responses and turns each one into a
' NewDeliveryReportEventArgs that is raised on the thread pool. ProcessDeliveryReportPdus has the
' (Object, Boolean) signature of a wait callback. It loops while
' _responseBuffer.DeliveryReportPdus holds entries, and pauses first on a fresh WaitState when
' _isWaiting is set. Each report is taken under _queueLock, then cleaned, split and walked as text
' in two-character fields: an optional service-centre address, the first octet, the message
' reference, the recipient address, two timestamps with zone offsets, and a status octet. The end
' of each drain pass is published through DeliveryReportPdusFinished.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Resources2

Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable

#Region "Delivery Report processing"

    ''' <summary>
    ''' Takes queued delivery reports one at a time. Each is removed under _queueLock and parsed
    ''' outside it. The outer Finally sets DeliveryReportPdusFinished on every exit path, including each Exit Sub.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Private Sub ProcessDeliveryReportPdus(ByVal e As Object, ByVal timedOut As Boolean)
        ' When entry 88 is unavailable nothing runs, and DeliveryReportPdusFinished is not set.
        If StringTable.GetFlag(88) Then

            ' All parse state is declared once and reused across loop passes. Every field that
            ' feeds the event args is reassigned on each parse that reaches the event.
            Dim firstOctetBits As String
            Dim delivered As Boolean
            ' These are the characters from table entry 46004 that are trimmed from both ends of
            ' each raw report before parsing.
            Dim chars() As Char = StringTable.GetString(46004).ToCharArray()

            Dim dischargeTime As DateTime
            Dim submitTime As DateTime
            Dim reportArgs As garmeLin.NewDeliveryReportEventArgs
            Dim waitState As WaitState
            Dim pdu As String = ""
            Dim smscLength As Int32 = 0
            Dim parts() As String
            Dim smscType As String = ""
            Dim smscNumber As String = ""
            Dim firstOctet As String = ""
            firstOctetBits = ""
            Dim headerBit As String = ""
            Dim messageTypeBits As String = ""
            Dim statusQualifier As String = ""
            Dim messageRef As Int32 = 0
            Dim addressLength As Int32 = 0
            Dim addressType As String = ""
            Dim sender As String = ""
            Dim submitStamp As String = ""
            Dim submitYear As String = ""
            Dim submitMonth As String = ""
            Dim submitDay As String = ""
            Dim submitHour As String = ""
            Dim submitMinute As String = ""
            Dim submitSecond As String = ""
            Dim submitZone As String = ""
            ' Nothing on a DateTime gives DateTime.MinValue, which stays the value until a
            ' timestamp is parsed.
            dischargeTime = Nothing
            Dim dischargeStamp As String = ""
            submitTime = Nothing
            Dim dischargeDay As String = ""
            Dim dischargeMonth As String = ""
            Dim dischargeYear As String = ""
            Dim dischargeHour As String = ""
            Dim dischargeMinute As String = ""
            Dim dischargeSecond As String = ""
            Dim dischargeZone As String = ""
            Dim statusOctet As String = ""
            delivered = False
            Dim rawReport As String = ""
            Dim submitZoneMinutes As Long = 0
            Dim submitZoneOffset As Int32 = 0
            Dim dischargeZoneMinutes As Long = 0
            Dim dischargeZoneOffset As Int32 = 0

            Try
                'process delivery report
                While _responseBuffer.DeliveryReportPdus.Count > 0
                    ' While _isWaiting is set the drain pauses. RegisterWaitForSingleObject runs
                    ' RunCommand once (executeOnlyOnce True) with this WaitState when
                    ' ResponseSignal fires, with no timeout (-1). This thread blocks on
                    ' waitState.Signal until it is set.
                    If _isWaiting Then
                        waitState = New WaitState()
                        ThreadPool.RegisterWaitForSingleObject(ResponseSignal, _
AddressOf RunCommand, waitState, -1, True)
                        waitState.Signal.WaitOne()
                        If Not waitState Is Nothing Then
                            waitState = Nothing
                        End If
                    End If
                    ' If _queueLock cannot be taken within _lockTimeout, error 9011 is reported
                    ' and the whole pass ends, leaving the remaining reports in the queue.
                    If Monitor.TryEnter(_queueLock, _lockTimeout) Then
                        Try
                            ' The count is re-checked under the lock because the While test ran
                            ' without it. An Exit Sub here still releases the lock through the
                            ' inner Finally.
                            If _responseBuffer.DeliveryReportPdus.Count <= 0 Then Exit Sub
                            ' Entry 1 is read and then removed, so each pass consumes exactly one
                            ' entry of DeliveryReportPdus.
                            rawReport = _responseBuffer.DeliveryReportPdus(1).ToString()
                            _responseBuffer.DeliveryReportPdus.Remove(1)
                        Catch
                        Finally
                            Monitor.Exit(_queueLock)
                        End Try
                    Else
                        ReportError(9011, StringTable.GetString(46012), _
StringTable.GetString(46130), DateTime.Now)
                        ReportPendingError()
                        Exit Sub
                    End If
                    ' The raw text is logged before parsing, so a report that later fails still
                    ' leaves a trace.
                    Logger.WriteTimestampedLine(StringTable.GetString(46148) & rawReport, _
System.DateTime.Now)
                    'delivery report processing
                    Try

                        ' Cleaning runs in this order: trim the table characters from both ends,
                        ' upper-case, trim whitespace, remove every occurrence of table string
                        ' 46176, then trim again.
                        rawReport = _
rawReport.Trim(chars).ToUpper().Trim().Replace( _
StringTable.GetString(46176), "").Trim()
                        ' A report without the table-46190 marker is rejected. The exception is
                        ' caught below and logged, and because the report was already dequeued, it
                        ' is dropped.
                        If rawReport.Contains(StringTable.GetString(46190)) = _
False Then
                            Throw New Exception(StringTable.GetString(46198))
                        End If

                        ' The PDU text is the second piece of the split. Pieces after the second
                        ' are ignored, and fewer than two pieces are rejected at the next step.
                        parts = rawReport.Split(New String() { _
StringTable.GetString(46300)}, StringSplitOptions.None)

                        If parts.GetUpperBound(0) < 1 Then _
Throw New Exception(StringTable.GetString(46308))
                        ' The first two characters give the service-centre length in octets,
                        ' doubled into characters. If ParseHex returns 7, smscLength is 14: two
                        ' characters of type and twelve of number.
                        pdu = parts(1).ToUpper()
                        'SMSC length
                        smscLength = CInt(ParseHex( _
Left(pdu, 2)) * 2)

                        pdu = Right(pdu, pdu.Length - 2)

                        ' A zero length means no service-centre address follows, so the first
                        ' octet comes next.
                        If smscLength > 0 Then
                            smscType = Left(pdu, 2)
                            pdu = Right(pdu, pdu.Length - 2)

                            ' For smscLength 14 this takes the twelve number characters. A final
                            ' table-46442 character of the result is then dropped, compared
                            ' case-insensitively.
                            smscNumber = SwapCharPairs(Left(pdu, _
smscLength - 2))

                            'remove trailing filler character
                            If String.Compare(Right(smscNumber, 1), _
StringTable.GetString(46442), True) = 0 Then
                                smscNumber = Left(smscNumber, smscNumber.Length - 1)
                            End If

                            ' The table-46456 prefix is added only when the type matches table
                            ' 46448, compared case-insensitively.
                            If String.Compare(smscType, StringTable.GetString(46448), _
True) = 0 Then
                                smscNumber = StringTable.GetString(46456) & smscNumber
                            End If

                            ' Removes smscLength - 2 characters, because the type octet was
                            ' already removed at the step above.
                            pdu = Right(pdu, pdu.Length - smscLength + 2)
                        End If

                        ' The first octet goes through MapToCodes. Characters 2, 3 and 7–8 of the
                        ' result supply headerBit, statusQualifier and messageTypeBits.
                        firstOctet = Left(pdu, 2)
                        pdu = Right(pdu, pdu.Length - 2)

                        firstOctetBits = MapToCodes(firstOctet)
                        headerBit = Mid(firstOctetBits, 2, 1)

                        messageTypeBits = Mid(firstOctetBits, 7, 2)
                        ' If the type characters do not match, the PDU is re-read from parts(1) as
                        ' if it had no service-centre prefix, starting straight at the first
                        ' octet. If they still do not match table 46470, the report is rejected.
                        If messageTypeBits <> StringTable.GetString(46462) Then
                            pdu = parts(1).ToUpper()
                            firstOctet = Left(pdu, 2)
                            pdu = Right(pdu, pdu.Length - 2)

                            firstOctetBits = MapToCodes(firstOctet)
                            headerBit = Mid(firstOctetBits, 2, 1)

                            messageTypeBits = Mid(firstOctetBits, 7, 2)
                            If messageTypeBits <> StringTable.GetString(46470) Then
                                Throw New Exception(StringTable.GetString(46478))
                            End If
                        End If

                        statusQualifier = Mid(firstOctetBits, 3, 1)


                        ' A qualifier equal to table 46560 triggers the same no-prefix re-read.
                        ' That re-read must then yield the expected type and a qualifier other
                        ' than table 46656.
                        If statusQualifier = StringTable.GetString(46560) Then
                            pdu = parts(1).ToUpper()
                            firstOctet = Left(pdu, 2)
                            pdu = Right(pdu, pdu.Length - 2)

                            firstOctetBits = MapToCodes(firstOctet)
                            headerBit = Mid(firstOctetBits, 2, 1)

                            messageTypeBits = Mid(firstOctetBits, 7, 2)
                            If messageTypeBits <> StringTable.GetString(46566) Then
                                Throw New Exception(StringTable.GetString(46574))
                            End If

                            statusQualifier = Mid(firstOctetBits, 3, 1)

                            If statusQualifier = StringTable.GetString(46656) Then
                                Throw New Exception(StringTable.GetString(46662))
                            End If
                        End If
                        ' Reports whose qualifier equals table 46740 are rejected, whichever
                        ' reading produced that qualifier.
                        If statusQualifier = StringTable.GetString(46740) Then
                            Throw New Exception(StringTable.GetString(46746))
                        End If
                        'message ref
                        messageRef = CInt(ParseHex(Left(pdu, 2)))
                        ' The message reference takes one two-character field, which is removed
                        ' here.
                        pdu = Right(pdu, pdu.Length - 2)

                        'address length
                        addressLength = CInt(ParseHex( _
Left(pdu, 2)))
                        ' The length counts digits, and the digits are stored in pairs. An odd
                        ' count such as 11 is therefore raised to 12 characters, the last one
                        ' being filler.
                        If addressLength Mod 2 <> 0 Then
                            ' increment by 1 in case of destination address is odd in "length"
                            addressLength = addressLength + 1
                        End If
                        pdu = Right(pdu, pdu.Length - 2)
                        ' addressType is the two characters after the length; it chooses the
                        ' decoding and the prefix below.
                        addressType = Left(pdu, 2)
                        pdu = Right(pdu, pdu.Length - 2)

                        'sender = destination
                        sender = Left(pdu, addressLength)
                        ' For the table-46824 type, the address characters go to DecodeFrame with
                        ' 7 and addressLength. Other types go through SwapCharPairs and lose a
                        ' trailing table-46838 character.
                        If addressType = StringTable.GetString(46824) Then
                            sender = DecodeFrame(sender, 7, _
StringTable.GetString(46832), addressLength)
                        Else
                            sender = SwapCharPairs(sender)
                            'remove trailing filler digit
                            If UCase(Right(sender, 1)) = StringTable.GetString(46838) _
Then
                                sender = Left(sender, sender.Length - 1)
                            End If

                        End If

                        ' The table-46852 prefix is added only for the table-46844 type, after
                        ' decoding.
                        If addressType = StringTable.GetString(46844) _
Then
                            sender = StringTable.GetString(46852) & sender
                        End If

                        ' addressLength characters are removed whichever decoding was used, so the
                        ' rounded-up length leaves the cursor at the first timestamp.
                        pdu = Right(pdu, pdu.Length - addressLength)

                        'Submited
                        submitStamp = SwapCharPairs(Left(pdu, 14))
                        ' After SwapCharPairs, the 14-character stamp is read as seven
                        ' two-character fields in the order year, month, day, hour, minute,
                        ' second, zone.
                        submitYear = Mid(submitStamp, 1, 2)
                        submitMonth = Mid(submitStamp, 3, 2)
                        submitDay = Mid(submitStamp, 5, 2)
                        submitHour = Mid(submitStamp, 7, 2)
                        submitMinute = Mid(submitStamp, 9, 2)
                        submitSecond = Mid(submitStamp, 11, 2)
                        submitZone = Mid(submitStamp, 13, 2)


                        ' now get DateTime
                        ' dd/MM/yyyy:HH:mm:ss
                        submitTime = DateSerial(StringTable.GetString(46858) & submitYear, _
submitMonth, submitDay)
                        ' The date comes from DateSerial with the table-46858 text placed before
                        ' the two-digit year. The time of day is added as one count with the
                        ' table-46866 interval: 13:05:09 gives 13*3600 + 5*60 + 9 = 47109.
                        submitTime = DateAdd( _
StringTable.GetString(46866), CLng(submitHour) * 3600 + CLng(submitMinute) * 60 + CLng( _
submitSecond), submitTime)

                        '-- Calculate Submited offset (local time zone - gmt)
                        ' calulate timezone offset
                        If Mid(MapToCodes(submitZone), 1, 1) = _
StringTable.GetString(46872) Then
                            ' The branch is chosen by the first character of
                            ' MapToCodes(submitZone). On this branch the two zone characters are
                            ' read as quarter hours and kept positive: "08" gives 8*15 = 120.
                            Try
                                submitZoneMinutes = CLng(submitZone) * 15
                            Catch ex As Exception
                                ' A zone that cannot be converted yields an offset of 0 instead of
                                ' failing the report.
                                submitZoneMinutes = 0
                            End Try
                            submitZoneOffset = CInt(submitZoneMinutes)
                        Else
                            Try
                                ' On this branch the table-46878 text plus characters 2–8 of
                                ' MapToCodes go through DecodeBitGroups. The quarter-hour count
                                ' times 15 is stored negated, so a count of 8 gives -120.
                                submitZoneMinutes = CLng(DecodeBitGroups(StringTable.GetString( _
46878) & Mid(MapToCodes(submitZone), 2, 7), 2)) * 15
                            Catch ex As Exception
                                submitZoneMinutes = 0
                            End Try
                            submitZoneOffset = -CInt(submitZoneMinutes)
                        End If

                        ' discard timestamp
                        pdu = Right(pdu, pdu.Length - 14)

                        'TimeStamp
                        dischargeStamp = SwapCharPairs(Left(pdu, 14))
                        ' The next 14 characters are split the same way as the submit stamp.
                        dischargeYear = Mid(dischargeStamp, 1, 2)
                        dischargeMonth = Mid(dischargeStamp, 3, 2)
                        dischargeDay = Mid(dischargeStamp, 5, 2)
                        dischargeHour = Mid(dischargeStamp, 7, 2)
                        dischargeMinute = Mid(dischargeStamp, 9, 2)
                        dischargeSecond = Mid(dischargeStamp, 11, 2)
                        dischargeZone = Mid(dischargeStamp, 13, 2)
                        ' now get DateTime
                        ' dd/MM/yyyy:HH:mm:ss
                        dischargeTime = _
DateSerial(StringTable.GetString(46884) & dischargeYear, dischargeMonth, dischargeDay)
                        ' The time is built as for the submit stamp, using tables 46884 and 46892.
                        dischargeTime = DateAdd( _
StringTable.GetString(46892), CLng(dischargeHour) * 3600 + CLng(dischargeMinute) * 60 + CLng( _
dischargeSecond), dischargeTime)


                        '-- Calculate offset (local time zone - gmt)
                        ' calulate timezone offset
                        If Mid(MapToCodes(dischargeZone), 1, 1) = _
StringTable.GetString(46898) Then
                            ' The same sign rule applies as for the submit zone: this branch keeps
                            ' quarter hours times 15 positive, and a conversion failure gives 0.
                            Try
                                dischargeZoneMinutes = CLng(dischargeZone) * 15
                            Catch ex As Exception
                                dischargeZoneMinutes = 0
                            End Try
                            dischargeZoneOffset = CInt(dischargeZoneMinutes)
                        Else
                            Try
                                ' This is the negated branch, using the table-46904 prefix.
                                dischargeZoneMinutes = CLng(DecodeBitGroups(StringTable.GetString( _
46904) & Mid(MapToCodes(dischargeZone), 2, 7), 2)) * 15
                            Catch ex As Exception
                                dischargeZoneMinutes = 0
                            End Try
                            dischargeZoneOffset = -CInt(dischargeZoneMinutes)
                        End If

                        ' discard timestamp
                        pdu = Right(pdu, pdu.Length - 14)

                        ' The status is the two characters right after the second timestamp;
                        ' anything after them is ignored.
                        statusOctet = Left(pdu, 2)

                        Dim status As Long
                        status = ParseHex(statusOctet)

                        '--------Short Messages Status Description--------
                        ' 0 Short message received by SME
                        ' 1 forwarded, but status unknown
                        ' 2 replaced
                        ' 32 - 63 Temporary error, SC still trying to transfer SM
                        ' 64 - 95 Permanent Error, SC is not making any more transfer attempts
                        ' 96 - 127 Temporary error, SC is not making any more transfer attempts
                        '-----------------------------------------------------

                        ' A report that is not final yet, or reserved, is skipped and the next one
                        ' is taken.
                        If status >= &H3 AndAlso status <= &H3F Then Continue While
                        ' Statuses 128–255 are skipped the same way, so only 0–2 and 64–127
                        ' produce an event.
                        If status >= &H80 AndAlso status <= &HFF Then Continue While

                        ' set status
                        If status >= &H0 AndAlso status <= &H2 Then
                            ' Statuses 0, 1 and 2 count as delivered. Statuses 64–127 reach the
                            ' Else branch and are reported as not delivered.
                            delivered = True
                        Else
                            delivered = False
                        End If

                        ' create event args to return to UI layer
                        reportArgs = New garmeLin.NewDeliveryReportEventArgs(messageRef, sender, delivered, dischargeTime, dischargeZoneOffset, submitTime, submitZoneOffset)

                        ' The event is raised on the thread pool, so this loop does not wait for
                        ' handlers. Reports queued back to back may reach handlers in either
                        ' order.
                        ThreadPool.QueueUserWorkItem(New WaitCallback( _
AddressOf RaiseDeliveryReport), reportArgs)

                    Catch ex As Exception
                        ' Any failure while parsing this report lands here. Only the message is
                        ' logged, and the loop continues with the next queued report.
                        Logger.WriteTimestampedLine(StringTable.GetString(46910) & ex.Message, _
System.DateTime.Now)
                    End Try
                End While

            Catch ex As Exception
            Finally
                DeliveryReportPdusFinished.Set()
            End Try

        End If
    End Sub
#End Region
End Class
End Namespace
