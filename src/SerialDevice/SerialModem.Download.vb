Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable
    ' GET of the page body through the process's default web proxy; "" and error 9012 on failure.
    Friend Function DownloadText(ByVal url As String) As String
        Try
            Using client As New Net.WebClient
                Return client.DownloadString(url)
            End Using
        Catch ex As Exception
            ReportError(9012, "An Error Occured Downloading " & url, ex.Message, Date.Now)
            Return ""
        End Try
    End Function
End Class
End Namespace
