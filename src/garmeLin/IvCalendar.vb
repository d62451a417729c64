' A vCalendar event built from a destination, start and end times, a duration, a description, a
' summary and a location. It is sent from these properties or from a named file, either directly
' or through the queue with an optional priority, and every send returns a String.
Namespace garmeLin
Public Interface IvCalendar
    Property Destination() As String
    Property StartDateTime() As DateTime
    Property EndDateTime() As DateTime
    ''' <summary>
    ''' EventDuration is a String, even though the start and end are DateTime values.
    ''' </summary>
    Property EventDuration() As String
    Property Description() As String
    Property Summary() As String
    Property Location() As String
    Function Send() As String
    Function SendToQueue() As String
    Function SendToQueue(ByVal Priority As QueuePriority) As String
    ''' <summary>
    ''' The SendFile variants take a vCalendar file name in place of the properties above.
    ''' </summary>
    Function SendFile(ByVal vCalendarFile As String) As String
    Function SendFileToQueue(ByVal vCalendarFile As String) As String
    Function SendFileToQueue(ByVal vCalendarFile As String, ByVal Priority As QueuePriority) As String
End Interface
End Namespace
