' Modem members through garmeLin.SMS. No port name passes OpenPort's check here (1002), so every
' job that needs the modem ends there with that code.
Public Class ModemTests
    Private Const Number As String = "4917012345"

    <Fact>
    Public Sub ConnectFailsAtThePortCheck()
        Using sms As New SMS()
            Assert.False(sms.Connect())
            Assert.Equal(1002L, sms.ErrorCode)
            Assert.False(sms.IsConnected)
        End Using
    End Sub

    ' ClosePort configures a fresh port, which goes on without Mono's missing threshold.
    <Fact>
    Public Sub DisconnectSucceedsWithNothingConnected()
        Using sms As New SMS()
            Assert.True(sms.Disconnect())
            Assert.Equal(0L, sms.ErrorCode)
        End Using
    End Sub

    ' The port waits to be opened with RTS (for handshakes other than RTS) and DTR raised.
    <Fact>
    Public Sub PortIsConfiguredWithRtsAndDtrRaised()
        Using sms As New SMS()
            Assert.True(sms.Engine.objComm.RtsEnable)
            Assert.True(sms.Engine.objComm.DtrEnable)
        End Using
    End Sub

    <Fact>
    Public Sub ModemReadsAndSmscSetReturnEmptyWithTheConnectError()
        Using sms As New SMS()
            For Each name In {"Manufacturer", "Model", "Network"}
                Assert.Equal("", CStr(CallByName(sms, name, CallType.Get)))
                Assert.Equal(1002L, sms.ErrorCode)
            Next
            Assert.Equal("", sms.Command("AT"))
            Assert.Equal(1002L, sms.ErrorCode)
            sms.SMSC = "+491710760000"
            Assert.Equal(1002L, sms.ErrorCode)
        End Using
    End Sub

    ' One text per range of the relative validity octet comes back unchanged.
    <Theory>
    <InlineData("5M")>
    <InlineData("750M")>
    <InlineData("12H")>
    <InlineData("3D")>
    <InlineData("63W")>
    Public Sub ValidityRoundTrips(text As String)
        Using sms As New SMS()
            sms.Validity = text
            Assert.Equal(0L, sms.ErrorCode)
            Assert.Equal(text, sms.Validity)
        End Using
    End Sub

    <Theory>
    <InlineData("7M")>
    <InlineData("31D")>
    <InlineData("64W")>
    <InlineData("3X")>
    <InlineData("")>
    Public Sub ValidityRejectsWhatTheOctetCannotHold(text As String)
        Using sms As New SMS()
            sms.Validity = "2D"
            sms.Validity = text
            Assert.Equal(4001L, sms.ErrorCode)
            Assert.Equal("2D", sms.Validity)
        End Using
    End Sub

    ' Disconnected, the switches keep their flags for OpenPort to apply.
    <Fact>
    Public Sub IndicationSwitchesStoreTheirFlags()
        Using sms As New SMS()
            sms.NewMessageIndication = True
            sms.DeliveryReport = True
            sms.AutoDeleteNewMessage = True
            Assert.True(sms.NewMessageIndication AndAlso sms.DeliveryReport AndAlso sms.AutoDeleteNewMessage)
            Assert.Equal(0L, sms.ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub SmartMessageAndVCalendarSendFailAtTheConnect()
        Using sms As New SMS()
            sms.SendSmartMessage(Number, "hello", 5000, 5001)
            Assert.Equal(1002L, sms.ErrorCode)
            Dim cal As vCalendar = sms.vCalendar()
            cal.Destination = Number
            cal.StartDateTime = New Date(2027, 1, 1, 9, 0, 0)
            cal.EndDateTime = New Date(2027, 1, 1, 10, 0, 0)
            cal.Summary = "Meeting"
            Assert.Equal("", cal.Send())
            Assert.Equal(1002L, sms.ErrorCode)
        End Using
    End Sub
End Class
