' A caller of garmeLin.SMS: settings, logging, errors and the send queue.
Module Program

    Sub Main()
        Dim gsm As New SMS()
        gsm.LogFolderPath = IO.Path.GetTempPath()
        gsm.LogType = LogType.ErrorEventLog
        Console.WriteLine("About: " & gsm.About)
        Console.WriteLine("IsLicensed: " & gsm.License().IsLicensed)
        ' Web-backed reads go to the stand-in in stubs/, used as proxy: mono stubs/bin/Debug/net48/WebStandIn.exe 8089
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:8089/")
        ' The proxy set just above is already in place for these reads, and ErrorCode is read
        ' last, after IMEI and BatteryLevel.
        Console.WriteLine("IMEI: " & gsm.IMEI & ", BatteryLevel: " & gsm.BatteryLevel & ", error " & gsm.ErrorCode)

        gsm.BaudRate = BaudRate.BaudRate_19200
        gsm.SendRetry = 3
        Console.WriteLine("Port " & gsm.Port & " at " & gsm.BaudRate.ToString() & ", " & gsm.SendRetry & " retries")
        gsm.Timeout = 5
        ' IsError is checked straight after the Timeout assignment, so the message it prints
        ' refers to that value.
        If gsm.IsError() Then Console.WriteLine("Timeout 5 refused: " & gsm.ErrorCode & " " & gsm.ErrorDescription)

        ' Both handlers are attached before anything is queued.
        AddHandler gsm.QueueSMSSending, Sub(s, e) Console.WriteLine("Sending " & e.QueueMessageKey & " to " & e.DestinationNumber)
        AddHandler gsm.QueueSMSSent, Sub(s, e) Console.WriteLine("Sent " & e.QueueMessageKey & ": " & e.SendResult & " (" & e.ErrorCode & ")")
        ' The queue is switched off while the message is added and counted, then switched on
        ' again.
        gsm.Queue().Enabled = False
        Dim key As String = gsm.SendSMSToQueue("+4917012345678", "Hello from the queue")
        Console.WriteLine("Queued as " & key & ", " & gsm.Queue().Count & " waiting")
        gsm.Queue().Enabled = True
        ' Three seconds pass before Dispose, giving the queue time to raise its events.
        Threading.Thread.Sleep(3000)
        gsm.Dispose()
    End Sub

End Module
