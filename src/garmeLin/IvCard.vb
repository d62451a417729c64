' A vCard contact built from a destination, name parts, phones, email, URL, job details, separate
' home and business addresses, and a comment. It is sent from these properties or from a named
' vCard file, either directly or through the queue with an optional priority, and every send
' returns a String.
Namespace garmeLin
Public Interface IvCard
    Property Destination() As String
    Property FirstName() As String
    Property MiddleName() As String
    Property LastName() As String
    Property HomePhone() As String
    Property BusinessPhone() As String
    Property MobilePhone() As String
    Property Email() As String
    Property URL() As String
    Property JobTitle() As String
    Property Company() As String
    ''' <summary>
    ''' Home and business addresses each use the same five string parts: street, city, state, ZIP
    ''' and country.
    ''' </summary>
    Property HomeAddressStreet() As String
    Property HomeAddressCity() As String
    Property HomeAddressState() As String
    Property HomeAddressZIP() As String
    Property HomeAddressCountry() As String
    Property BusinessAddressStreet() As String
    Property BusinessAddressCity() As String
    Property BusinessAddressState() As String
    Property BusinessAddressZIP() As String
    Property BusinessAddressCountry() As String
    Property Comment() As String
    Function Send() As String
    ''' <summary>
    ''' SendFile takes a vCard file name and does not use the properties above.
    ''' </summary>
    Function SendFile(ByVal vCardFile As String) As String
    Function SendToQueue() As String
    Function SendToQueue(ByVal Priority As QueuePriority) As String
    Function SendFileToQueue(ByVal vCardFile As String) As String
    Function SendFileToQueue(ByVal vCardFile As String, ByVal Priority As QueuePriority) As String
End Interface
End Namespace
