Namespace SerialDevice
Partial Friend Class SerialModem
    Implements IDisposable
    ''' <summary>
    ''' When this is False, VerifyKey validates the licence with True before it contacts the account
    ''' service. No other method in this file reads it.
    ''' </summary>
    Friend LicenseValidated As Boolean
    ''' <summary>
    ''' Tries two public address services in turn and returns the first address found, or an empty
    ''' string. The result is also kept in PrimaryResult for later reads.
    ''' </summary>
    Friend Function FetchPrimary() As String
        Dim url As String = ""
        Dim response As String = ""
        Dim succeeded As Boolean = True
        ' Cleared first so that a failed or throwing call never hands back an address from an
        ' earlier run.
        PrimaryResult = ""
        Try
            Logger.WriteTimestampedLine("GetPublicIP Begin", Date.Now)
            url = "http://www.ipchicken.com/"
            response = DownloadText(url)
            ' An unreachable first service is set aside so the second one is tried.
            If (CurrentErrorCode <> 0) Then ReportPendingError()
            ' If an error code is still set after reporting, no reply is parsed and the empty
            ' result is returned.
            If (CurrentErrorCode = 0) Then
                ' The reply counts only if it contains IP-ADDRESS in any case and does not contain
                ' IP-ADDRESS.COM. The document.writeln(' wrapper is removed before NormalizeNumber
                ' reduces the text.
                If ((response.Length > 0) AndAlso (response.ToUpper.Contains("IP-ADDRESS")) AndAlso (Not response.ToUpper.Contains("IP-ADDRESS.COM"))) Then
                    response = NormalizeNumber(response.Replace("document.writeln('", ""), True, True, True)
                    ' A reply that normalizes to nothing is treated like a rejected one and sends
                    ' control on to the second service.
                    If (response.Length > 0) Then
                        PrimaryResult = response
                        Logger.WriteTimestampedLine("GetPublicIP: " & PrimaryResult & " End.", Date.Now)
                        Return PrimaryResult
                    Else
                        succeeded = False
                    End If
                Else
                    succeeded = False
                End If
                If (Not succeeded) Then
                    Logger.WriteTimestampedLine("GetPublicIP: IPChicken returned no IP address, using ipascii.com", Date.Now)
                    url = "http://www.ipascii.com/index.php"
                    response = DownloadText(url)
                    ' The second reply needs the phrase YOUR IP ADDRESS and must lack its excluded
                    ' marker. It is also checked against the error code that the second download
                    ' may have set.
                    If (((CurrentErrorCode = 0) AndAlso (response.Length > 0)) AndAlso (response.ToUpper.Contains("YOUR IP ADDRESS")) AndAlso (Not response.ToUpper.Contains("IPASCII.COM"))) Then
                        response = NormalizeNumber(response.Replace("document.writeln('", ""), True, True, True)
                        PrimaryResult = response
                        Logger.WriteTimestampedLine("GetPublicIP: " & PrimaryResult & " End.", Date.Now)
                        Return PrimaryResult
                    End If
                End If
            End If
            ' Reached when both services fail or an error code is set. PrimaryResult is still the
            ' empty string from the start.
            Return PrimaryResult
        Catch ex As Exception
            Logger.WriteTimestampedLine("GetPublicIP: " & ex.Message, Date.Now)
            PrimaryResult = ""
            Return PrimaryResult
        End Try
    End Function
    ''' <summary>
    ''' Queries only the first service, with the same acceptance test as FetchPrimary. There is no
    ''' fallback and no ReportPendingError, so a set error code yields an empty AltResult.
    ''' </summary>
    Friend Function FetchAlternate() As String
        Dim url As String = ""
        Dim response As String = ""
        ' Reset at the start for the same reason as PrimaryResult, so a failed call returns an
        ' empty string.
        AltResult = ""
        Try
            Logger.WriteTimestampedLine("IPFromIPChicken Begin", Date.Now)
            url = "http://www.ipchicken.com/"
            response = DownloadText(url)
            If (((CurrentErrorCode = 0) AndAlso (response.Length > 0)) AndAlso (response.ToUpper.Contains("IP-ADDRESS")) AndAlso (Not response.ToUpper.Contains("IP-ADDRESS.COM"))) Then
                response = NormalizeNumber(response.Replace("document.writeln('", ""), True, True, True)
                If (response.Length > 0) Then
                    AltResult = response
                    Logger.WriteTimestampedLine("IPFromIPChicken: " & AltResult & " End.", Date.Now)
                    Return AltResult
                End If
            End If
            Return AltResult
        Catch ex As Exception
            Logger.WriteTimestampedLine("IPFromIPChicken: " & ex.Message, Date.Now)
            AltResult = ""
            Return AltResult
        End Try
    End Function
    ''' <summary>
    ''' Follows the same two-step pattern as FetchPrimary with another pair of services and stores
    ''' the outcome in BackupResult. A reply is accepted when it contains IP and no &lt;TITLE&gt;,
    ''' which rules out full HTML pages. The whole text goes to NormalizeNumber without a wrapper
    ''' being stripped.
    ''' </summary>
    Friend Function FetchBackup() As String
        Dim url As String = ""
        Dim response As String = ""
        Dim succeeded As Boolean = True
        BackupResult = ""
        Try
            Logger.WriteTimestampedLine("GetPublicIPNfs Begin", Date.Now)
            url = "http://whatsmyip.org/ajax/getip.php"
            response = DownloadText(url)
            ' An unreachable first service is set aside so the second one is tried.
            If (CurrentErrorCode <> 0) Then ReportPendingError()
            If (CurrentErrorCode = 0) Then
                If ((response.Length > 0) AndAlso (response.ToUpper.Contains("IP")) AndAlso (Not response.ToUpper.Contains("<TITLE>"))) Then
                    response = NormalizeNumber(response, True, True, True)
                    If (response.Length > 0) Then
                        BackupResult = response
                        Logger.WriteTimestampedLine("GetPublicIPNfs: " & BackupResult & " End.", Date.Now)
                        Return BackupResult
                    Else
                        succeeded = False
                    End If
                Else
                    succeeded = False
                End If
                If (Not succeeded) Then
                    url = "http://www.whatismyip.co.za/"
                    response = DownloadText(url)
                    If (((CurrentErrorCode = 0) AndAlso (response.Length > 0)) AndAlso (response.ToUpper.Contains("IP")) AndAlso (Not response.ToUpper.Contains("<TITLE>"))) Then
                        response = NormalizeNumber(response, True, True, True)
                        BackupResult = response
                        Logger.WriteTimestampedLine("GetPublicIPNfs: " & BackupResult & " End.", Date.Now)
                        Return BackupResult
                    End If
                End If
            End If
            Return BackupResult
        Catch ex As Exception
            Logger.WriteTimestampedLine("GetPublicIPNfs: " & ex.Message, Date.Now)
            BackupResult = ""
            Return BackupResult
        End Try
    End Function
    ''' <summary>
    ''' Asks the web service for an integer status and returns it. It returns -1 whenever the reply
    ''' is missing or malformed, or signals an error.
    ''' </summary>
    Friend Function ReadStatusCode() As Integer
        Dim parts As String() = Nothing
        Dim url As String = ""
        Dim response As String = ""
        ' -2 marks a value not yet decided. Any path that leaves it unchanged is turned into -1
        ' below, so callers only see -1 or a parsed value.
        StatusCode = -2
        Try
            Logger.WriteTimestampedLine("CheckUpdatesAvailable Begin", Date.Now)
            url = "http://www.service-host.example/mWebservice.asmx/CheckUpdatesAvailable"
            response = DownloadText(url).ToUpper
            ' The reply must look like an XML integer reply and contain no HTML. It was already
            ' upper-cased when downloaded.
            If (((CurrentErrorCode = 0) AndAlso (response.Length > 0)) AndAlso (response.ToUpper.Contains("INTEGER")) AndAlso (Not response.ToUpper.Contains("HTML"))) Then
                response = response.ToUpper.Replace("XML VERSION", "").Trim
                response = NormalizeNumber(response, True, True, True).Replace("?>", "")
                ' Splits on hyphens. For normalized text such as 4-12, the parts are 4 and 12, the
                ' check below passes and StatusCode becomes 12.
                parts = response.Split("-".ToCharArray())
                If (parts.GetUpperBound(0) >= 1) Then
                    ' Accepts a leading 4 or 4.0 and a second part that IsNumeric accepts and that
                    ' holds no comma or period. A value too large for Integer makes CInt throw,
                    ' and the catch returns -1.
                    If ((parts(0).Trim = "4") OrElse (parts(0).Trim = "4.0")) AndAlso (IsNumeric(parts(1))) AndAlso (Not parts(1).Contains(".")) AndAlso (Not parts(1).Contains(",")) Then
                        StatusCode = CInt(parts(1))
                        Logger.WriteTimestampedLine("CheckUpdatesAvailable: (" & StatusCode.ToString & ") Return.", Date.Now)
                    Else
                        ' Any reply that fails the check above ends as -1. The Select only chooses
                        ' which text is logged.
                        Select Case parts(0).Trim
                            Case "-1"
                                Logger.WriteTimestampedLine("No Authority or permission to Check Updates", Date.Now)
                            Case "-2"
                                Logger.WriteTimestampedLine("CheckUpdates Error or Exception", Date.Now)
                        End Select
                        StatusCode = -1
                    End If
                End If
            End If
            ' Also covers a reply with fewer than two parts, which skips both branches above.
            If (StatusCode = -2) Then
                StatusCode = -1
                Logger.WriteTimestampedLine("CheckUpdatesAvailable: Update Service Not Available.", Date.Now)
            End If
            Return StatusCode
        Catch ex As Exception
            Logger.WriteTimestampedLine("CheckUpdatesAvailable: " & ex.Message, Date.Now)
            StatusCode = -1
            Return StatusCode
        End Try
    End Function
    ''' <summary>
    ''' Fetches an account code from the web service. It returns the code with a D or L prefix, as a
    ''' bare number, or as an empty string.
    ''' </summary>
    Friend Function ReadVersion() As String
        Dim parts As String() = Nothing
        Dim url As String = ""
        Dim response As String = ""
        VersionText = ""
        ' The readiness check runs only when the instance is not activated or ActivationKey is not
        ' the text True. If EnsureReady fails, an error is reported and the empty string is
        ' returned without contacting the service.
        If ((Not IsActivated) OrElse (Not ActivationKey = "True")) Then
            Logger.WriteTimestampedLine("Get New Account Hex Call", Date.Now)
            If (Not EnsureReady()) Then
                ReportError(DefaultErrorCode, DefaultErrorMessage, "Attempt to call Web Service with bogus arguments.", Date.Now)
                Return VersionText
            End If
        End If
        Try
            Logger.WriteTimestampedLine("Get New Account Hex Begin", Date.Now)
            url = "http://www.service-host.example/mWebservice.asmx/GetNewAccountHex"
            response = DownloadText(url)
            If ((CurrentErrorCode = 0) AndAlso (response.Length > 0) AndAlso (response.ToUpper.Contains("STRING")) AndAlso (Not response.ToUpper.Contains("HTML"))) Then
                response = response.ToUpper.Replace("XML VERSION", "")
                response = NormalizeNumber(response, True, True, True).Replace("?>", "")
                ' Text without a hyphen has no number to take, so the empty result stands.
                If (response.Contains("-")) Then
                    parts = response.Split("-".ToCharArray())
                    ' The second part must be numeric and hold no comma or period before it is
                    ' taken as the code.
                    If ((parts.GetUpperBound(0) >= 1) AndAlso (IsNumeric(parts(1).Trim)) AndAlso (Not parts(1).Contains(",")) AndAlso (Not parts(1).Contains("."))) Then
                        VersionText = parts(1).Trim
                        ' Worked cases for normalized text: X-123-D and X-123-Q both give D123,
                        ' X-123-N gives 123, and X-123- gives L123. A reply with only two parts
                        ' throws when the third is read, and the catch returns an empty string.
                        If (parts(2).Length >= 1) Then
                            If ((parts(2).Trim = "D") OrElse (Not parts(2).Trim = "N")) Then
                                ' The D prefix is skipped when the normalized reply itself starts
                                ' with D.
                                If (Not response.Substring(0, 1) = "D") Then
                                    VersionText = ("D" + VersionText)
                                End If
                            End If
                        Else
                            ' An empty third part, as in a reply ending with a hyphen, marks the
                            ' code with L.
                            VersionText = ("L" + VersionText)
                        End If
                        Logger.WriteTimestampedLine("Get New Account Hex = " + VersionText, Date.Now)
                        Return VersionText
                    End If
                End If
            End If
            Return VersionText
        Catch ex As Exception
            Logger.WriteTimestampedLine("Get New Account Hex: " + ex.Message, Date.Now)
            VersionText = ""
            Return VersionText
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the account service answers without an error code, with an XML reply
    ''' that contains no HTML. The content of the reply is not parsed.
    ''' </summary>
    Friend Function VerifyKey(ByVal accountNumber As String) As Boolean
        Dim url As String = ""
        Dim response As String = ""
        Try
            ' The licence is validated on every call for as long as LicenseValidated stays False.
            If (Not LicenseValidated) Then
                License.ValidateLicense(True)
            End If
            ' A BaseTag equal to either of these two values stops the call with error 4047 before
            ' any network access.
            If ((BaseTag = BlockedAddress) OrElse (BaseTag = DisabledStatus)) Then
                ReportError(4047, XorWithRandomKey("0"), "App Execution Closed Down by User.", Date.Now)
                Return False
            End If
            If ((Not IsActivated) OrElse (Not ActivationKey = "True")) Then
                Logger.WriteTimestampedLine("Check Account Credits has not been called.", Date.Now)
                If (Not EnsureReady()) Then
                    ReportError(DefaultErrorCode, DefaultErrorMessage, "Attempt to call Web Service with bogus arguments.", Date.Now)
                    Return False
                End If
            End If
            Logger.WriteTimestampedLine("CheckAvailableCredits Begin", Date.Now)
            ' The account number is placed in the query as given, followed by a suffix read from
            ' the string table.
            url = ("http://www.service-host.example/mWebservice.asmx/ValidateAccount?AccountNumber=" + accountNumber + Resources2.StringTable.GetString(17874))
            response = DownloadText(url).ToUpper
            ' When DownloadText leaves an error code set, neither branch runs and the final Return
            ' False applies.
            If (CurrentErrorCode = 0) Then
                If ((response.Length > 0) AndAlso (response.ToUpper.Contains("XML VERSION")) AndAlso (Not response.ToUpper.Contains("HTML"))) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Logger.WriteTimestampedLine("ValidateAccount: " + ex.Message, Date.Now)
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads the last reported signal value from the web service and returns it in dBm, also
    ''' setting SignalPercent. A result of 99 means no usable reading.
    ''' </summary>
    Friend Function ReadSignalStrength() As Integer
        Dim parts As String() = Nothing
        Dim url As String = ""
        Dim response As String = ""
        ' 99 is the no-reading value, the same value that ConvertToPercent maps to -1.
        SignalStrengthDbm = 99
        If ((Not IsActivated) OrElse (Not ActivationKey = "True")) Then
            Logger.WriteTimestampedLine("Get Signal Strength Call", Date.Now)
            If (Not EnsureReady()) Then
                ReportError(DefaultErrorCode, DefaultErrorMessage, "Attempt to call Web Service with bogus arguments.", Date.Now)
                Return SignalStrengthDbm
            End If
        End If
        Try
            Logger.WriteTimestampedLine("GetLastSignalStrength Begin", Date.Now)
            url = "http://www.service-host.example/mWebservice.asmx/GetLastSignalStrength"
            response = DownloadText(url)
            If ((CurrentErrorCode = 0) AndAlso (response.Length > 0) AndAlso (response.ToUpper.Contains("INTEGER")) AndAlso (Not response.ToUpper.Contains("HTML"))) Then
                response = response.ToUpper.Replace("XML VERSION", "").Trim
                response = NormalizeNumber(response, True, True, True)
                ' Only hyphenated text is parsed, and the first part carries the raw value.
                If (response.Contains("-")) Then
                    parts = response.Split("-".ToCharArray())
                    ' A raw value of 0 is rejected, so the lowest accepted value is 1.
                    If ((parts.GetUpperBound(0) >= 0) AndAlso (IsNumeric(parts(0).Trim)) AndAlso (Not parts(0) = "0") AndAlso (Not parts(0).Contains(".")) AndAlso (Not parts(0).Contains(","))) Then
                        ' Converts the raw value to dBm in 2 dB steps from -113. Raw 15 gives
                        ' 15*2-113 = -83 dBm, and raw 31 gives -51 dBm.
                        SignalStrengthDbm = ((CInt(parts(0).Trim) * 2) - 113)
                        SignalPercent = ConvertToPercent(SignalStrengthDbm)
                        Logger.WriteTimestampedLine("GetLastSignalStrength = " & CStr(SignalStrengthDbm) & ", TranslatedSignalStrength = ", Date.Now)
                        Return SignalStrengthDbm
                    End If
                End If
            End If
            Return SignalStrengthDbm
        Catch ex As Exception
            Logger.WriteTimestampedLine("GetLastSignalStrength: " + ex.Message, Date.Now)
            SignalStrengthDbm = 99
            SignalPercent = -1
            Return SignalStrengthDbm
        End Try
    End Function
    ''' <summary>
    ''' Maps a dBm level linearly onto 0 to 100 across the 62 dB span from -113 to -51, clamping
    ''' values outside that span. A level of 99 gives -1.
    ''' </summary>
    Private Function ConvertToPercent(ByVal level As Integer) As Integer
        Dim result As Integer
        Try
            If (Not level = 99) Then
                If (level <= -113) Then
                    result = 0
                    Return result
                Else
                    If (level >= -51) Then
                        result = 100
                    Else
                        ' For -83 dBm: (30/62)*100 = 48.39, Math.Round gives 48.4, and CInt gives
                        ' 48. For -82 dBm the result is exactly 50.
                        result = CInt(Math.Round((((level + 113) / 62) * 100), 1))
                    End If
                End If
                Return result
            Else
                result = -1
                Return result
            End If
        Catch ex As Exception
            Logger.WriteTimestampedLine("TranslateSignalStrength: " + ex.Message, Date.Now)
            result = -1
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Fetches the service centre number from the web service and classifies it as D or L in
    ''' ServiceCentreType. It fills ServiceCentrePart through BuildServiceCentrePart and returns the
    ''' number, or an empty string on failure.
    ''' </summary>
    Friend Function ReadServiceCentre() As String
        Dim parts As String() = Nothing
        Dim url As String = ""
        Dim response As String = ""
        ' These defaults remain on every failure path, so ServiceCentrePart reads Error unless
        ' parsing reaches BuildServiceCentrePart.
        ServiceCentreNumber = ""
        ServiceCentrePart = "Error"
        ServiceCentreType = ""
        If ((Not IsActivated) OrElse (Not ActivationKey = "True")) Then
            Logger.WriteTimestampedLine("CheckAvailableCredits Call", Date.Now)
            If (Not EnsureReady()) Then
                ReportError(DefaultErrorCode, DefaultErrorMessage, "Attempt to call Web Service with bogus arguments.", Date.Now)
                Return ServiceCentreNumber
            End If
        End If
        Try
            Logger.WriteTimestampedLine("CheckAvailableCredits Begin", Date.Now)
            url = "http://www.service-host.example/mWebservice.asmx/CheckAvailableCredits"
            response = DownloadText(url)
            If ((CurrentErrorCode = 0) AndAlso (response.Length > 0) AndAlso (response.ToUpper.Contains("STRING")) AndAlso (Not response.ToUpper.Contains("HTML"))) Then
                response = response.ToUpper.Replace("XML VERSION", "").Trim
                response = NormalizeNumber(response, True, True, True).Replace("?>", "")
                If (response.Length > 0) Then
                    parts = response.Split("-".ToCharArray())
                    If (parts.GetUpperBound(0) >= 0) Then
                        ' The first part must pass IsPrefixedNumber or IsNumber. Otherwise the
                        ' defaults are returned.
                        If ((IsPrefixedNumber(parts(0).Trim)) OrElse (IsNumber(parts(0).Trim))) Then
                            ServiceCentreNumber = parts(0).Trim
                            If (parts.GetUpperBound(0) >= 1) Then
                                ' Worked cases: 123-N keeps 123 with type L, 123-X becomes D123
                                ' with type D, and a number that already starts with D gets no
                                ' second D.
                                If (parts(1).Length >= 1) Then
                                    ServiceCentreType = "L"
                                    If ((parts(1).Trim = "D") OrElse (Not parts(1).Trim = "N")) Then
                                        If (Not ServiceCentreNumber.Substring(0, 1) = "D") Then
                                            ServiceCentreNumber = "D" + ServiceCentreNumber
                                        End If
                                        ServiceCentreType = "D"
                                    End If
                                Else
                                    ' An empty second part, as in 123-, gives D123 and type D.
                                    ServiceCentreNumber = "D" + ServiceCentreNumber
                                    ServiceCentreType = "D"
                                End If
                            Else
                                ' With no second part, the type depends only on IsPrefixedNumber:
                                ' D if it passes, otherwise L.
                                ServiceCentreType = "L"
                                If (IsPrefixedNumber(ServiceCentreNumber)) Then ServiceCentreType = "D"
                            End If
                            ' Runs only on this success path, after the number and type are final.
                            ' Every other path leaves ServiceCentrePart as Error.
                            BuildServiceCentrePart()
                            Logger.WriteTimestampedLine("CheckAvailableCredits = " + ServiceCentreNumber, Date.Now)
                            Return ServiceCentreNumber
                        End If
                    End If
                End If
            End If
            Return ServiceCentreNumber
        Catch ex As Exception
            Logger.WriteTimestampedLine("CheckAvailableCredits: " + ex.Message, Date.Now)
            ServiceCentreNumber = ""
            ServiceCentreType = ""
            ServiceCentrePart = "Error"
            Return ServiceCentreNumber
        End Try
    End Function
End Class
End Namespace
