Imports System.Net

' Web-backed members against the stand-in in stubs/, reached as the process's default web proxy.
Public Class WebTests
    Implements IDisposable
    Private ReadOnly server As New WebStandIn()

    Public Sub New()
        ' DefaultWebProxy is process-wide, so every web request from SMS reaches this server on
        ' the loopback address.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & server.Port & "/")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    <Fact>
    Public Sub PublicIpPagesGiveTheCallersAddress()
        Using sms As New SMS()
            ' IMEI and IMSI give the same text, while Revision uses a shorter prefix.
            Assert.Equal("IP-Address: 127.0.0.1", sms.IMEI)
            Assert.Equal("IP-Address: 127.0.0.1", sms.IMSI)
            Assert.Equal("IP 127.0.0.1", sms.Revision)
            Assert.Equal(0L, sms.ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub BatteryLevelIsTheServiceUpdateCount()
        ' State sets the value the server answers with.
        server.State("updates") = 75
        Using sms As New SMS()
            Assert.Equal(75, sms.BatteryLevel)
        End Using
    End Sub

    <Fact>
    Public Sub SignalStrengthFromLastServiceReading()
        server.State("signal") = 17
        Using sms As New SMS()
            ' A reading of 17 gives 34 - 113 = -79 dB, and 34 / 62 * 100 = 54.8 rounds to 55
            ' percent.
            Assert.Equal(17 * 2 - 113, sms.SignalStrengthDB)
            Assert.Equal(CInt(Math.Round((17 * 2 / 62) * 100)), sms.SignalStrength)
        End Using
    End Sub

    <Fact>
    Public Sub SmscIsEmptyWithoutCreditThenTheCredit()
        Using sms As New SMS()
            ' With no credits set, SMSC is empty with 2024; after 250 is set, the same instance
            ' returns "250".
            Assert.Equal("", sms.SMSC)
            Assert.Equal(2024L, sms.ErrorCode)
            server.State("credits") = 250
            Assert.Equal("250", sms.SMSC)
        End Using
    End Sub

    <Fact>
    Public Sub OwnNumberIsANewAccount()
        server.State("account") = 41
        Using sms As New SMS()
            ' An account count of 41 yields "42".
            Assert.Equal("42", sms.OwnNumber)
        End Using
    End Sub

    <Fact>
    Public Sub UssdIsRefusedByTheLicenceService()
        Using sms As New SMS()
            Assert.False(sms.SendUSSD("*100#"))
            ' The refusal returns False without setting an error code.
            Assert.Equal(0L, sms.ErrorCode)
            Assert.False(sms.CancelUSSDSession())
        End Using
    End Sub

    <Fact>
    Public Sub ServerStoppedRecordsTheDownloadError()
        ' With the server stopped, each download fails with 9012: IMEI returns empty and
        ' BatteryLevel -1.
        server.Stop()
        Using sms As New SMS()
            Assert.Equal("", sms.IMEI)
            Assert.Equal(9012L, sms.ErrorCode)
            Assert.Equal(-1, sms.BatteryLevel)
            Assert.Equal(9012L, sms.ErrorCode)
        End Using
    End Sub
End Class
