''' <summary>
''' Checks SMS settings, the per-call error state, logging and licensing, each test building its own
''' SMS instance and disposing of it. Error state belongs to the latest call, so every ErrorCode
''' assertion reads the code straight after the call it checks. Logging tests write under the temp
''' folder and delete what they created.
''' </summary>
Public Class EngineSettingsTests

    <Fact>
    Public Sub ConstructAboutDispose()
        ' The expected About text is built from the file version of the assembly that holds SMS,
        ' so it follows whatever version that assembly carries.
        Dim v = Diagnostics.FileVersionInfo.GetVersionInfo(GetType(SMS).Assembly.Location)
        Dim sms As New SMS()
        Assert.Contains(" Version " & v.FileMajorPart & "." & v.FileMinorPart & "." & v.FileBuildPart & "." & v.FilePrivatePart, sms.About)
        Assert.False(sms.IsError())
        sms.Dispose()
        ' A second Dispose on an already disposed instance must not throw.
        sms.Dispose()
    End Sub

    ' Default is accepted back, the in-range value is kept, the out-of-range one records its code and changes nothing.
    <Theory>
    <InlineData("Timeout", 5000, 100, 1007)>
    <InlineData("ReadIntervalTimeout", 200, 0, 1045)>
    <InlineData("ThreadLockTimeout", 70000, 59999, 9010)>
    <InlineData("ModemCommandDelay", 300, 49, 1054)>
    <InlineData("DelayAfterPIN", 500, 0, 2028)>
    <InlineData("SendDelay", 500, 30001, 4003)>
    <InlineData("SendRetry", 3, 11, 4004)>
    <InlineData("LongMessage", 3, 4, 4002)>
    <InlineData("Encoding", 2, 3, 4005)>
    <InlineData("BaudRate", 19200, 1000, 1003)>
    <InlineData("Parity", 2, 5, 1004)>
    <InlineData("DataBits", 7, 9, 1005)>
    <InlineData("StopBits", 2, 0, 1006)>
    Public Sub SettingRange(name As String, good As Integer, bad As Integer, code As Integer)
        Using sms As New SMS()
            ' CallByName late-binds the read and the write by property name, so one theory covers
            ' every row; the value read goes back unconverted.
            CallByName(sms, name, CallType.Let, CallByName(sms, name, CallType.Get))
            Assert.Equal(0L, sms.ErrorCode)
            CallByName(sms, name, CallType.Let, good)
            ' CallByName returns Object, so CInt converts it before the comparison with the
            ' Integer row value.
            Assert.Equal(good, CInt(CallByName(sms, name, CallType.Get)))
            ' For "Timeout", 100 is refused: ErrorCode becomes 1007 and the getter still gives
            ' 5000.
            CallByName(sms, name, CallType.Let, bad)
            Assert.Equal(CLng(code), sms.ErrorCode)
            Assert.Equal(good, CInt(CallByName(sms, name, CallType.Get)))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorIsKeptUntilTheNextCall()
        Using sms As New SMS()
            ' "X" is refused as a port name with 1001, and a description is filled in.
            sms.Port = "X"
            Assert.True(sms.IsError())
            Assert.Equal(1001L, sms.ErrorCode)
            Assert.NotEqual("", sms.ErrorDescription)
            ' Any following successful call resets the code to 0 and the description to empty.
            sms.SendRetry = 2
            Assert.False(sms.IsError())
            Assert.Equal(0L, sms.ErrorCode)
            Assert.Equal("", sms.ErrorDescription)
        End Using
    End Sub

    <Fact>
    Public Sub LoggingFolderTypeSizeClear()
        ' A GUID without hyphens gives a folder name that no other run uses.
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Using sms As New SMS()
            sms.LogFolderPath = " "
            Assert.Equal(9003L, sms.ErrorCode)
            ' Setting the path creates the folder, and the getter then returns the path with
            ' ".mdf" appended.
            sms.LogFolderPath = dir
            Assert.True(Directory.Exists(dir))
            Assert.Equal(dir & ".mdf", sms.LogFolderPath)
            ' 3 is not a defined LogType member; the cast compiles and the setter refuses it with
            ' 9001.
            sms.LogType = CType(3, LogType)
            Assert.Equal(9001L, sms.ErrorCode)
            sms.LogType = LogType.ErrorLog
            Assert.Equal(LogType.ErrorLog, sms.LogType)
            ' Each out-of-range SendRetry records one error, so with ErrorLog the log holds 3
            ' entries; ClearLog(1) takes it to 2 and ClearLog() to 0.
            For i = 1 To 3
                sms.SendRetry = 11
            Next
            Assert.Equal(3L, sms.LogSize)
            sms.ClearLog(1)
            Assert.Equal(2L, sms.LogSize)
            sms.ClearLog()
            Assert.Equal(0L, sms.LogSize)
        End Using
        ' The log file lies beside the folder, not inside it, so the non-recursive
        ' Directory.Delete succeeds only while the folder stays empty.
        File.Delete(dir & ".mdf.def")
        Directory.Delete(dir)
    End Sub

    ' A log line that waits out the lock timeout is still written, and the call returns.
    <Fact>
    Public Sub LogLineIsWrittenAfterTheLockTimeout()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Using sms As New SMS()
            Dim log = sms.Engine.Logger
            log.SetFilePath(file)
            log.SetLevel(2)
            ' Cutting the lock timeout to 10 keeps the blocked write from holding up the test.
            sms.Engine._lockTimeout = 10
            ' Reflection fetches the private lock object the logger synchronizes on.
            Dim held = log.GetType().GetField("myLock", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(log)
            ' SyncLock is reentrant on one thread, so the write runs through Task.Run on another
            ' thread, where it has to wait; Wait() returns only once the write gives up waiting
            ' and finishes.
            SyncLock held
                Threading.Tasks.Task.Run(Sub() log.WriteTimestampedLine("line", Date.Now)).Wait()
            End SyncLock
        End Using
        Assert.Single(IO.File.ReadAllLines(file & ".mdf.derr"))
        IO.File.Delete(file & ".mdf.derr")
    End Sub

    <Theory>
    <InlineData("", "", "", 0)>
    <InlineData("ACME", "", "", 9009)>
    <InlineData("ACME", "PRO", "WRONG-KEY", 9008)>
    Public Sub LicenceStaysUnlicensed(company As String, type As String, key As String, code As Integer)
        ' In every row IsLicensed is False and About is still filled; only the code differs: none
        ' when all three are empty, 9009 for a company alone, 9008 for a wrong key.
        Using sms As New SMS(company, type, key)
            Assert.False(sms.License.IsLicensed)
            Assert.NotEqual("", sms.About)
            Assert.Equal(CLng(code), sms.ErrorCode)
        End Using
    End Sub

End Class
