Option Explicit On 

Imports System.Text
Imports System.IO
Imports System.Threading
Imports SerialDevice
Imports Resources2

Namespace garmeLin

'Encapsulates a vCalendar file class.
Partial Public Class vCalendar
    Implements IvCalendar

    #Region "Class interface implementation"

    'Will be the start date and time of the vCalendar object.
    Private vStartDateTime As Date = New Date()

    'Will be the end date and time of the vCalendar object.
    Private vEndDateTime As Date = New Date()

    'Will be the duration of the event.
    Private vEventDuration As String = StringTable.GetString(132752)

    'Will be the description of the vCalendar object.
    Private vDescription As String = ""

    'Will be the summary of the vCalendar object.
    Private vSummary As String = ""

    'Will keep the destination of the vCalendar object.
    Private vDestination As String = ""

    'Will be the location of the vCalendar object.
    Private vLocation As String = ""

    'Will be true if the end date and time is calculated based on the start date time and the event duration.
    Private vAutoCalculateEndDateTime As Boolean = True

    'Will be the engine used to send the vCalendar object.
    Private _objSend As SerialModem

    'Will be the SMS object that owns this vCalendar object.
    Private _objSMS As SMS

        ''' <summary>
        ''' The engine is read once from the owning SMS object, and this instance keeps using it for
        ''' every later call.
        ''' </summary>
        Friend Sub New(ByRef SMS_Class As SMS)
            _objSMS = SMS_Class
            _objSend = _objSMS.Engine
        End Sub

        'Assigns (or retrieves) the destination of the vCalendar object.
        Public Property Destination() As String Implements IvCalendar.Destination
            Get
                _objSend.ReportPendingError()

                Return vDestination
            End Get
            Set(ByVal Value As String)
                _objSend.ReportPendingError()

                ' Nothing is treated as an empty string, which fails the check below and is
                ' reported as error 8027.
                If Value Is Nothing Then Value = ""

                vDestination = Value.Trim()

                ' The trimmed value must pass either IsPrefixedNumber or IsNumber. A rejected
                ' value clears the destination instead of keeping the previous one.
                If vDestination.Length = 0 OrElse (Not _objSend.IsPrefixedNumber(vDestination) AndAlso Not _objSend.IsNumber(vDestination)) Then
                    vDestination = ""
                    _objSend.ReportError(8027, StringTable.GetString(132758), StringTable.GetString(132828), System.DateTime.Now)
                End If

                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Assigns (or retrieves) the start date and time of the event
        Public Property StartDateTime() As Date Implements IvCalendar.StartDateTime
            Get
                _objSend.ReportPendingError()

                Return vStartDateTime
            End Get
            Set(ByVal Value As Date)
                _objSend.ReportPendingError()

                'Store the new value for the start date and time
                If Value = Nothing OrElse IsDate(Value) = False Then
                    ' Nothing for a Date is the type's default value (year 1, midnight). This
                    ' class uses it as the "unset" marker throughout.
                    vStartDateTime = Nothing
                    _objSend.ReportError(8029, StringTable.GetString(132992), StringTable.GetString(133054), System.DateTime.Now)
                Else
                    ' With an explicit end set, DateDiff's minute count from the new start to that
                    ' end must be above zero. Otherwise the start is cleared, not kept, and error
                    ' 8028 is logged. A derived end follows the start in the recalculation below.
                    If vEndDateTime <> Nothing AndAlso Not vAutoCalculateEndDateTime Then
                        If DateDiff(DateInterval.Minute, Value, vEndDateTime) > 0 Then
                            vStartDateTime = Value
                        Else
                            vStartDateTime = Nothing
                            _objSend.ReportError(8028, _
                                                StringTable.GetString(132850), _
                                                StringTable.GetString(132970), _
                                                System.DateTime.Now)
                        End If
                    Else
                        ' With no end yet, or a derived one, any start is accepted. If
                        ' auto-calculation is on, the recalculation below then derives the end from
                        ' the duration.
                        vStartDateTime = Value
                    End If
                End If


                'Recalculate the event duration
                _RecalculateEventDuration()

                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Assigns (or retrieves) the end date and time of the event
        Public Property EndDateTime() As Date Implements IvCalendar.EndDateTime
            Get
                _objSend.ReportPendingError()

                Return vEndDateTime
            End Get
            Set(ByVal Value As Date)
                _objSend.ReportPendingError()

                'Store the new value for the end date and time
                If Value = Nothing OrElse IsDate(Value) = False Then
                    vEndDateTime = Nothing
                    ' An invalid end switches back to auto-calculation, so the recalculation below
                    ' can derive the end from start and duration.
                    vAutoCalculateEndDateTime = True
                    _objSend.ReportError(8031, StringTable.GetString(133212), StringTable.GetString(133270), System.DateTime.Now)
                Else
                    If vStartDateTime <> Nothing Then
                        If DateDiff(DateInterval.Minute, vStartDateTime, Value) > 0 Then
                            vEndDateTime = Value
                            ' An accepted explicit end turns auto-calculation off. Later start
                            ' changes then rebuild the duration instead of moving the end.
                            vAutoCalculateEndDateTime = False
                        Else
                            vEndDateTime = Nothing
                            vAutoCalculateEndDateTime = True
                            _objSend.ReportError(8030, _
                                                StringTable.GetString(133076), _
                                                StringTable.GetString(133190), _
                                                System.DateTime.Now)
                        End If
                    Else
                        vEndDateTime = Value
                        vAutoCalculateEndDateTime = False
                    End If
                End If

                'Recalculate the event duration
                _RecalculateEventDuration()

                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Assigns (or retrieves) the duration of the event
        Public Property EventDuration() As String Implements IvCalendar.EventDuration
            Get
                _objSend.ReportPendingError()

                Return vEventDuration
            End Get
            Set(ByVal Value As String)
                'Store the units of time within
                Dim strUnits As String = ""
                Dim lngDuration As Long = 0
                ' blnValue records only whether the text parsed as a number followed by a unit
                ' character. The range and unit checks below never change it.
                Dim blnValue As Boolean = False

                _objSend.ReportPendingError()

                ' A null duration is replaced by a table value and then validated like any other
                ' input.
                If Value Is Nothing Then Value = StringTable.GetString(133292)

                'Check to see if the value provided is an integer
                'followed by its units
                If Value.Length >= 2 Then
                    ' The last character is the unit, upper-cased. Everything before it must be
                    ' numeric and must not contain either of the two excluded substrings.
                    strUnits = Value.Substring(Value.Length - 1, 1).ToUpper
                    'Check to see if the value prior to the last element is an integer
                    If IsNumeric(Value.Substring(0, Value.Length - 1)) AndAlso _
                        Not Value.Contains(StringTable.GetString(133298)) AndAlso Not Value.Contains(StringTable.GetString(133304)) Then
                        ' A numeric part outside the Long range makes CLng throw. Nothing here
                        ' catches it, so the exception reaches the caller of this setter.
                        lngDuration = CLng(Value.Substring(0, Value.Length - 1))
                        blnValue = True
                    Else
                        ' This assignment, and the one in the Else below, is always overwritten by
                        ' one of the three branches that follow; only blnValue carries over.
                        vEventDuration = StringTable.GetString(133310)
                    End If
                Else
                    vEventDuration = StringTable.GetString(133316)
                End If

                'Make sure that the value of the duration is higher than zero
                'and that the units are a proper value
                If lngDuration = 0 AndAlso _
                    (strUnits = StringTable.GetString(133322) OrElse _
                     strUnits = StringTable.GetString(133328) OrElse _
                     strUnits = StringTable.GetString(133334)) Then
                    ' A zero count with one of these units is replaced by a table value instead of
                    ' the input.
                    vEventDuration = StringTable.GetString(133340)
                ElseIf (strUnits = StringTable.GetString(133346) OrElse _
                        strUnits = StringTable.GetString(133352) OrElse _
                        strUnits = StringTable.GetString(133358)) AndAlso _
                        lngDuration > 0 Then
                    ' Only a positive count with an accepted unit is kept as given, upper-cased.
                    vEventDuration = Value.ToUpper()
                Else
                    ' Parsed values that neither branch above accepts end up here. blnValue stays
                    ' True, so no error is logged and auto-calculation is switched on.
                    vEventDuration = StringTable.GetString(133364)
                End If

                'Check to see if this property has been assigned an invalid value
                If blnValue = False Then
                    ' On a parse failure auto-calculation is turned off. The recalculation then
                    ' keeps any existing end and rebuilds the duration from it, and error 8032 is
                    ' logged.
                    vEventDuration = StringTable.GetString(133370)
                    vAutoCalculateEndDateTime = False
                    'Recalculate the event duration
                    _RecalculateEventDuration()
                    'Add a log entry
                    _objSend.ReportError(8032, _
                                        StringTable.GetString(133376), _
                                        StringTable.GetString(133424), _
                                        System.DateTime.Now)
                Else
                    ' A parsed duration switches auto-calculation on. When a start is set, an
                    ' explicit end assigned earlier is replaced by start plus this duration.
                    vAutoCalculateEndDateTime = True
                    'Recalculate the event duration
                    _RecalculateEventDuration()
                End If

                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Assigns (or retrieves) the description of the vCalendar object.
        Public Property Description() As String Implements IvCalendar.Description
            Get
                _objSend.ReportPendingError()

                Return vDescription
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""

                ' The value is stored trimmed, but the untrimmed value is what _IsAValidText
                ' checks. Blank input is stored as empty with no error.
                vDescription = Value.Trim()
                If Value.Trim().Length > 0 AndAlso _
                        Not _objSend._IsAValidText(Value) Then
                    vDescription = ""
                    _objSend.ReportError(8033, StringTable.GetString(133446), StringTable.GetString(133528), System.DateTime.Now)
                End If

                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Assigns (or retrieves) the summary of the vCalendar object.
        Public Property Summary() As String Implements IvCalendar.Summary
            Get
                _objSend.ReportPendingError()

                Return vSummary
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""

                ' Same rules as Description, reported as error 8034.
                vSummary = Value.Trim()
                If Value.Trim().Length > 0 AndAlso _
                        Not _objSend._IsAValidText(Value) Then
                    vSummary = ""
                    _objSend.ReportError(8034, StringTable.GetString(133550), StringTable.GetString(133624), System.DateTime.Now)
                End If

                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Assigns (or retrieves) the location of the vCalendar object.
        Public Property Location() As String Implements IvCalendar.Location
            Get
                _objSend.ReportPendingError()

                Return vLocation
            End Get
            Set(ByVal Value As String)
                _objSend.ReportPendingError()

                If Value Is Nothing Then Value = ""

                ' Same rules as Description, reported as error 8035.
                vLocation = Value.Trim()
                If Value.Trim().Length > 0 AndAlso _
                        Not _objSend._IsAValidText(Value) Then
                    vLocation = ""
                    _objSend.ReportError(8035, StringTable.GetString(133646), StringTable.GetString(133732), System.DateTime.Now)
                End If
                'Check to see if any errors need to be thrown
                _CheckForError()
            End Set
        End Property

        'Sends the vCalendar object as a CAL file
        Public Function Send() As String Implements IvCalendar.Send
            ' The pool thread sees only this request, built from the current fields. The callback
            ' registered below runs once (executeOnlyOnce True) with no timeout (-1), so its
            ' timedOut argument is always False.
            Dim objParameters As _
            New SendRequest(vDestination, vStartDateTime, vEndDateTime, vEventDuration, vDescription, _
                                    vSummary, vLocation, _objSend.ValidityIndex, _objSend.DeliveryReportEnabled, QueuePriority.Normal)

            'Queue up the current user object
            ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                            New WaitOrTimerCallback(AddressOf _SendCalCallback), _
                            objParameters, _
                            -1, True)

            'Wait for the system to be freed
            Do While objParameters.IsPending
                ' The loop ends only when the callback clears IsPending. DoEvents keeps the form's
                ' message loop running meanwhile, so other UI handlers can run, and can call into
                ' this object, before the send finishes.
                Thread.Sleep(1)
                Call System.Windows.Forms.Application.DoEvents()
            Loop

            'Return the status of the message
            Dim strStatus As String = objParameters._response
            ' The result is read before _CheckForError runs. An error type recorded on the pool
            ' thread is therefore thrown here, on the caller's thread, and the status is lost when
            ' it throws.
            If objParameters IsNot Nothing Then objParameters = Nothing

            'Check to see if any errors need to be thrown
            _CheckForError()

            ' _response is assigned only at the end of a completed Try block. After an early exit
            ' it keeps the value the request was built with.
            Return strStatus
        End Function

        'Sends the vCalendar object as a CAL file to the SMS queue
        Public Function SendToQueue() As String Implements IvCalendar.SendToQueue
            Dim objParameters As _
            New SendRequest(vDestination, vStartDateTime, vEndDateTime, vEventDuration, vDescription, _
                                vSummary, vLocation, _objSend.ValidityIndex, _objSend.DeliveryReportEnabled, QueuePriority.Normal)

            'Queue up the current user object
            ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                            New WaitOrTimerCallback(AddressOf _SendCalToQueueCallback), _
                            objParameters, _
                            -1, True)

            'Wait for the system to be freed
            Do While objParameters.IsPending
                Thread.Sleep(1)
                Call System.Windows.Forms.Application.DoEvents()
            Loop

            'Return the ID of the message
            Dim strMessageId As String = objParameters._queueId
            If objParameters IsNot Nothing Then objParameters = Nothing

            'Check to see if any errors need to be thrown
            _CheckForError()

            ' _queueId is set only by the _AddItemToQueue call. Every early exit leaves whatever
            ' value the request was built with.
            Return strMessageId
        End Function

        'Sends the vCalendar object as a CAL file to the SMS queue
        Public Function SendToQueue(ByVal Priority As QueuePriority) As String Implements IvCalendar.SendToQueue
            ' Same flow as the parameterless overload; only the priority given to the request
            ' differs.
            Dim objParameters As _
            New SendRequest(vDestination, vStartDateTime, vEndDateTime, vEventDuration, vDescription, _
                                vSummary, vLocation, _objSend.ValidityIndex, _objSend.DeliveryReportEnabled, CInt(Priority))

            'Queue up the current user object
            ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                            New WaitOrTimerCallback(AddressOf _SendCalToQueueCallback), _
                            objParameters, _
                            -1, True)

            'Wait for the system to be freed
            Do While objParameters.IsPending
                Thread.Sleep(1)
                Call System.Windows.Forms.Application.DoEvents()
            Loop

            'Return the ID of the message
            Dim strMessageId As String = objParameters._queueId
            If objParameters IsNot Nothing Then objParameters = Nothing

            'Check to see if any errors need to be thrown
            _CheckForError()

            Return strMessageId
        End Function

        'Sends a vCalendar file
        Public Function SendFile(ByVal vCalendarFile As String) As String Implements IvCalendar.SendFile
            Dim objParameters As _
               New FileSendRequest(vDestination, vCalendarFile, _
                    _objSend.ValidityIndex, _objSend.DeliveryReportEnabled, QueuePriority.Normal)

            'Queue up the current user object
            ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                            New WaitOrTimerCallback(AddressOf _SendCalFileCallback), _
                            objParameters, _
                            -1, True)

            'Wait for the system to be freed
            Do While objParameters.IsPending
                Thread.Sleep(1)
                Call System.Windows.Forms.Application.DoEvents()
            Loop

            ' _fileResult is reset to empty at the start of the callback, so an empty return means
            ' the file was not sent.
            Dim strStatus As String = objParameters._fileResult
            If objParameters IsNot Nothing Then objParameters = Nothing

            'Check to see if any errors need to be thrown
            _CheckForError()

            'Return the status of the message
            Return strStatus
        End Function

        'Sends a vCalendar file to the SMS queue
        Public Function SendFileToQueue(ByVal vCalendarFile As String) As String Implements IvCalendar.SendFileToQueue
            Dim objParameters As _
               New FileSendRequest(vDestination, vCalendarFile, _
                    _objSend.ValidityIndex, _objSend.DeliveryReportEnabled, QueuePriority.Normal)

            'Queue up the current user object
            ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                            New WaitOrTimerCallback(AddressOf _SendCalFileToQueueCallback), _
                            objParameters, _
                            -1, True)

            'Wait for the system to be freed
            Do While objParameters.IsPending
                Thread.Sleep(1)
                Call System.Windows.Forms.Application.DoEvents()
            Loop

            ' _messageId is assigned only when the item reaches the queue; every other path leaves
            ' it unset.
            Dim strMessageID As String = objParameters._messageId
            If objParameters IsNot Nothing Then objParameters = Nothing

            'Check to see if any errors need to be thrown
            _CheckForError()

            'Return the ID of the message
            Return strMessageID
        End Function

        'Sends a vCalendar file to the SMS queue with the priority given
        Public Function SendFileToQueue(ByVal vCalendarFile As String, ByVal Priority As QueuePriority) As String Implements IvCalendar.SendFileToQueue
            Dim objParameters As _
               New FileSendRequest(vDestination, vCalendarFile, _
                    _objSend.ValidityIndex, _objSend.DeliveryReportEnabled, CInt(Priority))

            'Queue up the current user object
            ThreadPool.RegisterWaitForSingleObject(_objSend.ResponseSignal, _
                            New WaitOrTimerCallback(AddressOf _SendCalFileToQueueCallback), _
                            objParameters, _
                            -1, True)

            'Wait for the system to be freed
            Do While objParameters.IsPending
                Thread.Sleep(1)
                Call System.Windows.Forms.Application.DoEvents()
            Loop

            Dim strMessageID As String = objParameters._messageId
            If objParameters IsNot Nothing Then objParameters = Nothing

            'Check to see if any errors need to be thrown
            _CheckForError()

            'Return the ID of the message
            Return strMessageID
        End Function

