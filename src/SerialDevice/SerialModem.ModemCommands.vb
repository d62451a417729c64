Imports System.Threading
Imports Resources2

Namespace SerialDevice
    Partial Friend Class SerialModem
        Implements IDisposable

#Region "AT exchanges"
        ' Sends an AT command; True when the modem answers OK
        Private Function SendOk(ByVal command As String) As Boolean
            Return SendCommand(command & vbCr).ToUpper.Contains("OK")
        End Function

        ' Answer to an AT query without its "+XXX:" prefix and final OK, or only its first quoted
        ' field; "" when the modem does not answer OK
        Private Function QueryValue(ByVal command As String, Optional ByVal quoted As Boolean = False) As String
            Dim reply As String = SendCommand(command & vbCr)
            Dim okAt As Integer = reply.ToUpper.LastIndexOf("OK")
            If okAt < 0 Then Return ""
            reply = reply.Substring(0, okAt).Trim
            If reply.StartsWith("+") Then reply = reply.Substring(reply.IndexOf(":") + 1).Trim
            If quoted Then reply = If(reply.Split(""""c).Length > 2, reply.Split(""""c)(1), "")
            Return reply
        End Function

        ' Writes text and collects the upper-cased reply until it holds marker or ERROR, or
        ' ResponseTimeoutMs has passed
        Private Function AwaitReply(ByVal text As String, ByVal marker As String) As String
            Dim reply As String = ""
            Dim sentAt As Date = Date.UtcNow
            Try
                IsBusy = True
                DrainPendingText()
                objComm.Write(text)
                Do While Not reply.Contains(marker) AndAlso Not reply.Contains("ERROR") AndAlso (Date.UtcNow - sentAt).TotalMilliseconds < ResponseTimeoutMs
                    Thread.Sleep(CInt(PollIntervalMs / 2))
                    reply &= DrainPendingText().ToUpper
                    Application.DoEvents()
                Loop
            Catch ex As Exception
                Logger.WriteTimestampedLine("AwaitReply: " & ex.Message, Date.Now)
            Finally
                IsBusy = False
                _lastSendTime = Date.UtcNow
            End Try
            Return reply
        End Function
#End Region

#Region "Connect steps run by OpenPort"
        ' First command after opening: ModemInitString when set, else AT
        Friend Function InitializeModem() As Boolean
            Return SendOk(If(_modemInitString.Length > 0, _modemInitString, "AT"))
        End Function

        ' SIM state from AT+CPIN? (READY, SIM PIN, ...); not asked when DisableCheckPIN is set
        Friend Function ReadPinState() As String
            If _disableCheckPin Then Return ""
            Return QueryValue("AT+CPIN?")
        End Function

        ' Enters the PIN, then waits DelayAfterPIN before the SIM state is read again
        Friend Sub EnterPin()
            If Not SendOk("AT+CPIN=""" & _pin & """") Then ReportError(1048, "SIM PIN not accepted", "EnterPin", Date.Now)
            Thread.Sleep(PostOpenDelayMs)
        End Sub

        ' The SIM must be READY unless DisableCheckPIN is set; OpenPort reports _errorCode/StatusDetail
        Friend Function CheckSimReady() As Boolean
            Dim state As String = ReadPinState()
            If _disableCheckPin OrElse state.ToUpper = "READY" Then Return True
            _errorCode = 1047
            StatusDetail = "SIM not ready: " & state
            Return False
        End Function

        Friend Function QueryModemInfo() As Boolean
            If ReadManufacturer().Length > 0 AndAlso ReadModel().Length > 0 Then Return True
            ReportError(1052, "Modem did not identify itself", "QueryModemInfo", Date.Now)
            Return False
        End Function

        ' Activation: the modem's phone functions are switched on. With the port closed (the web
        ' calls, or a send before the port opens) there is no modem yet; OpenPort activates it.
        Friend Function EnsureReady() As Boolean
            IsActivated = Not objComm.IsOpen OrElse SendOk("AT+CFUN=1")
            ActivationKey = IsActivated.ToString
            If Not IsActivated Then DefaultErrorCode = 1049 : DefaultErrorMessage = "Modem could not be activated"
            Return IsActivated
        End Function

        ' PDU mode for sending; once accepted the port is authorised for use
        Friend Function ApplySettings() As Boolean
            IsAuthorized = SendOk("AT+CMGF=0")
            If Not IsAuthorized Then ReportError(1053, "PDU mode not accepted", "ApplySettings", Date.Now)
            Return IsAuthorized
        End Function

        ' Verifies the applied message format
        Friend Function TryVerify() As Boolean
            HasMatch = QueryValue("AT+CMGF?") = "0"
            Return HasMatch
        End Function

        ' SendMessage paces its first part from LastActivity
        Friend Sub StartMonitoring()
            LastActivity = Date.UtcNow
            Logger.WriteTimestampedLine("Monitoring " & objComm.PortName, Date.Now)
        End Sub
#End Region

#Region "Storage and reading"
        ' Selects the message storage the reads use
        Friend Function SelectStorage(ByVal storage As String) As Boolean
            _storageSelected = SendOk("AT+CPMS=""" & storage & """")
            If Not _storageSelected Then ReportError(5003, "Message storage not selected: " & storage, "SelectStorage", Date.Now)
            Return _storageSelected
        End Function

        ' Set by Inbox.Concatenate before a read: False keeps each part as its own message
        Friend InboxConcatenate As Boolean = True

        ''' <summary>
        ''' Moves the records ExecuteCommand gathered into whole messages, parts joined in sequence,
        ''' keyed 1..n as SMS.inbox reads them.
        ''' </summary>
        Friend Sub AssembleInboxMessages()
            Dim text As String
            Try
                For Each first As MessageRecords.MessageRecord In _readMessageParts
                    If first.SequenceNumber > 1 AndAlso InboxConcatenate Then Continue For
                    text = first.Text
                    Dim slots As New List(Of Integer) From {first.Index}
                    For seq As Integer = 2 To If(InboxConcatenate, first.TotalParts, 1)
                        Dim found As Boolean = False
                        For Each part As MessageRecords.MessageRecord In _readMessageParts
                            If part.Phone = first.Phone AndAlso part.ReferenceNumber = first.ReferenceNumber AndAlso part.TotalParts = first.TotalParts AndAlso part.SequenceNumber = seq Then
                                text &= part.Text
                                slots.Add(part.Index)
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then Exit For
                    Next
                    SimStore.AddMessage(_inboxMessages.Count + 1, first.Phone, first.Smsc, text, first.TimeStamp, first.TimeStampRFC, first.TimeZone)
                    CType(_inboxMessages(_inboxMessages.Count), garmeLin.Message)._memoryIndexes.AddRange(slots)
                Next
                SimStore.ClearQueue()
            Catch ex As Exception
                Logger.WriteTimestampedLine("AssembleInboxMessages: " & ex.Message, Date.Now)
            End Try
        End Sub

        Friend Function CheckConnection() As Boolean
            Return objComm.IsOpen AndAlso SendOk("AT")
        End Function

        Friend Function ReadManufacturer() As String
            Manufacturer = QueryValue("AT+CGMI")
            Return Manufacturer
        End Function

        Friend Function ReadModel() As String
            Model = QueryValue("AT+CGMM")
            Return Model
        End Function

        Friend Function ReadMessageMemory() As String
            Return QueryValue("AT+CPMS?", True)
        End Function

        Friend Function SetMessageMemory(ByVal cmd As String) As Boolean
            Return SendOk(cmd)
        End Function

        ' Sets the SMSC; BuildPdu reads the service-centre part again afterwards
        Friend Function SetServiceCentre(ByVal smsc As String) As Boolean
            ServiceCentrePart = ""
            Return SendOk("AT+CSCA=""" & smsc & """")
        End Function

        ' Network operator name
        Friend Function ReadNetworkName() As String
            Return QueryValue("AT+COPS?", True)
        End Function

        ' Builds ServiceCentrePart, which BuildPdu puts first: length octet, type of
        ' address (ServiceCentreType "D" = prefixed) and the swapped digits of ServiceCentreNumber
        Friend Sub BuildServiceCentrePart()
            Dim digits As String = ServiceCentreNumber.TrimStart("D"c, "+"c)
            ServiceCentrePart = ToHexPadded((digits.Length + 1) \ 2 + 1, 2) & StringTable.GetString(If(ServiceCentreType = "D", 27644, 27652)) & SwapCharPairs(digits)
        End Sub
#End Region

#Region "Settings"
        ''' <summary>
        ''' Validity text of the relative validity octet ValidityIndex (GSM 03.40): "nM" minutes or "nH"
        ''' hours up to 24 hours, "nD" days up to 30, "nW" weeks up to 63.
        ''' </summary>
        Friend Function GetValidityText() As String
            Dim minutes As Integer = If(ValidityIndex <= 143, (ValidityIndex + 1) * 5, 720 + (ValidityIndex - 143) * 30)
            If ValidityIndex >= 197 Then Return (ValidityIndex - 192) & "W"
            If ValidityIndex >= 168 Then Return (ValidityIndex - 166) & "D"
            Return If(minutes Mod 60 = 0, minutes \ 60 & "H", minutes & "M")
        End Function

        ' Sets ValidityIndex from a validity text; False when the octet holds no such period
        Friend Function TrySetValidity(ByVal text As String) As Boolean
            Dim count, minutes As Long
            If text.Length < 2 OrElse Not Long.TryParse(text.Substring(0, text.Length - 1), count) OrElse count < 1 OrElse count > 100000 Then Return False
            Select Case text.Substring(text.Length - 1).ToUpper
                Case "M" : minutes = count
                Case "H" : minutes = count * 60
                Case "D" : minutes = count * 1440
                Case "W" : minutes = count * 10080
                Case Else : Return False
            End Select
            If minutes <= 720 AndAlso minutes Mod 5 = 0 Then
                ValidityIndex = minutes \ 5 - 1
            ElseIf minutes <= 1440 AndAlso minutes Mod 30 = 0 Then
                ValidityIndex = 143 + (minutes - 720) \ 30
            ElseIf minutes <= 43200 AndAlso minutes Mod 1440 = 0 Then
                ValidityIndex = 166 + minutes \ 1440
            ElseIf minutes Mod 10080 = 0 AndAlso minutes \ 10080 <= 63 Then
                ValidityIndex = 192 + minutes \ 10080
            Else
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sends all indication flags as one AT+CNMI; selector names the one changed (1 new
        ''' messages, 2 delivery reports, 3 auto-delete, 0 all). Auto-delete routes new messages
        ''' without storing them. While the port is closed OpenPort applies them later.
        ''' </summary>
        Friend Sub ApplyIndicationSettings(ByVal selector As Integer)
            If Not objComm.IsOpen Then Exit Sub
            Dim mt As Integer = If(_newMessageIndication, If(_autoDeleteNewMessage, 2, 1), 0)
            If Not SendOk("AT+CNMI=2," & mt & ",0," & If(DeliveryReportEnabled, 1, 0) & ",0") Then
                ReportError(2009, "Indication setting " & selector & " not applied", "ApplyIndicationSettings", Date.Now)
            End If
        End Sub
#End Region

#Region "Smart messages and vCalendar"
        ''' <summary>
        ''' Sends text (characters 0-255 as octets) as 8-bit messages with a 16-bit port header
        ''' (IEI 05), concatenated (IEI 00) when it needs more than one frame. Returns the references
        ''' joined by ",", or "" with SmartErrorCode/SmartErrorText set.
        ''' </summary>
        Friend Function SendSmartMessage(ByVal text As String, ByVal number As String, ByVal validity As Integer, ByVal deliveryReport As Boolean, ByVal sourcePort As Integer, ByVal destinationPort As Integer) As String
            Dim ports As String = ChrW(5) & ChrW(4) & ChrW(destinationPort \ 256) & ChrW(destinationPort Mod 256) & ChrW(sourcePort \ 256) & ChrW(sourcePort Mod 256)
            Dim size As Integer = If(text.Length > 133, 128, 133)
            Dim total As Integer = Math.Max(1, CInt(Math.Ceiling(text.Length / size)))
            Dim reference As Integer = MessageReference
            Dim header, pdu, reply As String
            Dim references As String = ""
            SmartErrorCode = 0
            SmartErrorText = ""
            Try
                If Not objComm.IsOpen Then OpenPort()
                If Not objComm.IsOpen OrElse CurrentErrorCode <> 0 Then
                    SmartErrorCode = 4012 : SmartErrorText = "Modem not connected"
                    Return ""
                End If
                MessageReference = MessageReference Mod 255 + 1
                For part As Integer = 1 To total
                    header = If(total > 1, ChrW(0) & ChrW(3) & ChrW(reference) & ChrW(total) & ChrW(part), "") & ports
                    pdu = BuildPdu(number, ChrW(header.Length) & header & Mid(text, (part - 1) * size + 1, size), 8, 0, reference, 1, 1, False, deliveryReport AndAlso part = total, validity)
                    If pdu.Length = 0 OrElse CurrentErrorCode <> 0 Then
                        SmartErrorCode = 4010 : SmartErrorText = "Message could not be encoded"
                        Return ""
                    End If
                    ' A single part gets no header flag from BuildPdu, so it is set in the first octet
                    pdu = pdu.Substring(0, ServiceCentrePart.Length) & ToHexPadded(ParseHex(pdu.Substring(ServiceCentrePart.Length, 2)) Or &H40, 2) & pdu.Substring(ServiceCentrePart.Length + 2)
                    If Not AwaitReply("AT+CMGS=" & (pdu.Length - ServiceCentrePart.Length) \ 2 & vbCr, ">").Contains(">") Then
                        SmartErrorCode = 4015 : SmartErrorText = "Modem gave no prompt for the message"
                        Return ""
                    End If
                    reply = AwaitReply(pdu & Chr(26), "+CMGS:")
                    If Not reply.Contains("+CMGS:") Then
                        SmartErrorCode = 4018 : SmartErrorText = "Message not confirmed: " & reply
                        Return ""
                    End If
                    references &= If(references.Length > 0, ",", "") & CInt(Val(reply.Substring(reply.IndexOf("+CMGS:") + 6)))
                Next
            Catch ex As Exception
                SmartErrorCode = 4021 : SmartErrorText = "Smart message failed: " & ex.Message
                Logger.WriteTimestampedLine("SendSmartMessage: " & ex.Message, Date.Now)
                Return ""
            End Try
            Return references
        End Function

        ' Sends vCalendar text to the vCalendar port 9205
        Friend Function _SendCalendar(ByVal content As String, ByVal destination As String, ByVal validity As Integer, ByVal deliveryReport As Boolean) As String
            ErrorCode = 0
            ErrorMessage = ""
            Dim result As String = SendSmartMessage(content, destination, validity, deliveryReport, &H23F5, &H23F5)
            If result.Length = 0 Then
                ErrorCode = SmartErrorCode
                ErrorMessage = SmartErrorText
            End If
            Return result
        End Function

        ' Quoted-printable line breaks and "=" for a calendar property value
        Friend Function _AddControlCharacters(ByVal text As String) As String
            Return text.Replace("=", "=3D").Replace(vbCr, "=0D").Replace(vbLf, "=0A")
        End Function

        Friend Function _GetStringFromDate(ByVal d As Date) As String
            Return d.ToUniversalTime.ToString("yyyyMMdd\THHmmss\Z", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Calendar text goes out as octets: characters below 256, no control characters but line breaks and tabs
        Friend Function _IsAValidText(ByVal text As String) As Boolean
            Return text.All(Function(c) AscW(c) < 256 AndAlso (Not Char.IsControl(c) OrElse Char.IsWhiteSpace(c)))
        End Function
#End Region

    End Class
End Namespace
