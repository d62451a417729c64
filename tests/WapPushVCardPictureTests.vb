Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Threading

Public Class WapPushVCardPictureTests
    ''' <summary>
    ''' Handlers run on the queue's thread while AssertQueued reads from the test thread, hence a
    ''' concurrent queue.
    ''' </summary>
    Private ReadOnly events As New ConcurrentQueue(Of String)

    ' Records the Sending and Sent queue events of the three kinds as "kind event key".
    Private Sub Watch(sms As SMS)
        ' Handlers for all three kinds are attached, so an event of the wrong kind shows up in
        ' AssertQueued's exact comparison.
        AddHandler sms.QueueWapPushSending, Sub(s, e) events.Enqueue("WapPush Sending " & e.QueueMessageKey)
        AddHandler sms.QueueWapPushSent, Sub(s, e) events.Enqueue("WapPush Sent " & e.QueueMessageKey)
        AddHandler sms.QueueVCardSending, Sub(s, e) events.Enqueue("VCard Sending " & e.QueueMessageKey)
        AddHandler sms.QueueVCardSent, Sub(s, e) events.Enqueue("VCard Sent " & e.QueueMessageKey)
        AddHandler sms.QueuePictureSMSSending, Sub(s, e) events.Enqueue("Picture Sending " & e.QueueMessageKey)
        AddHandler sms.QueuePictureSMSSent, Sub(s, e) events.Enqueue("Picture Sent " & e.QueueMessageKey)
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 60 s for the Sent entry; a timeout does not fail here, but the
    ''' final comparison does. It requires exactly Sending then Sent for the key, with nothing else
    ''' recorded.
    ''' </summary>
    Private Sub AssertQueued(kind As String, key As String)
        Assert.NotEqual("", key)
        Dim until = DateTime.Now.AddSeconds(60)
        Do While Not events.Contains(kind & " Sent " & key) AndAlso DateTime.Now < until
            Thread.Sleep(50)
        Loop
        Assert.Equal({kind & " Sending " & key, kind & " Sent " & key}, events.ToArray())
    End Sub

    <Fact>
    Public Sub WapPushRejectsARelativeUrl()
        Using sms As New SMS()
            ' A relative URL is refused with 10002 and leaves the URL empty.
            sms.WapPush().URL = "example/page"
            Assert.Equal(10002L, sms.ErrorCode)
            Assert.Equal("", sms.WapPush().URL)
        End Using
    End Sub

    <Fact>
    Public Sub WapPushSendToQueueRaisesWapPushEvents()
        Using sms As New SMS()
            Watch(sms)
            sms.WapPush().Destination = "5551234"
            sms.WapPush().URL = "http://example.com/news"
            sms.WapPush().Text = "News"
            ' SendToQueue returns the key that the recorded events must carry.
            Dim key = sms.WapPush().SendToQueue(QueuePriority.High)
            AssertQueued("WapPush", key)
        End Using
    End Sub

    <Fact>
    Public Sub VCardRejectsANonNumericDestination()
        Using sms As New SMS()
            ' A non-numeric destination is refused with 11001 and not stored.
            sms.vCard().Destination = "John"
            Assert.Equal(11001L, sms.ErrorCode)
            Assert.Equal("", sms.vCard().Destination)
        End Using
    End Sub

    <Fact>
    Public Sub VCardSendToQueueRaisesVCardEvents()
        Using sms As New SMS()
            Watch(sms)
            sms.vCard().Destination = "5551234"
            sms.vCard().FirstName = "John"
            ' A first name is enough of a name for the card to be queued.
            AssertQueued("VCard", sms.vCard().SendToQueue())
        End Using
    End Sub

    <Fact>
    Public Sub VCardWithoutANameIsNotSent()
        Using sms As New SMS()
            sms.vCard().Destination = "5551234"
            sms.vCard().Company = "Acme"
            ' A company alone is not a name, so no key is returned and 11025 is recorded.
            Assert.Equal("", sms.vCard().SendToQueue())
            Assert.Equal(11025L, sms.ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub VCardSendFileWithAMissingFile()
        Using sms As New SMS()
            sms.vCard().Destination = "5551234"
            ' A missing .vcf file gives an empty key and 11027.
            Assert.Equal("", sms.vCard().SendFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".vcf")))
            Assert.Equal(11027L, sms.ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub PictureSmsRejectsABitmapThatDoesNotExist()
        Using sms As New SMS()
            ' A missing bitmap is refused with 12002 and BitmapFile stays empty.
            sms.PictureSMS().BitmapFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bmp")
            Assert.Equal(12002L, sms.ErrorCode)
            Assert.Equal("", sms.PictureSMS().BitmapFile)
        End Using
    End Sub

    <Fact>
    Public Sub PictureSmsSendToQueueRaisesPictureEvents()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bmp")
        ' 72 by 28 is accepted; the next test's 73 by 28 is refused.
        Using bmp As New Bitmap(72, 28)
            bmp.Save(file)
        End Using
        ' Finally deletes the bitmap even when an assertion fails.
        Try
            Using sms As New SMS()
                Watch(sms)
                sms.PictureSMS().Destination = "5551234"
                sms.PictureSMS().BitmapFile = file
                sms.PictureSMS().Text = "Hi"
                AssertQueued("Picture", sms.PictureSMS().SendToQueue())
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub PictureSmsLargerThan72x28IsNotSent()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bmp")
        Using bmp As New Bitmap(73, 28)
            bmp.Save(file)
        End Using
        Try
            Using sms As New SMS()
                sms.PictureSMS().Destination = "5551234"
                sms.PictureSMS().BitmapFile = file
                Assert.Equal("", sms.PictureSMS().SendToQueue())
                ' One pixel over the width is enough for an empty key and 12005.
                Assert.Equal(12005L, sms.ErrorCode)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
