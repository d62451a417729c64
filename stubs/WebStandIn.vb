' Stand-in web server for tests and the example, NOT the real sites or the maker's service. It listens on
' 127.0.0.1 and is used as the HTTP proxy (WebRequest.DefaultWebProxy or http_proxy), so it answers the hosts
' SerialModem.WebServices.vb names by the requested host and path. The public-IP pages echo the caller's address; the
' mWebservice.asmx account/credit service answers from its small State: no credit, no update, no signal
' until a test's own code sets State; ValidateAccount (licence check) always refuses.
' A TcpListener, not HttpListener: Mono's HttpListener answers proxy-form requests only when bound to all addresses.
' Run alone: mono WebStandIn.exe [port]   (default 8089)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class WebStandIn
    Public ReadOnly State As New Dictionary(Of String, Integer) From {{"credits", 0}, {"signal", 0}, {"updates", 0}, {"account", 0}}
    Private ReadOnly _listener As TcpListener
    Private Const Service As String = "www.service-host.example/mWebservice.asmx/"

    Public Sub New(Optional ByVal port As Integer = 0)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do
            End Try
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream)
                ' Proxy form: "GET http://host/path HTTP/1.1".
                Dim target As New Uri(New Uri("http://127.0.0.1/"), reader.ReadLine().Split(" "c)(1))
                Do While reader.ReadLine() <> ""
                Loop
                Dim body As String = Answer(target, CType(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString)
                Dim data As Byte() = Text.Encoding.UTF8.GetBytes(If(body, "not found"))
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & If(body Is Nothing, "404 Not Found", "200 OK") & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & data.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(data, 0, data.Length)
            Catch ex As Exception
            Finally
                client.Close()
            End Try
        Loop
    End Sub

    ' The body each parser in SerialModem.WebServices.vb reads; Nothing for an unknown host or path.
    Private Function Answer(ByVal target As Uri, ByVal caller As String) As String
        Select Case target.Host & target.AbsolutePath
            Case "www.ipchicken.com/" : Return "document.writeln('IP-Address: " & caller
            Case "www.ipascii.com/index.php" : Return "document.writeln('Your IP address: " & caller
            Case "whatsmyip.org/ajax/getip.php", "www.whatismyip.co.za/" : Return "IP " & caller
            Case Service & "CheckUpdatesAvailable" : Return "4-" & State("updates") & "-integer"
            Case Service & "GetNewAccountHex"
                State("account") += 1
                Return "string-" & State("account") & "-N"
            Case Service & "ValidateAccount" : Return "refused"
            Case Service & "GetLastSignalStrength" : Return State("signal") & "-integer"
            Case Service & "CheckAvailableCredits" : Return State("credits") & "-N-string"
        End Select
        Return Nothing
    End Function

    Public Shared Sub Main(ByVal args As String())
        Dim server As New WebStandIn(If(args.Length > 0, CInt(args(0)), 8089))
        Console.WriteLine("Web stand-in on 127.0.0.1:" & server.Port & "; set http_proxy=http://127.0.0.1:" & server.Port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
