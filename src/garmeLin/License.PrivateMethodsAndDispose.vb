' Derives formatted license keys from an MD5 digest, maps the component's pending error state to
' typed exceptions, and releases the shared serial modem state on disposal. BuildLicenseKey
' concatenates its inputs, hashes them through ComputeMd5Hash, folds the hex digest into sixteen
' characters from a table charset and rearranges them into four groups of four. Both methods log
' failures through _gateway.Logger and return an empty string instead of throwing. ThrowForStatus
' reads PendingErrorType, CurrentErrorCode and CurrentErrorText from _gateway. Dispose(Boolean)
' clears SerialDevice.SerialModem.SharedState and its _initialized flag.
Imports System.Security.Cryptography
Imports System.Text

#Region " Main Class of Component "
Namespace garmeLin
Partial Public Class License
    Implements ILicense, IDisposable


    '//private vars


#Region " Private Methods "

    '//deixar private
    Private Function BuildLicenseKey(ByVal strString As String, _
      ByVal strName As String, ByVal strEmail As String, _
      ByVal dblDays As Double, ByVal intMes As Integer, _
      ByVal strVersion As String) As String

        Dim intPos As Integer
        Dim long_Renamed As Long

        Dim Hash As String = ""
        Dim HashCorrect As String = ""
        Dim ActualHash As String = ""
        Dim CharsetHash As String = ""

        Try
            HashCorrect = ""
            ActualHash = ""
            CharsetHash = Resources2.StringTable.GetString(115702)

            ' Any empty string, a day count below 1 or a negative month count skips hashing, so
            ' the method returns an empty key. Null strings throw here and are caught below, which
            ' also gives an empty key. strVersion is not checked.
            If strString.Length <> 0 AndAlso strName.Length <> 0 AndAlso strEmail.Length <> 0 AndAlso dblDays >= 1 AndAlso intMes >= 0 Then

                ' Name and email are uppercased first, so keys do not depend on their letter case.
                Hash = ComputeMd5Hash(strString & strName.ToUpper & strEmail.ToUpper & dblDays.ToString & intMes.ToString & strVersion)

                ' Only the first 32 characters of the digest are read below. A shorter result,
                ' such as the empty string ComputeMd5Hash returns on failure, leaves the key
                ' empty.
                If Hash.Length >= 32 Then

                    ' The loop runs with positions 1, 3, …, 31. That is 16 passes, each over a
                    ' two-character slice of the digest.
                    For intPos = 1 To 32 Step 2
                        ' The slice is appended to a table string, converted to Long and reduced
                        ' modulo 32. This picks an index from 0 to 31, so the charset must hold at
                        ' least 32 characters.
                        long_Renamed = (CLng(Resources2.StringTable.GetString(115770) & Hash.Substring(intPos - 1, 2)) Mod 32)

                        ' Each new character is prepended, so ActualHash holds the 16 mapped
                        ' characters in reverse order of the digest slices.
                        ActualHash = CharsetHash.Substring(CInt(long_Renamed), 1) & ActualHash


                    Next intPos

                    ' For ActualHash "ABCDEFGHIJKLMNOP", the groups are "EFGH", "MNOP", "ABCD" and
                    ' "IJKL", in that order. They are joined by three table strings.
                    HashCorrect = ActualHash.Substring(4, 4) & Resources2.StringTable.GetString(115778) & ActualHash.Substring(12, 4) & Resources2.StringTable.GetString(115784) & ActualHash.Substring(0, 4) & Resources2.StringTable.GetString(115790) & ActualHash.Substring(8, 4)

                End If
            End If

        Catch ex As Exception

            ' Logging happens inside the Catch block, so an exception raised by the logger itself
            ' would escape this method.
            _gateway.Logger.WriteTimestampedLine(Resources2.StringTable.GetString(115796) & ex.Message, DateTime.Now)
            HashCorrect = ""

        End Try
        Return HashCorrect
    End Function

    '//deixar private
    Private Function ComputeMd5Hash(ByVal strText As String) As String
        Dim strResult As String = ""
        Try
            Dim ByteSourceText As Byte()
            Dim ByteHash As Byte()

            Dim Ue As New UnicodeEncoding()
            Dim md5 As New MD5CryptoServiceProvider()
            ' UnicodeEncoding produces UTF-16 little-endian bytes, so the digest differs from one
            ' taken over ASCII or UTF-8 text.
            ByteSourceText = Ue.GetBytes(strText)
            ByteHash = md5.ComputeHash(ByteSourceText)
            ' BitConverter.ToString writes the 16 digest bytes as uppercase hex pairs joined by
            ' hyphens. Each occurrence of a table string is then removed.
            strResult = BitConverter.ToString(ByteHash).Replace(Resources2.StringTable.GetString(115824), "")

        Catch ex As Exception
            _gateway.Logger.WriteTimestampedLine(Resources2.StringTable.GetString(115830) & ex.Message, DateTime.Now)
            strResult = ""
        End Try
        Return strResult
    End Function

    '//deixar private
    Private Sub ThrowForStatus()
        Dim errorType As String
        ' With no pending error type, the method returns without throwing.
        If Me._gateway.PendingErrorType.Length <= 0 Then
            Return
        End If
        ' Uppercasing makes the match below case-insensitive against the table strings.
        errorType = Me._gateway.PendingErrorType.ToUpper

        ' Each case throws an exception type for one operation, with a message built from the
        ' current error code and text. An unmatched type falls through, and the method returns
        ' normally. The pending error is left as it is.
        Select Case errorType
            Case Resources2.StringTable.GetString(115858)

                Throw New GeneralException(Resources2.StringTable.GetString(115876) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(115892) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(115900)

                Throw New SMSSendException(Resources2.StringTable.GetString(115918) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(115934) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(115942)

                Throw New SMSReadException(Resources2.StringTable.GetString(115960) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(115976) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(115984)

                Throw New SMSDeleteException(Resources2.StringTable.GetString(116006) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(116022) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(116030)

                Throw New WapPushException(Resources2.StringTable.GetString(116048) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(116064) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(116072)

                Throw New vCardException(Resources2.StringTable.GetString(116086) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(116102) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(116110)

                Throw New vCalendarException(Resources2.StringTable.GetString(116132) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(116148) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(116156)

                Throw New SmartMessageException(Resources2.StringTable.GetString(116184) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(116200) & Me._gateway.CurrentErrorText)
            Case Resources2.StringTable.GetString(116208)

                Throw New PictureSMSException(Resources2.StringTable.GetString(116240) & Me._gateway.CurrentErrorCode.ToString & Resources2.StringTable.GetString(116256) & Me._gateway.CurrentErrorText)
        End Select

    End Sub

#End Region

#Region " Implements IDisposable "
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        'This object will be cleaned up by the Dispose method.
        'Therefore, you should call GC.SupressFinalize to
        'take this object off the finalization queue
        'and prevent finalization code for this object
        'from executing a second time.
        If Not Me._disposed Then
            ' The shared modem state is released only on an explicit Dispose.
            If disposing Then
                Try
                    If Not SerialDevice.SerialModem.SharedState Is Nothing Then
                        SerialDevice.SerialModem.SharedState.Dispose()
                        SerialDevice.SerialModem.SharedState = Nothing
                        ' Resetting _initialized lets a later user set the shared modem up again.
                        SerialDevice.SerialModem._initialized = False
                    End If
                Catch ex As Exception
                    'exception impede de matar o processo VB6 em alguns casos
                End Try
            End If
        End If
        ' The object is marked disposed even on a non-explicit call, so every later call does
        ' nothing.
        Me._disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Place cleanup code in 'Dispose(ByVal disposing As Boolean)' above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
#End Region
