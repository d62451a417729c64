Namespace Hashing
    Friend Class MessageRecord

        Friend Recipient As String
        Friend Text As String
        Friend Segments As Integer
        Friend Reference As String
        Friend StatusText As String
        Friend IsDelivered As Boolean
        Friend Retries As Integer
        Friend Priority As Integer
        Friend IsFlash As Boolean
        Friend Attempts As Integer
        Friend Gateway As String
        Friend [Operator] As String
        Friend Timestamp As System.DateTime
        Friend ProviderCode As String
        Friend SubscriberId As String
        Friend Model As String
        Friend Signature As String
        Friend Length As Integer
        Friend Checksum As Integer
        Friend Label As String
        Dim myRandom As Random


        'Die nachfolgende Funktion ist eine Implementation der MD5-Hash-Methode (s.a. MD5CryptoServiceProvider class in der Microsoft Library)
        Private Function GetMd5Hash(ByVal ucInput As String) As String
            GetMd5Hash = ""

            ' Hashes the UTF-16 little-endian bytes of the text, so the result differs from an MD5
            ' over the UTF-8 bytes of the same string. Returns 32 uppercase hex digits, or an
            ' empty string when hashing fails, for example for Nothing.
            Try
                Dim ByteSource() As Byte
                Dim ArrByte() As Byte
                'UnicodeEncoding erzeugen, um aus einem String (ucInput) ein Bytearray (ByteSource) zu erstellen
                Dim Uni As New System.Text.UnicodeEncoding
                'MD5CryptoServiceProvider erzeugen 
                Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                'Zu kodierenden Bytes holen 
                ByteSource = Uni.GetBytes(ucInput)
                'Hash ermitteln 
                ArrByte = Md5.ComputeHash(ByteSource)
                'Hash in MD5-String umrechnen 
                GetMd5Hash = System.BitConverter.ToString(ArrByte).Replace("-", "")
            Catch ex As Exception
                GetMd5Hash = ""
            End Try
        End Function

    End Class
End Namespace
