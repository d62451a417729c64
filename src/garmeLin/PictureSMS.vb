Option Explicit On 

Imports System.IO
Imports SerialDevice
Imports Resources2

Namespace garmeLin

'Encapsulates a picture message class: a black-and-white picture with a text.
Public Class PictureSMS
    Implements IPictureSMS

    'Will be the path of the bitmap, the destination and the text of the picture message.
    Private vBitmapFile As String = ""
    Private vDestination As String = ""
    Private vText As String = ""

    'Will be the engine used to send the picture message.
    Private _objSend As SerialModem

    'Will be the SMS object that owns this PictureSMS object.
    Private _objSMS As SMS

    'Will send the picture message to port 5514, from the same port.
    Private _objPort As PortMessage

    Friend Sub New(ByRef SMS_Class As SMS)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
        _objPort = New PortMessage(SMS_Class, "PictureSMS", "picture message", QueueItemKind.PictureSms, 5514, 5514, 12006, 12007, 12008)
    End Sub

    'Assigns (or retrieves) the path of the bitmap file, which must exist.
    Public Property BitmapFile() As String Implements IPictureSMS.BitmapFile
        Get
            _objSend.ReportPendingError()
            Return vBitmapFile
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            If Value Is Nothing Then Value = ""
            vBitmapFile = Value.Trim()
            If vBitmapFile.Length > 0 AndAlso Not File.Exists(vBitmapFile) Then
                vBitmapFile = ""
                _objSend.ReportError(12002, "File not found: " + Value, "PictureSMS.BitmapFile", System.DateTime.Now)
            End If
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the destination of the picture message.
    Public Property Destination() As String Implements IPictureSMS.Destination
        Get
            _objSend.ReportPendingError()
            Return vDestination
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            vDestination = _objPort._CheckDestination(Value, 12001)
            _CheckForError()
        End Set
    End Property

    'Assigns (or retrieves) the text of the picture message.
    Public Property Text() As String Implements IPictureSMS.Text
        Get
            _objSend.ReportPendingError()
            Return vText
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            If Value Is Nothing Then Value = ""
            vText = Value.Trim()
            If vText.Length > 0 AndAlso Not _objSend._IsAValidText(Value) Then
                vText = ""
                _objSend.ReportError(12003, "Invalid text", "PictureSMS.Text", System.DateTime.Now)
            End If
            _CheckForError()
        End Set
    End Property

    'Sends the picture message
    Public Function Send() As String Implements IPictureSMS.Send
        Return _Run(QueuePriority.Normal, False)
    End Function

    'Sends the picture message to the SMS queue
    Public Function SendToQueue() As String Implements IPictureSMS.SendToQueue
        Return _Run(QueuePriority.Normal, True)
    End Function

    'Sends the picture message to the SMS queue with the priority given
    Public Function SendToQueue(ByVal Priority As QueuePriority) As String Implements IPictureSMS.SendToQueue
        Return _Run(CInt(Priority), True)
    End Function

    'Sends the picture and text as they are now
    Private Function _Run(ByVal Priority As Integer, ByVal ToQueue As Boolean) As String
        Dim strBitmapFile As String = vBitmapFile, strText As String = vText
        Return _objPort.Run(vDestination, Priority, ToQueue, Function() _GetPicture(strBitmapFile, strText))
    End Function

    'Builds the picture message as octets: version "0", the text item (type 0, Latin-1) and the
    'OTA bitmap item (type 2): no info field, 72x28, depth 1, then one bit per pixel, 1 for black.
    Private Function _GetPicture(ByVal strBitmapFile As String, ByVal strText As String) As String
        Dim bytBitmap(255) As Byte
        Dim strPicture As String = "0"

        bytBitmap(1) = 72 : bytBitmap(2) = 28 : bytBitmap(3) = 1
        Try
            Using bmpPicture As New Bitmap(strBitmapFile)
                If bmpPicture.Width > 72 OrElse bmpPicture.Height > 28 Then
                    _objSend.ReportError(12005, "The bitmap is larger than 72x28", "PictureSMS.Send", System.DateTime.Now)
                    Return ""
                End If
                For y As Integer = 0 To bmpPicture.Height - 1
                    For x As Integer = 0 To bmpPicture.Width - 1
                        If bmpPicture.GetPixel(x, y).GetBrightness() < 0.5 Then
                            bytBitmap(4 + y * 9 + x \ 8) = bytBitmap(4 + y * 9 + x \ 8) Or CByte(128 >> (x Mod 8))
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
            _objSend.ReportError(12004, "The bitmap could not be read: " + strBitmapFile, "PictureSMS.Send", System.DateTime.Now)
            Return ""
        End Try

        If _objSend.BaseTag = _objSend.LastTag Then
            strText = _objSend.XorWithRandomKey(StringTable.GetString(129170)) + strText
        End If

        If strText.Length > 0 Then strPicture &= ChrW(0) & ChrW(strText.Length \ 256) & ChrW(strText.Length Mod 256) & strText
        Return strPicture & ChrW(2) & ChrW(1) & ChrW(0) & New String(Array.ConvertAll(bytBitmap, Function(b) ChrW(b)))
    End Function

    'Will check to see if there are any errors that needs to be thrown out
    Private Sub _CheckForError()
        _objSMS.RaisePendingException()
    End Sub

End Class

End Namespace
