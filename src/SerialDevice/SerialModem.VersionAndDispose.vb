' Builds version strings from the file version information and the license state, and releases
' objComm and License on disposal. Both version methods first call ReportPendingError and may
' validate the license. When FullMode is True they show a debug text with License.Company and
' License.LicenseType; otherwise they append XorWithRandomKey(""). The nested classes pair request
' data with AutoResetEvents that start unsignaled, so a waiting thread blocks until another thread
' sets the event. The delegates give the signatures for the message, delivery-report, USSD and
' incoming-call events.
Namespace SerialDevice
Partial Friend Class SerialModem : Implements IDisposable

	''' <summary>
	''' When True, GetShortVersionInfo skips license validation, while GetFullVersionInfo always
	''' validates.
	''' </summary>
	Friend NeverPause As Boolean

	'Zusammenfassung:
	'  Erstellt einen Version-String inklusive Debug-informationen
	Friend Function GetFullVersionInfo() As String
		Dim StrVersion As String
		Dim StrMajor As String, StrMinor As String, StrBuild As String, StrPatch As String
		Dim AssemText As String, CopyrightText As String

		' The full string uses all four file version parts. GetShortVersionInfo uses only the
		' first three.
		StrMajor = Version.FileMajorPart.ToString
		StrMinor = Version.FileMinorPart.ToString
		StrBuild = Version.FileBuildPart.ToString
		StrPatch = Version.FilePrivatePart.ToString
		AssemText = Version.Comments
		CopyrightText = Version.LegalCopyright

        ReportPendingError()
        License.ValidateLicense(True)

		If FullMode = True Then
			StrVersion = AssemText & " Version " & StrMajor & "." & StrMinor & "." & StrBuild & "." & StrPatch & " Debug-mode" & vbCrLf & CopyrightText & vbCrLf & License.Company & " - " & License.LicenseType
		Else
			StrVersion = AssemText & " Version " & StrMajor & "." & StrMinor & "." & StrBuild & "." & StrPatch & vbCrLf & CopyrightText & vbCrLf & XorWithRandomKey("")
		End If
		Return StrVersion
	End Function

	'Zusammenfassung:
	'  Erstellt einen Versions-String
	Friend Function GetShortVersionInfo() As String
		Dim StrVersion As String
		Dim StrMajor As String, StrMinor As String, StrBuild As String
		Dim AssemText As String, CopyrightText As String

		StrMajor = Version.FileMajorPart.ToString
		StrMinor = Version.FileMinorPart.ToString
		StrBuild = Version.FileBuildPart.ToString
		AssemText = Version.Comments
		CopyrightText = Version.LegalCopyright

        ReportPendingError()
        If NeverPause = False Then License.ValidateLicense(False)

		If FullMode = True Then
            StrVersion = AssemText & " Version " & StrMajor & "." & StrMinor & "." & StrBuild & " Debug-mode" & vbCrLf & License.Company & " - " & License.LicenseType & ""
		Else
            StrVersion = AssemText & " Version " & StrMajor & "." & StrMinor & "." & StrBuild & vbCrLf & XorWithRandomKey("")
		End If
		Return StrVersion
	End Function

	'Zusammenfassung:
	'  IDisposable-Implementierung
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		' Resources are released only while _disposed is False, and every call sets it True, so
		' later calls do nothing. Dispose(False) releases nothing.
		If _disposed = False Then
			If disposing Then
				Try
					' Any exception from objComm.Dispose is discarded, so the license below is
					' still released.
					objComm.Dispose()
                Catch ex As Exception
				End Try

                If (License IsNot Nothing) Then
                    License.Dispose()
                    ' License is set to Nothing after disposal, so later code that reads License
                    ' sees Nothing.
                    License = Nothing
                End If
            End If
        End If
        _disposed = True
    End Sub

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		' Dispose(True) has already released everything, so finalization is suppressed for this
		' object.
		GC.SuppressFinalize(Me)
    End Sub

    Private Class SyncGate
		''' <summary>
		''' Each Set releases one waiting thread, and the event then resets automatically.
		''' </summary>
		Friend Signal As New Threading.AutoResetEvent(False)
    End Class

	Private Class DecodeRequest
		Friend EntryIndex As String = ""
		Friend Reply As String = ""
		Friend Storage As String = ""
		Friend PreviousStorage As String = ""
		''' <summary>
		''' The thread waiting on CompletedSignal stays blocked until another thread calls Set on
		''' it. One Set releases only one waiter.
		''' </summary>
		Friend CompletedSignal As New Threading.AutoResetEvent(False)
		Friend DeleteAfterRead As Boolean = False

		''' <summary>
		''' The reply stays empty until ReadStorageEntry reads the entry.
		''' </summary>
		Public Sub New(ByVal entryIndex As String, ByVal storage As String, ByVal previousStorage As String, ByVal deleteAfterRead As Boolean)
			Me.EntryIndex = entryIndex
			Me.Storage = storage
			Me.PreviousStorage = previousStorage
			Me.DeleteAfterRead = deleteAfterRead
		End Sub
	End Class

	Private Class WaitState
		Friend Signal As New Threading.AutoResetEvent(False)
	End Class

    'Ereignisse die beim empfang von SMS, Statusberichten o.ä. abgesetzt werden
    Friend Delegate Sub MessageReceivedHandler(ByVal newMessage As garmeLin.NewMessageReceivedEventArgs)
    Friend Delegate Sub DeliveryReportHandler(ByVal newDR As garmeLin.NewDeliveryReportEventArgs)
    Friend Delegate Sub UssdReceivedHandler(ByVal newUSSD As garmeLin.NewUSSDReceivedEventArgs)
    Friend Delegate Sub IncomingCallHandler(ByVal newIncCall As garmeLin.NewIncomingCallEventArgs)
End Class
End Namespace