#End Region

#Region "Class private functions"

    'Will recalculate the event duration
    Private Sub _RecalculateEventDuration()
        ' Keeps start, end and duration consistent. With auto-calculation on, the end is derived
        ' from start plus duration. With it off, the duration is rebuilt from the start/end pair.
        ' With no start, either the end is cleared or the duration is reset.
        Dim strDurationType As String = ""

        Dim lngDuration As Long = 0

        Dim dtIntervalType As DateInterval

        ' Values shorter than two characters skip parsing, which leaves lngDuration at 0.
        If vEventDuration.Trim().Length >= 2 Then
            strDurationType = vEventDuration.Trim().Substring(vEventDuration.Trim().Length - 1, 1)
            'Check to see if the value prior to the last element is an integer
            If IsNumeric(vEventDuration.Trim().Substring(0, vEventDuration.Trim().Length - 1)) AndAlso _
                Not vEventDuration.Contains(StringTable.GetString(133754)) AndAlso Not vEventDuration.Contains(StringTable.GetString(133760)) Then
                lngDuration = CLng(vEventDuration.Trim().Substring(0, vEventDuration.Trim().Length - 1))
                Select Case strDurationType.ToUpper()
                    Case StringTable.GetString(133766)
                        'Minutes
                        dtIntervalType = DateInterval.Minute
                    Case StringTable.GetString(133772)
                        'Hours
                        dtIntervalType = DateInterval.Hour
                    Case StringTable.GetString(133778)
                        'Days
                        dtIntervalType = DateInterval.Day
                End Select
            Else
                ' A value that doesn't parse is replaced here, before the end is recalculated
                ' below.
                vEventDuration = StringTable.GetString(133784)
            End If
        End If

        'Recalculate the duration
        If vStartDateTime <> Nothing Then
            'Check to see if the end date time is being calculated
            If vAutoCalculateEndDateTime = True Then
                ' When the duration equals this table value, no end is derived and any existing
                ' end is cleared.
                If vEventDuration = StringTable.GetString(133790) Then
                    vEndDateTime = Nothing
                Else
                    ' Only this branch moves the end when the start changes. For example, a 2-hour
                    ' duration with a 10:00 start gives a 12:00 end.
                    vEndDateTime = DateAdd(dtIntervalType, lngDuration, vStartDateTime)
                End If
            Else
                ' Auto-calculation is off only after an explicit end was accepted or an unparsable
                ' duration was assigned. In that case the end is kept and the duration follows it.
                If vEndDateTime = Nothing Then
                    vEventDuration = StringTable.GetString(133796)
                Else
                    Dim lngIntervalCount As Long = 0

                    Dim strIntervalType As String = ""

                    ' This is a whole-minute count. The setters accept an end only when this count
                    ' against the start is above zero.
                    lngIntervalCount = DateDiff(DateInterval.Minute, vStartDateTime, vEndDateTime)

                    'Calculate in minutes
                    strIntervalType = StringTable.GetString(133802)

                    ' Collapses to the largest unit that divides evenly. For example, 90 minutes
                    ' stays 90 minutes, 120 becomes 2 hours, and 2880 becomes 48 hours and then 2
                    ' days. The / operator is floating division, but it is exact here because the
                    ' remainder is zero.
                    If lngIntervalCount Mod 60 = 0 Then

                        'Calculate in hours
                        lngIntervalCount = CLng(lngIntervalCount / 60)
                        'Set the units of time contained to hours
                        strIntervalType = StringTable.GetString(133808)

                        If lngIntervalCount Mod 24 = 0 Then
                            'Calculate in days 
                            lngIntervalCount = CLng(lngIntervalCount / 24)
                            'Set the units of time contained to days
                            strIntervalType = StringTable.GetString(133814)
                        End If
                    End If

                    'Assign the value of the duration
                    vEventDuration = lngIntervalCount.ToString() & strIntervalType
                End If
            End If
        Else
            ' Without a start nothing can be derived. Auto mode drops the end; manual mode keeps
            ' the end and resets the duration.
            If vAutoCalculateEndDateTime = True Then
                vEndDateTime = Nothing
            Else
                vEventDuration = StringTable.GetString(133820)
            End If
        End If
    End Sub

    'This sub will send a calendar and keep the response
    Private Sub _SendCalCallback(ByVal state As Object, _
                                ByVal timedOut As Boolean)
        ' Runs on a thread-pool thread once ResponseSignal is signalled. Every exit, including
        ' each Exit Sub inside the Try, passes through Finally. Finally clears IsPending, which
        ' ends the caller's wait loop, and then sets ResponseSignal. If either step moved out of
        ' Finally, a failed send would leave Send waiting forever.
        Dim objParameters As SendRequest = DirectCast(state, SendRequest)

        Dim strContents As String = ""

        Dim strResponse As String = ""

        Dim blnStatus As Boolean = False

        Try
            ' Cleared first so that any early exit or caught exception leaves the request marked
            ' as failed.
            objParameters._succeeded = False

            _objSend.ReportPendingError()

            'Validate the license if it has not been validated yet
            If Not _objSend.LicenseValidated Then
                _objSend.License.ValidateLicense(True)
            End If

            ' Sending is refused with error 8036 when BaseTag equals BlockedAddress or
            ' DisabledStatus.
            If _objSend.BaseTag = _objSend.BlockedAddress OrElse _objSend.BaseTag = _objSend.DisabledStatus Then
                _objSend.ReportError(8036, _objSend.XorWithRandomKey(StringTable.GetString(133826)), StringTable.GetString(133884), System.DateTime.Now)
                objParameters._succeeded = False
                Exit Sub
            End If

            If objParameters.Destination.Length <= 0 Then
                _objSend.ReportError(8023, StringTable.GetString(133906), StringTable.GetString(133984), System.DateTime.Now)
                objParameters._succeeded = False
                Exit Sub
            End If

            'Check to see if the descriptive fields
            'need to be given a prefix
            If _objSend.BaseTag = _objSend.LastTag Then
                ' The prefix is written into the request only, so the object's own fields keep
                ' their unprefixed values across repeated sends.
                objParameters.Description = objParameters._prefix + objParameters.Description
                objParameters.Summary = objParameters._prefix + objParameters.Summary
            End If

            'Get the vCalendar file contents
            strContents = _GetCalContents(objParameters)

            ' An empty result means _GetCalContents has already reported the reason, so nothing
            ' more is logged here.
            If strContents.Length <= 0 Then
                objParameters._succeeded = False
                Exit Sub
            End If

            'Create the vCalendar message
            strResponse = _objSend._SendCalendar(strContents, _
                objParameters.Destination, objParameters._validity, _
                objParameters._acknowledge)

            'Check to see if any errors came about
            If strResponse.Trim().Length <= 0 Then
                ' Makes sure an empty response always produces a reported error: 8037 is set when
                ' the engine recorded none.
                If _objSend.ErrorCode = 0 AndAlso _objSend.CurrentErrorCode = 0 Then
                    _objSend.ErrorCode = 8037
                    _objSend.ErrorMessage = StringTable.GetString(134006)
                End If
                If _objSend.ErrorCode > 0 Then
                    _objSend.ReportError(_objSend.ErrorCode, _objSend.ErrorMessage, StringTable.GetString(134050), System.DateTime.Now)
                End If
            Else
                blnStatus = True
            End If

            objParameters._succeeded = blnStatus
            objParameters._response = strResponse
        Catch ex As Exception
            ' Exceptions are only logged, never rethrown. The caller sees them only as an unset
            ' result and whatever error state the engine holds.
            _objSMS._logWriter.WriteTimestampedLine(StringTable.GetString(134072) + ex.Message, System.DateTime.Now)
        Finally
            objParameters.IsPending = False
            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    'This sub will add calendars to the SMS queue
    Private Sub _SendCalToQueueCallback(ByVal state As Object, _
                                        ByVal timedOut As Boolean)
        ' Queue counterpart of _SendCalCallback. It runs the same checks and prefixing, but hands
        ' the content to objQueue instead of the modem, and its only result is _queueId.
        Dim objParameters As SendRequest = DirectCast(state, SendRequest)

        Dim strContents As String = ""

        Try
            _objSend.ReportPendingError()

            'Validate the license if it has not been validated yet
            If Not _objSend.LicenseValidated Then
                _objSMS._licenseInfo.ValidateLicense(True)
            End If

            If _objSend.BaseTag = _objSend.BlockedAddress OrElse _objSend.BaseTag = _objSend.DisabledStatus Then
                _objSend.ReportError(8036, _objSend.XorWithRandomKey(StringTable.GetString(134128)), StringTable.GetString(134186), System.DateTime.Now)
                ' Exit Sub still runs Finally, so the caller is released with no queue id.
                Exit Sub
            End If

            If objParameters.Destination.Length <= 0 Then
                _objSend.ReportError(8023, StringTable.GetString(134208), StringTable.GetString(134286), System.DateTime.Now)
                Exit Sub
            End If

            'Check to see if the descriptive fields
            'need to be given a prefix
            If _objSend.BaseTag = _objSend.LastTag Then
                objParameters.Description = objParameters._prefix + objParameters.Description
                objParameters.Summary = objParameters._prefix + objParameters.Summary
            End If

            'Get the vCalendar file contents
            strContents = _GetCalContents(objParameters)

            If strContents.Length <= 0 Then
                Exit Sub
            End If

            'Create the vCalendar message
            'and submit it to the SMS queue
            objParameters._queueId = _
                    _objSMS.objQueue._AddItemToQueue(objParameters.Destination, _
                                                    strContents, objParameters._priority, _
                                                    objParameters._validity, _
                                                    objParameters._acknowledge)

        Catch ex As Exception
            _objSMS._logWriter.WriteTimestampedLine(StringTable.GetString(134308) + ex.Message, System.DateTime.Now)
        Finally

            ' This must stay in Finally, because the caller's loop spins until IsPending is False.
            objParameters.IsPending = False

            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    'Will get the vCalendar object information
    Private Function _GetCalContents(ByVal objParameters As SendRequest) As String
        ' Builds the calendar text from the request. It returns an empty string after reporting
        ' each validation failure, and callers treat empty as failure. The derived EndTime and
        ' Duration are written into the request, not into the vCalendar fields.
        Dim dtIntervalType As DateInterval

        'Will keep the duration of the event
        Dim lngDuration As Long = 0

        'Will keep the duration of the event calculated from its dates
        Dim lngDurationInMinutes As Long

        Dim strEventDurationUnits As String = ""

        Dim strEventDurationInUnits As String = ""

        Dim strContents As String = ""

        'Check to see that the start date and time and
        'the event duration are included with the message.
        'The end date and time will be calculated based
        'on the starting date and time and the event duration.
        If objParameters.StartTime = Nothing Then
            _objSend.ReportError(8038, _
                                StringTable.GetString(134378), _
                                StringTable.GetString(134458), _
                                System.DateTime.Now)
            Return ""
        Else
            ' The duration must be valid only when no end is given. With an end present, the
            ' duration is not parsed here.
            If objParameters.EndTime = Nothing Then
                If objParameters.Duration.Trim() = StringTable.GetString(134480) Then
                    'Log that there is no event duration
                    _objSend.ReportError(8039, _
                                        StringTable.GetString(134486), _
                                        StringTable.GetString(134598), _
                                        System.DateTime.Now)
                    Return ""
                End If

                'Check that there is a value for the length of the event
                If objParameters.Duration.Trim.Length >= 2 Then
                    strEventDurationUnits = objParameters.Duration.Trim().Substring(objParameters.Duration.Trim.Length - 1, 1)
                    'Check to see if the value prior to the last element is an integer
                    'and that the units are a proper value
                    If IsNumeric(objParameters.Duration.Trim().Substring(0, objParameters.Duration.Trim.Length - 1)) _
                        AndAlso Not objParameters.Duration.Contains(StringTable.GetString(134620)) _
                        AndAlso Not objParameters.Duration.Contains(StringTable.GetString(134626)) _
                        AndAlso (strEventDurationUnits.ToUpper() = StringTable.GetString(134632) _
                                 OrElse strEventDurationUnits.ToUpper() = StringTable.GetString(134638) _
                                 OrElse strEventDurationUnits.ToUpper() = StringTable.GetString(134644)) Then
                        ' A count outside the Long range makes CLng throw, and the calling
                        ' callback's Catch logs it.
                        lngDuration = CLng(objParameters.Duration.Trim.Substring(0, objParameters.Duration.Trim.Length - 1))

                        ' A count of zero or less is rejected with error 8040 even when the unit
                        ' is accepted.
                        If lngDuration <= 0 Then
                            _objSend.ReportError(8040, _
                                                StringTable.GetString(134650), _
                                                StringTable.GetString(134752), _
                                                System.DateTime.Now)
                            Return ""
                        End If

                        ' For example, a 90-minute duration with a 09:00 start gives an EndTime of
                        ' 10:30.
                        Select Case strEventDurationUnits.ToUpper()
                            Case StringTable.GetString(134774)
                                'Minutes
                                dtIntervalType = DateInterval.Minute
                            Case StringTable.GetString(134780)
                                'Hours
                                dtIntervalType = DateInterval.Hour
                            Case StringTable.GetString(134786)
                                'Days
                                dtIntervalType = DateInterval.Day
                        End Select

                        'Calculate the end date and time of the event
                        objParameters.EndTime = DateAdd(dtIntervalType, lngDuration, objParameters.StartTime)
                    Else
                        'Log that there is an error in the event duration
                        _objSend.ReportError(8041, _
                                            StringTable.GetString(134792), _
                                            StringTable.GetString(134860), _
                                            System.DateTime.Now)
                        Return ""
                    End If
                Else
                    'Log that there is an error in the event duration
                    _objSend.ReportError(8042, _
                                        StringTable.GetString(134882), _
                                        StringTable.GetString(134948), _
                                        System.DateTime.Now)
                    Return ""
                End If
            End If
        End If

        'Calculate the event duration
        If objParameters.Duration.Trim() = StringTable.GetString(134970) Then
            ' This step runs after EndTime may have been derived above, so a duration equal to
            ' this table value is rebuilt from the pair. For example, 180 minutes becomes 3 hours
            ' and 1440 becomes 1 day.
            lngDurationInMinutes = _
                DateDiff(DateInterval.Minute, _
                                   objParameters.StartTime, _
                                   objParameters.EndTime)

            strEventDurationInUnits = StringTable.GetString(134976)

            If lngDurationInMinutes Mod 60 = 0 Then

                'Calculate in hours
                lngDurationInMinutes = CLng(lngDurationInMinutes / 60)
                'Set the units of time contained to hours
                strEventDurationInUnits = StringTable.GetString(134982)

                If lngDurationInMinutes Mod 24 = 0 Then
                    'Calculate in days 
                    lngDurationInMinutes = CLng(lngDurationInMinutes / 24)
                    'Set the units of time contained to days
                    strEventDurationInUnits = StringTable.GetString(134988)
                End If
            End If

            'Assign the Event Duration
            objParameters.Duration = lngDurationInMinutes.ToString() & strEventDurationInUnits
        End If

        'At least the description or the summary needs to
        'be provided for use to be sending a calendar
        'file that means something
        If objParameters.Description.Trim().Length = 0 AndAlso _
            objParameters.Summary.Trim().Length = 0 Then
            'Log an error in the message
            _objSend.ReportError(8043, _
                                StringTable.GetString(134994), _
                                StringTable.GetString(135118), _
                                System.DateTime.Now)
            ' Content is rejected only when Description and Summary are both blank; either one alone
            ' is enough.
            Return ""
        End If

        ' Output order is the header, then Description, Summary and Location when non-blank, each
        ' passed through _AddControlCharacters, then start, end and the closing text.
        strContents = StringTable.GetString(135140)

        If objParameters.Description.Trim.Length > 0 Then
            strContents = strContents + StringTable.GetString(135228) + _
                _objSend._AddControlCharacters(objParameters.Description)
        End If

        If objParameters.Summary.Trim.Length > 0 Then
            strContents = strContents + StringTable.GetString(135312) + _
                _objSend._AddControlCharacters(objParameters.Summary)
        End If

        If objParameters.Location.Trim.Length > 0 Then
            strContents = strContents + StringTable.GetString(135388) + _
                _objSend._AddControlCharacters(objParameters.Location)
        End If

        strContents = strContents + StringTable.GetString(135466) + _
            _objSend._GetStringFromDate(objParameters.StartTime)

        strContents = strContents + StringTable.GetString(135490) + _
            _objSend._GetStringFromDate(objParameters.EndTime)

        strContents = strContents + StringTable.GetString(135510)

        'Return the value obtained
        Return strContents
    End Function

    'This sub will send calendar files and keep the response
    Private Sub _SendCalFileCallback(ByVal state As Object, _
                                    ByVal timedOut As Boolean)
        ' Reads a calendar file and sends it. When BaseTag equals LastTag (compared
        ' case-insensitively), the file is rebuilt line by line so that selected properties get
        ' _header in front of their value. Otherwise the text is sent unchanged.
        Dim strFileLines() As String = Nothing

        Dim objParameters As FileSendRequest = DirectCast(state, FileSendRequest)

        Dim strContents As String = ""

        Try
            objParameters._succeeded = False
            ' Reset first so that an empty _fileResult always means nothing was sent.
            objParameters._fileResult = ""

            _objSend.ReportPendingError()

            If vDestination.Length <= 0 Then
                _objSend.ReportError(8023, StringTable.GetString(135568), StringTable.GetString(135646), System.DateTime.Now)
                Exit Sub
            End If

            'Get the vCalendar file contents
            If objParameters.FilePath.Length > 0 AndAlso _
                objParameters.FilePath.ToUpper().EndsWith(StringTable.GetString(135668)) Then
                ' File.Exists returns False instead of throwing for an invalid or inaccessible
                ' path, so those cases are reported here as error 8091.
                If File.Exists(objParameters.FilePath) = True Then
                    If String.Compare(_objSend.BaseTag, _objSend.LastTag, True) = 0 Then
                        Try
                            strFileLines = File.ReadAllLines(objParameters.FilePath)
                        Catch ex As ArgumentException
                            _objSend.ReportError(8082, _
                                             StringTable.GetString(135680), _
                                             StringTable.GetString(135738), _
                                             System.DateTime.Now)
                        Catch ex As PathTooLongException
                            _objSend.ReportError(8083, _
                                             StringTable.GetString(135760), _
                                             StringTable.GetString(135922), _
                                             System.DateTime.Now)
                        Catch ex As DirectoryNotFoundException
                            _objSend.ReportError(8084, _
                                             StringTable.GetString(135944), _
                                             StringTable.GetString(136044), _
                                             System.DateTime.Now)
                        Catch ex As FileNotFoundException
                            _objSend.ReportError(8085, _
                                             StringTable.GetString(136066) + objParameters.FilePath + StringTable.GetString(136130), _
                                             StringTable.GetString(136156), _
                                             System.DateTime.Now)
                        Catch ex As IOException
                            _objSend.ReportError(8086, _
                                             StringTable.GetString(136178), _
                                             StringTable.GetString(136288), _
                                             System.DateTime.Now)
                        Catch ex As UnauthorizedAccessException
                            _objSend.ReportError(8087, _
                                             StringTable.GetString(136310), _
                                             StringTable.GetString(136406), _
                                             System.DateTime.Now)
                        Catch ex As NotSupportedException
                            _objSend.ReportError(8088, _
                                             StringTable.GetString(136428), _
                                             StringTable.GetString(136546), _
                                             System.DateTime.Now)
                        Catch ex As Security.SecurityException
                            _objSend.ReportError(8089, _
                                             StringTable.GetString(136568), _
                                             StringTable.GetString(136676), _
                                             System.DateTime.Now)
                        End Try

                        'Check to see if any of the above caused an error
                        If _objSend.CurrentErrorCode > 0 Then
                            Exit Sub
                        End If

                        'Check to see if any data was read in
                        If strFileLines.GetUpperBound(0) > 0 Then
                            Dim i As Integer = 0
                            'File read OK
                            For i = 0 To strFileLines.GetUpperBound(0)
                                Dim strLine As String = ""
                                Dim strParameter As String = ""
                                Dim strValue As String = ""

                                If strFileLines(i).Length > 0 Then
                                    If strFileLines(i).Contains(StringTable.GetString(136698)) Then
                                        Dim arrSplittedText() As String

                                        ' The first piece is the property name. The remaining
                                        ' pieces are joined back together below, so a value
                                        ' containing the split character is not cut short.
                                        arrSplittedText = strFileLines(i).Split(StringTable.GetString(136704).ToCharArray())

                                        strParameter = arrSplittedText(0)

                                        'Cycle through the array to add in values
                                        'except to the first element of the array since it indicates the parameter being used
                                        Dim x As Integer = 0
                                        For x = 1 To arrSplittedText.GetUpperBound(0)
                                            If x > 1 Then strValue += StringTable.GetString(136710)
                                            strValue += arrSplittedText(x)
                                        Next
                                    End If

                                    ' Only lines containing this marker get the replacements below
                                    ' and may continue onto following lines.
                                    If strFileLines(i).ToUpper().Contains(StringTable.GetString(136716)) Then
                                        strValue = strValue.Replace(StringTable.GetString(136770), StringTable.GetString(136780)).Replace(StringTable.GetString(136786), StringTable.GetString(136796))
                                        Dim blnValueComplete As Boolean = True

                                        'Check to see if the value continues on the next line
                                        If strValue.EndsWith(StringTable.GetString(136802)) = True Then
                                            'Remove the continuation character
                                            strValue = Left(strValue, strValue.Length - 1)
                                            blnValueComplete = False
                                        End If

                                        Do While Not blnValueComplete
                                            ' Advancing i here consumes the continuation lines, so
                                            ' the For loop does not process them again.
                                            i += 1
                                            'Add in the value read
                                            strValue += strFileLines(i).Replace(StringTable.GetString(136808), StringTable.GetString(136818)) _
                                                        .Replace(StringTable.GetString(136824), StringTable.GetString(136834))

                                            'Check to see if the value continues on the next line
                                            If strValue.EndsWith(StringTable.GetString(136840)) = True Then
                                                'Remove the continuation character
                                                strValue = Left(strValue, strValue.Length - 1)
                                                blnValueComplete = False
                                            Else
                                                blnValueComplete = True
                                            End If
                                        Loop

                                        ' Properties whose names start with one of these prefixes
                                        ' get objParameters._header in front of their value.
                                        If strParameter.ToUpper().StartsWith(StringTable.GetString(136846)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(136874)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(136902)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(136922)) Then
                                            strLine = strParameter + StringTable.GetString(136942) + _
                                                _objSend._AddControlCharacters(objParameters._header + strValue)
                                        Else
                                            strLine = strParameter + StringTable.GetString(136948) + _
                                                _objSend._AddControlCharacters(strValue)
                                        End If
                                    Else
                                        ' Without the marker, no replacement or line joining is
                                        ' done; only the prefixed properties are rebuilt.
                                        If strParameter.ToUpper().StartsWith(StringTable.GetString(136954)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(136982)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(137010)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(137030)) Then
                                            strLine = strParameter + StringTable.GetString(137050) + _
                                                _objSend._AddControlCharacters(objParameters._header + strValue)
                                        Else
                                            strLine = strFileLines(i)
                                        End If
                                    End If
                                Else
                                    strLine = strFileLines(i)
                                End If
                                ' Every output line, rebuilt or copied, ends with the same
                                ' terminator string.
                                strContents = strContents + strLine + StringTable.GetString(137108)
                            Next
                        Else
                            'Error in reading information from file
                            _objSend.ReportError(8090, _
                                                StringTable.GetString(137116), _
                                                StringTable.GetString(137166), _
                                                System.DateTime.Now)
                            Exit Sub
                        End If
                    Else
                        'Get the text from the file
                        Try
                            strContents = File.ReadAllText(objParameters.FilePath)
                        Catch ex As ArgumentException
                            _objSend.ReportError(8082, _
                                             StringTable.GetString(137188), _
                                             StringTable.GetString(137246), _
                                             System.DateTime.Now)
                        Catch ex As PathTooLongException
                            _objSend.ReportError(8083, _
                                             StringTable.GetString(137268), _
                                             StringTable.GetString(137430), _
                                             System.DateTime.Now)
                        Catch ex As DirectoryNotFoundException
                            _objSend.ReportError(8084, _
                                             StringTable.GetString(137452), _
                                             StringTable.GetString(137552), _
                                             System.DateTime.Now)
                        Catch ex As FileNotFoundException
                            _objSend.ReportError(8085, _
                                             StringTable.GetString(137574) + objParameters.FilePath + StringTable.GetString(137638), _
                                             StringTable.GetString(137664), _
                                             System.DateTime.Now)
                        Catch ex As IOException
                            _objSend.ReportError(8086, _
                                             StringTable.GetString(137686), _
                                             StringTable.GetString(137796), _
                                             System.DateTime.Now)
                        Catch ex As UnauthorizedAccessException
                            _objSend.ReportError(8087, _
                                             StringTable.GetString(137818), _
                                             StringTable.GetString(137914), _
                                             System.DateTime.Now)
                        Catch ex As NotSupportedException
                            _objSend.ReportError(8088, _
                                             StringTable.GetString(137936), _
                                             StringTable.GetString(138054), _
                                             System.DateTime.Now)
                        Catch ex As Security.SecurityException
                            _objSend.ReportError(8089, _
                                             StringTable.GetString(138076), _
                                             StringTable.GetString(138184), _
                                             System.DateTime.Now)
                        End Try

                        'Check to see if any of the above caused an error
                        If _objSend.CurrentErrorCode > 0 Then
                            Exit Sub
                        End If
                    End If

                    ' Content that is empty after removing this string and trimming is reported as
                    ' blank (error 8090) and is not sent.
                    If strContents.Replace(StringTable.GetString(138206), "").Trim.Length > 0 Then
                        'Create the vCalendar message
                        objParameters._fileResult = _objSend._SendCalendar(strContents, _
                            objParameters.Destination, objParameters._validity, _
                            objParameters._acknowledge)
                    Else
                        'Log a text that there was a blank file
                        _objSend.ReportError(8090, _
                                            StringTable.GetString(138214), _
                                            StringTable.GetString(138264), _
                                            System.DateTime.Now)
                        Exit Sub
                    End If
                Else
                    'File not found
                    _objSend.ReportError(8091, StringTable.GetString(138286) + objParameters.FilePath + _
                                     StringTable.GetString(138322), StringTable.GetString(138348), System.DateTime.Now)
                    Exit Sub
                End If
            Else
                'File provided is not a CAL file
                _objSend.ReportError(8092, _
                                    StringTable.GetString(138370), _
                                    StringTable.GetString(138428), _
                                    System.DateTime.Now)
                Exit Sub
            End If

            'Check to see if the file was sent
            If objParameters._fileResult.Trim.Length <= 0 Then
                'An error has taken place
                If _objSend.ErrorCode = 0 AndAlso _objSend.CurrentErrorCode = 0 Then
                    ' Makes sure an unsent file always leaves an error: 8094 is used when the
                    ' engine recorded none.
                    _objSend.ErrorCode = 8094
                    _objSend.ErrorMessage = StringTable.GetString(138450)
                End If
                If _objSend.ErrorCode > 0 Then
                    _objSend.ReportError(_objSend.ErrorCode, _objSend.ErrorMessage, StringTable.GetString(138504), System.DateTime.Now)
                End If
            Else
                objParameters._succeeded = True
            End If
        Catch ex As Exception
            _objSMS._logWriter.WriteTimestampedLine(StringTable.GetString(138526) + ex.Message, System.DateTime.Now)
        Finally
            objParameters.IsPending = False
            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    'This sub will add calendar files to the SMS queue
    Private Sub _SendCalFileToQueueCallback(ByVal state As Object, _
                                            ByVal timedOut As Boolean)
        ' Queue counterpart of _SendCalFileCallback. It reads and rebuilds the file the same way,
        ' but checks Destination and adds the content to objQueue; its result is _messageId.
        Dim strFileLines() As String = Nothing

        Dim objParameters As FileSendRequest = DirectCast(state, FileSendRequest)

        Dim strContents As String = ""

        Try
            If objParameters.Destination.Length <= 0 Then
                _objSend.ReportError(8023, StringTable.GetString(138590), StringTable.GetString(138668), System.DateTime.Now)
                Exit Sub
            End If

            'Get the vCalendar file contents
            If objParameters.FilePath.Length > 0 AndAlso _
                objParameters.FilePath.ToUpper().EndsWith(StringTable.GetString(138690)) Then
                If File.Exists(objParameters.FilePath) = True Then
                    If String.Compare(_objSend.BaseTag, _objSend.LastTag, True) = 0 Then
                        Try
                            strFileLines = File.ReadAllLines(objParameters.FilePath)
                        Catch ex As ArgumentException
                            _objSend.ReportError(8082, _
                                             StringTable.GetString(138702), _
                                             StringTable.GetString(138760), _
                                             System.DateTime.Now)
                        Catch ex As PathTooLongException
                            _objSend.ReportError(8083, _
                                             StringTable.GetString(138782), _
                                             StringTable.GetString(138944), _
                                             System.DateTime.Now)
                        Catch ex As DirectoryNotFoundException
                            _objSend.ReportError(8084, _
                                             StringTable.GetString(138966), _
                                             StringTable.GetString(139066), _
                                             System.DateTime.Now)
                        Catch ex As FileNotFoundException
                            _objSend.ReportError(8085, _
                                             StringTable.GetString(139088) + objParameters.FilePath + StringTable.GetString(139152), _
                                             StringTable.GetString(139178), _
                                             System.DateTime.Now)
                        Catch ex As IOException
                            _objSend.ReportError(8086, _
                                             StringTable.GetString(139200), _
                                             StringTable.GetString(139310), _
                                             System.DateTime.Now)
                        Catch ex As UnauthorizedAccessException
                            _objSend.ReportError(8087, _
                                             StringTable.GetString(139332), _
                                             StringTable.GetString(139428), _
                                             System.DateTime.Now)
                        Catch ex As NotSupportedException
                            _objSend.ReportError(8088, _
                                             StringTable.GetString(139450), _
                                             StringTable.GetString(139568), _
                                             System.DateTime.Now)
                        Catch ex As Security.SecurityException
                            _objSend.ReportError(8089, _
                                             StringTable.GetString(139590), _
                                             StringTable.GetString(139698), _
                                             System.DateTime.Now)
                        End Try

                        'Check to see if any of the above caused an error
                        If _objSend.CurrentErrorCode > 0 Then
                            Exit Sub
                        End If

                        'Check to see if any data was read in
                        If strFileLines.GetUpperBound(0) > 0 Then
                            Dim i As Integer = 0
                            'File read OK
                            For i = 0 To strFileLines.GetUpperBound(0)
                                Dim strLine As String = ""
                                Dim strParameter As String = ""
                                Dim strValue As String = ""

                                If strFileLines(i).Length > 0 Then
                                    If strFileLines(i).Contains(StringTable.GetString(139720)) Then
                                        Dim arrSplittedText() As String

                                        arrSplittedText = strFileLines(i).Split(StringTable.GetString(139726).ToCharArray())

                                        strParameter = arrSplittedText(0)

                                        'Cycle through the array to add in values
                                        'except to the first element of the array since it indicates the parameter being used
                                        Dim x As Integer = 0
                                        For x = 1 To arrSplittedText.GetUpperBound(0)
                                            If x > 1 Then strValue += StringTable.GetString(139732)
                                            strValue += arrSplittedText(x)
                                        Next
                                    End If

                                    If strFileLines(i).ToUpper().Contains(StringTable.GetString(139738)) Then
                                        strValue = strValue.Replace(StringTable.GetString(139792), StringTable.GetString(139802)).Replace(StringTable.GetString(139808), StringTable.GetString(139818))
                                        Dim blnValueComplete As Boolean = True

                                        'Check to see if the value continues on the next line
                                        If strValue.EndsWith(StringTable.GetString(139824)) = True Then
                                            'Remove the continuation character
                                            strValue = Left(strValue, strValue.Length - 1)
                                            blnValueComplete = False
                                        End If

                                        Do While Not blnValueComplete
                                            i += 1
                                            'Add in the value read
                                            strValue += strFileLines(i).Replace(StringTable.GetString(139830), StringTable.GetString(139840)) _
                                                        .Replace(StringTable.GetString(139846), StringTable.GetString(139856))

                                            'Check to see if the value continues on the next line
                                            If strValue.EndsWith(StringTable.GetString(139862)) = True Then
                                                'Remove the continuation character
                                                strValue = Left(strValue, strValue.Length - 1)
                                                blnValueComplete = False
                                            Else
                                                blnValueComplete = True
                                            End If
                                        Loop

                                        If strParameter.ToUpper().StartsWith(StringTable.GetString(139868)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(139896)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(139924)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(139944)) Then
                                            strLine = strParameter + StringTable.GetString(139964) + _
                                                _objSend._AddControlCharacters(objParameters._header + strValue)
                                        Else
                                            strLine = strParameter + StringTable.GetString(139970) + _
                                                _objSend._AddControlCharacters(strValue)
                                        End If
                                    Else
                                        If strParameter.ToUpper().StartsWith(StringTable.GetString(139976)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(140004)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(140032)) _
                                           OrElse strParameter.ToUpper().StartsWith(StringTable.GetString(140052)) Then
                                            strLine = strParameter + StringTable.GetString(140072) + _
                                                _objSend._AddControlCharacters(objParameters._header + strValue)
                                        Else
                                            strLine = strFileLines(i)
                                        End If
                                    End If
                                Else
                                    strLine = strFileLines(i)
                                End If
                                strContents = strContents + strLine + StringTable.GetString(140130)
                            Next
                        Else
                            'Error in reading information from file
                            _objSend.ReportError(8090, _
                                                StringTable.GetString(140138), _
                                                StringTable.GetString(140188), _
                                                System.DateTime.Now)
                            Exit Sub
                        End If
                    Else
                        'Get the text from the file
                        Try
                            strContents = File.ReadAllText(objParameters.FilePath)
                        Catch ex As ArgumentException
                            _objSend.ReportError(8082, _
                                             StringTable.GetString(140210), _
                                             StringTable.GetString(140268), _
                                             System.DateTime.Now)
                        Catch ex As PathTooLongException
                            _objSend.ReportError(8083, _
                                             StringTable.GetString(140290), _
                                             StringTable.GetString(140452), _
                                             System.DateTime.Now)
                        Catch ex As DirectoryNotFoundException
                            _objSend.ReportError(8084, _
                                             StringTable.GetString(140474), _
                                             StringTable.GetString(140574), _
                                             System.DateTime.Now)
                        Catch ex As FileNotFoundException
                            _objSend.ReportError(8085, _
                                             StringTable.GetString(140596) + objParameters.FilePath + StringTable.GetString(140660), _
                                             StringTable.GetString(140686), _
                                             System.DateTime.Now)
                        Catch ex As IOException
                            _objSend.ReportError(8086, _
                                             StringTable.GetString(140708), _
                                             StringTable.GetString(140818), _
                                             System.DateTime.Now)
                        Catch ex As UnauthorizedAccessException
                            _objSend.ReportError(8087, _
                                             StringTable.GetString(140840), _
                                             StringTable.GetString(140936), _
                                             System.DateTime.Now)
                        Catch ex As NotSupportedException
                            _objSend.ReportError(8088, _
                                             StringTable.GetString(140958), _
                                             StringTable.GetString(141076), _
                                             System.DateTime.Now)
                        Catch ex As Security.SecurityException
                            _objSend.ReportError(8089, _
                                             StringTable.GetString(141098), _
                                             StringTable.GetString(141206), _
                                             System.DateTime.Now)
                        End Try

                        'Check to see if any of the above caused an error
                        If _objSend.CurrentErrorCode > 0 Then
                            Exit Sub
                        End If
                    End If

                    If strContents.Replace(StringTable.GetString(141228), "").Trim.Length > 0 Then
                        'Create the vCalendar message
                        'and submit it to the SMS queue
                        objParameters._messageId = _objSMS.objQueue._AddItemToQueue(objParameters.Destination, _
                            strContents, objParameters._priority, _
                            objParameters._validity, objParameters._acknowledge)
                        ' Successful queuing leaves here, so reaching the lines below means the
                        ' content was blank.
                        Exit Sub
                    End If

                    'Log a text that there was a blank file
                    _objSend.ReportError(8090, _
                                        StringTable.GetString(141236), _
                                        StringTable.GetString(141286), _
                                        System.DateTime.Now)
                    Exit Sub
                End If

                'File not found
                _objSend.ReportError(8091, StringTable.GetString(141308) + objParameters.FilePath + _
                                 StringTable.GetString(141344), StringTable.GetString(141370), System.DateTime.Now)
                ' Leaving here means the not-a-CAL-file report below is reached only when the path
                ' is empty or lacks the expected ending.
                Exit Sub
            End If

            'File provided is not a CAL file
            _objSend.ReportError(8092, _
                                StringTable.GetString(141392), _
                                StringTable.GetString(141450), _
                                System.DateTime.Now)
        Catch ex As Exception
            _objSMS._logWriter.WriteTimestampedLine(StringTable.GetString(141472) + ex.Message, System.DateTime.Now)
        Finally
            objParameters.IsPending = False
            _objSend.ResponseSignal.Set()
        End Try
    End Sub

    'Will check to see if there are any errors that needs to be thrown out
    Private Sub _CheckForError()
        ' There is one exception type per engine ErrorType value; an empty or unmatched ErrorType
        ' throws nothing. Setters call this after storing or clearing their field, so a throw
        ' leaves the field already changed.
        If _objSend.PendingErrorType.Length > 0 Then
            Select Case _objSend.PendingErrorType.ToUpper()
                Case StringTable.GetString(141550)
                    Throw New GeneralException(StringTable.GetString(141568) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141584) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141592)
                    Throw New SMSSendException(StringTable.GetString(141610) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141626) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141634)
                    Throw New SMSReadException(StringTable.GetString(141652) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141668) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141676)
                    Throw New SMSDeleteException(StringTable.GetString(141698) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141714) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141722)
                    Throw New WapPushException(StringTable.GetString(141740) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141756) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141764)
                    Throw New vCardException(StringTable.GetString(141778) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141794) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141802)
                    Throw New vCalendarException(StringTable.GetString(141824) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141840) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141848)
                    Throw New SmartMessageException(StringTable.GetString(141876) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141892) + _objSend.CurrentErrorText)
                Case StringTable.GetString(141900)
                    Throw New PictureSMSException(StringTable.GetString(141932) + _objSend.CurrentErrorCode.ToString() + StringTable.GetString(141948) + _objSend.CurrentErrorText)
            End Select
        End If
    End Sub

    'Will send a pre-created vCalendar file
    Private Class FileSendRequest
        'The launched thread is done when the value of this variable is False.
        Friend IsPending As Boolean = True

        'This should be the path to a CAL file that 
        'will be sent to the SMS center
        Friend FilePath As String = ""

        Friend Destination As String = ""

        Friend _succeeded As Boolean = False

        Friend _fileResult As String = ""

        Friend _priority As Integer

        Friend _messageId As String

        Friend _validity As Integer

        Friend _acknowledge As Boolean = False

        ''' <summary>
        ''' Text placed in front of the values of the selected properties when a file is rebuilt
        ''' line by line.
        ''' </summary>
        Friend _header As String = StringTable.GetString(142022)

        Public Sub New(ByVal Destination As String, ByVal CalFilePath As String, _
                ByVal Validity As Integer, _
                ByVal Acknowledge As Boolean, _
                Optional ByVal Priority As Integer = QueuePriority.Normal)

            Me.Destination = Destination
            FilePath = CalFilePath

            _validity = Validity
            _acknowledge = Acknowledge

            _priority = Priority

        End Sub
    End Class

    'User class to send calendars to the SMS center
    Partial Private Class SendRequest
        'The launched thread is done when the value of this variable is False.
        Friend IsPending As Boolean

        ''' <summary>
        ''' Nothing (Date's default) means unset here. _GetCalContents may fill in EndTime and
        ''' Duration.
        ''' </summary>
        Friend StartTime As Date
        Friend EndTime As Date
        Friend Duration As String

        Friend Description As String
        Friend Summary As String

        Friend Destination As String

        Friend _validity As Integer

        Friend Location As String

        ''' <summary>
        ''' Prepended to Description and Summary when BaseTag equals LastTag.
        ''' </summary>
        Friend _prefix As String

        Friend _succeeded As Boolean

        Friend _priority As Integer

        Friend _queueId As String

        Friend _acknowledge As Boolean

        Friend _response As String

        Public Sub New(ByVal Destination As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date, _
                ByVal EventDuration As String, ByVal Description As String, ByVal Summary As String, _
                ByVal Location As String, ByVal Validity As Integer, ByVal Acknowledge As Boolean, _
                Optional ByVal Priority As Integer = QueuePriority.Normal)

            Me.Destination = Destination
            StartTime = StartDateTime
            EndTime = EndDateTime
            Duration = EventDuration
            Me.Description = Description
            Me.Summary = Summary
            Me.Location = Location

            _validity = Validity
            _acknowledge = Acknowledge
            _priority = Priority

            _prefix = StringTable.GetString(142022)
            _response = ""
            _queueId = ""
            IsPending = True
        End Sub
    End Class

#End Region

End Class

End Namespace
