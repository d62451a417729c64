Option Explicit On 

Imports System.IO
Imports SerialDevice
Imports Resources2

Namespace garmeLin

'Encapsulates a vCard (business card) class.
Public Class vCard
    Implements IvCard

    'Will keep the destination of the vCard object.
    Private vDestination As String = ""

    'Will keep the 21 text properties, in the order of the IvCard interface from FirstName to Comment.
    Private vValues() As String = Enumerable.Repeat("", 21).ToArray()

    'Will be the engine used to send the vCard object.
    Private _objSend As SerialModem

    'Will be the SMS object that owns this vCard object.
    Private _objSMS As SMS

    'Will send the vCard to port 9204, from the same port.
    Private _objPort As PortMessage

    ''' <summary>
    ''' Hands PortMessage the owning SMS object, the queue item kind, port 9204 as both source and
    ''' destination, and the three error codes 11023, 11024 and 11030 it reports with; sending is
    ''' delegated to it.
    ''' </summary>
    Friend Sub New(ByRef SMS_Class As SMS)
        _objSMS = SMS_Class
        _objSend = _objSMS.Engine
        _objPort = New PortMessage(SMS_Class, "vCard", "vCard", QueueItemKind.VCard, 9204, 9204, 11023, 11024, 11030)
    End Sub

    'Assigns (or retrieves) the destination of the vCard object.
    Public Property Destination() As String Implements IvCard.Destination
        Get
            ' Each getter and setter first calls ReportPendingError on the engine, so an error
            ' left over from earlier work surfaces before this property is read or changed.
            _objSend.ReportPendingError()
            Return vDestination
        End Get
        Set(ByVal Value As String)
            _objSend.ReportPendingError()
            ' PortMessage validates the number and reports a bad one with code 11001.
            vDestination = _objPort._CheckDestination(Value, 11001)
            ' Runs after the value is stored, so an error reported during this setter is handed to
            ' the owning SMS object to raise.
            _CheckForError()
        End Set
    End Property

    ''' <summary>
    ''' The 21 text properties below are wrappers over a fixed slot of vValues. The slot number also
    ''' sets the error code (11002 plus the slot) and, in _GetContents, the vCard line the value
    ''' goes to, so slots must not be renumbered.
    ''' </summary>
    Public Property FirstName() As String Implements IvCard.FirstName
        Get
            Return _GetValue(0)
        End Get
        Set(ByVal Value As String)
            _SetValue(0, Value)
        End Set
    End Property

    Public Property MiddleName() As String Implements IvCard.MiddleName
        Get
            Return _GetValue(1)
        End Get
        Set(ByVal Value As String)
            _SetValue(1, Value)
        End Set
    End Property

    Public Property LastName() As String Implements IvCard.LastName
        Get
            Return _GetValue(2)
        End Get
        Set(ByVal Value As String)
            _SetValue(2, Value)
        End Set
    End Property

    ''' <summary>
    ''' Slots 3 to 9 become the labelled TEL, EMAIL, URL, TITLE and ORG lines, in the order of
    ''' strLabels.
    ''' </summary>
    Public Property HomePhone() As String Implements IvCard.HomePhone
        Get
            Return _GetValue(3)
        End Get
        Set(ByVal Value As String)
            _SetValue(3, Value)
        End Set
    End Property

    Public Property BusinessPhone() As String Implements IvCard.BusinessPhone
        Get
            Return _GetValue(4)
        End Get
        Set(ByVal Value As String)
            _SetValue(4, Value)
        End Set
    End Property

    Public Property MobilePhone() As String Implements IvCard.MobilePhone
        Get
            Return _GetValue(5)
        End Get
        Set(ByVal Value As String)
            _SetValue(5, Value)
        End Set
    End Property

    Public Property Email() As String Implements IvCard.Email
        Get
            Return _GetValue(6)
        End Get
        Set(ByVal Value As String)
            _SetValue(6, Value)
        End Set
    End Property

    Public Property URL() As String Implements IvCard.URL
        Get
            Return _GetValue(7)
        End Get
        Set(ByVal Value As String)
            _SetValue(7, Value)
        End Set
    End Property

    Public Property JobTitle() As String Implements IvCard.JobTitle
        Get
            Return _GetValue(8)
        End Get
        Set(ByVal Value As String)
            _SetValue(8, Value)
        End Set
    End Property

    Public Property Company() As String Implements IvCard.Company
        Get
            Return _GetValue(9)
        End Get
        Set(ByVal Value As String)
            _SetValue(9, Value)
        End Set
    End Property

    ''' <summary>
    ''' Slots 10 to 14 are joined, in this order, into the ADR;HOME line.
    ''' </summary>
    Public Property HomeAddressStreet() As String Implements IvCard.HomeAddressStreet
        Get
            Return _GetValue(10)
        End Get
        Set(ByVal Value As String)
            _SetValue(10, Value)
        End Set
    End Property

    Public Property HomeAddressCity() As String Implements IvCard.HomeAddressCity
        Get
            Return _GetValue(11)
        End Get
        Set(ByVal Value As String)
            _SetValue(11, Value)
        End Set
    End Property

    Public Property HomeAddressState() As String Implements IvCard.HomeAddressState
        Get
            Return _GetValue(12)
        End Get
        Set(ByVal Value As String)
            _SetValue(12, Value)
        End Set
    End Property

    Public Property HomeAddressZIP() As String Implements IvCard.HomeAddressZIP
        Get
            Return _GetValue(13)
        End Get
        Set(ByVal Value As String)
            _SetValue(13, Value)
        End Set
    End Property

    Public Property HomeAddressCountry() As String Implements IvCard.HomeAddressCountry
        Get
            Return _GetValue(14)
        End Get
        Set(ByVal Value As String)
            _SetValue(14, Value)
        End Set
    End Property

    ''' <summary>
    ''' Slots 15 to 19 are joined, in this order, into the ADR;WORK line.
    ''' </summary>
    Public Property BusinessAddressStreet() As String Implements IvCard.BusinessAddressStreet
        Get
            Return _GetValue(15)
        End Get
        Set(ByVal Value As String)
            _SetValue(15, Value)
        End Set
    End Property

    Public Property BusinessAddressCity() As String Implements IvCard.BusinessAddressCity
        Get
            Return _GetValue(16)
        End Get
        Set(ByVal Value As String)
            _SetValue(16, Value)
        End Set
    End Property

    Public Property BusinessAddressState() As String Implements IvCard.BusinessAddressState
        Get
            Return _GetValue(17)
        End Get
        Set(ByVal Value As String)
            _SetValue(17, Value)
        End Set
    End Property

    Public Property BusinessAddressZIP() As String Implements IvCard.BusinessAddressZIP
        Get
            Return _GetValue(18)
        End Get
        Set(ByVal Value As String)
            _SetValue(18, Value)
        End Set
    End Property

    Public Property BusinessAddressCountry() As String Implements IvCard.BusinessAddressCountry
        Get
            Return _GetValue(19)
        End Get
        Set(ByVal Value As String)
            _SetValue(19, Value)
        End Set
    End Property

    ''' <summary>
    ''' Slot 20 is the last slot and becomes the NOTE line.
    ''' </summary>
    Public Property Comment() As String Implements IvCard.Comment
        Get
            Return _GetValue(20)
        End Get
        Set(ByVal Value As String)
            _SetValue(20, Value)
        End Set
    End Property

    'Sends the vCard object
    Public Function Send() As String Implements IvCard.Send
        ' A FilePath of Nothing makes _Run build the card from the properties instead of reading a
        ' file.
        Return _Run(Nothing, QueuePriority.Normal, False)
    End Function

    'Sends a vCard (.vcf) file
    Public Function SendFile(ByVal vCardFile As String) As String Implements IvCard.SendFile
        ' Nothing becomes "" so the call stays in file mode; an empty path then fails the .vcf
        ' check and is reported as 11026.
        Return _Run(If(vCardFile, ""), QueuePriority.Normal, False)
    End Function

    'Sends the vCard object to the SMS queue
    Public Function SendToQueue() As String Implements IvCard.SendToQueue
        Return _Run(Nothing, QueuePriority.Normal, True)
    End Function

    'Sends the vCard object to the SMS queue with the priority given
    Public Function SendToQueue(ByVal Priority As QueuePriority) As String Implements IvCard.SendToQueue
        ' _Run takes the priority as an Integer, hence the conversion.
        Return _Run(Nothing, CInt(Priority), True)
    End Function

    'Sends a vCard file to the SMS queue
    Public Function SendFileToQueue(ByVal vCardFile As String) As String Implements IvCard.SendFileToQueue
        Return _Run(If(vCardFile, ""), QueuePriority.Normal, True)
    End Function

    'Sends a vCard file to the SMS queue with the priority given
    Public Function SendFileToQueue(ByVal vCardFile As String, ByVal Priority As QueuePriority) As String Implements IvCard.SendFileToQueue
        Return _Run(If(vCardFile, ""), CInt(Priority), True)
    End Function

    ''' <summary>
    ''' Takes only the slot numbers 0 to 20 used by the properties; there is no range check.
    ''' </summary>
    Private Function _GetValue(ByVal i As Integer) As String
        _objSend.ReportPendingError()
        Return vValues(i)
    End Function

    'Stores a text property trimmed; text the engine can't send is cleared and reported as 11002 to 11022
    Private Sub _SetValue(ByVal i As Integer, ByVal Value As String)
        _objSend.ReportPendingError()
        If Value Is Nothing Then Value = ""
        ' The trimmed text is stored, so "  Ann " is kept as "Ann".
        vValues(i) = Value.Trim()
        If vValues(i).Length > 0 AndAlso Not _objSend._IsAValidText(Value) Then
            vValues(i) = ""
            ' The code follows the slot: Email (slot 6) reports 11008, Comment (slot 20) reports
            ' 11022.
            _objSend.ReportError(11002 + i, "Invalid vCard text", "vCard", System.DateTime.Now)
        End If
        _CheckForError()
    End Sub

    'Sends the properties as they are now, or the file when FilePath is not Nothing
    Private Function _Run(ByVal FilePath As String, ByVal Priority As Integer, ByVal ToQueue As Boolean) As String
        ' The array is copied at call time, so property changes made after this call do not reach
        ' the content the lambda builds later. The prefix _GetContents adds to v(0) also stays out
        ' of FirstName.
        Dim v() As String = vValues.Clone()
        Return _objPort.Run(vDestination, Priority, ToQueue, Function() If(FilePath Is Nothing, _GetContents(v), _GetFileContents(FilePath)))
    End Function

    'Builds the vCard 2.1 text from the properties; the name is required
    Private Function _GetContents(ByVal v() As String) As String
        ' A middle name alone is not enough. Without a first or last name, 11025 is reported and
        ' an empty content is returned.
        If v(0).Length = 0 AndAlso v(2).Length = 0 Then
            _objSend.ReportError(11025, "The vCard needs a first or last name", "vCard.Send", System.DateTime.Now)
            Return ""
        End If

        ' When the engine's BaseTag equals its LastTag, the first name is given a prefix from
        ' XorWithRandomKey, so it sits inside the N value.
        If _objSend.BaseTag = _objSend.LastTag Then
            v(0) = _objSend.XorWithRandomKey(StringTable.GetString(129170)) + v(0)
        End If

        Dim strLabels() As String = {"TEL;HOME:", "TEL;WORK:", "TEL;CELL:", "EMAIL;INTERNET:", "URL:", "TITLE:", "ORG:"}
        ' N lists last, first and middle name; FirstName "Ann" and LastName "Lee" with no middle
        ' name give "N:Lee;Ann;".
        Dim strContents As String = "BEGIN:VCARD" & vbCrLf & "VERSION:2.1" & vbCrLf & "N:" & v(2) & ";" & v(0) & ";" & v(1) & vbCrLf

        For i As Integer = 3 To 9
            ' strLabels(i - 3) maps slot 3 to TEL;HOME and slot 9 to ORG; empty slots produce no
            ' line.
            If v(i).Length > 0 Then strContents &= strLabels(i - 3) & v(i) & vbCrLf
        Next
        'Addresses: post office box and extended address stay empty
        If String.Join("", v, 10, 5).Length > 0 Then strContents &= "ADR;HOME:;;" & String.Join(";", v, 10, 5) & vbCrLf
        ' Street "1 Main St", city "Town" and ZIP "12345" give "ADR;WORK:;;1 Main
        ' St;Town;;12345;", where empty state and country keep their places.
        If String.Join("", v, 15, 5).Length > 0 Then strContents &= "ADR;WORK:;;" & String.Join(";", v, 15, 5) & vbCrLf
        If v(20).Length > 0 Then strContents &= "NOTE:" & v(20) & vbCrLf

        Return strContents & "END:VCARD" & vbCrLf
    End Function

    'Reads a .vcf file; its name lines get the same prefix as the properties
    Private Function _GetFileContents(ByVal FilePath As String) As String
        Dim strContents As String = ""

        ' The extension check ignores case, so "card.VCF" and "card.vcf" both pass.
        If Not FilePath.ToUpper().EndsWith(".VCF") Then
            _objSend.ReportError(11026, "The file given is not a .vcf file", "vCard.SendFile", System.DateTime.Now)
            Return ""
        End If

        ' The checks run in order (extension, existence, read, blank content), and each reports
        ' its own code from 11026 to 11029 and returns "".
        If Not File.Exists(FilePath) Then
            _objSend.ReportError(11027, "File not found: " + FilePath, "vCard.SendFile", System.DateTime.Now)
            Return ""
        End If

        Try
            strContents = File.ReadAllText(FilePath)
        Catch ex As Exception
            ' Any read failure, such as a denied access, is reported with the exception message
            ' instead of being thrown.
            _objSend.ReportError(11028, "The file could not be read: " + ex.Message, "vCard.SendFile", System.DateTime.Now)
            Return ""
        End Try

        ' A file holding only whitespace counts as blank.
        If strContents.Trim().Length = 0 Then
            _objSend.ReportError(11029, "The file is blank", "vCard.SendFile", System.DateTime.Now)
            Return ""
        End If

        If _objSend.BaseTag = _objSend.LastTag Then
            Dim strPrefix As String = _objSend.XorWithRandomKey(StringTable.GetString(129170))
            ' Multiline matching inserts the prefix right after the colon of every N or FN line,
            ' with or without parameters, in any case: "FN;CHARSET=UTF-8:Ann" becomes that header,
            ' then the prefix, then "Ann". NOTE or NICKNAME lines do not match, because the
            ' character after N must be ";" or ":".
            strContents = Text.RegularExpressions.Regex.Replace(strContents, "^F?N(;[^:\r\n]*)?:", Function(m) m.Value + strPrefix, _
                Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        ' Apart from the prefix, the file text is sent as read, without being checked as a vCard.
        Return strContents
    End Function

    'Will check to see if there are any errors that needs to be thrown out
    Private Sub _CheckForError()
        ' Called at the end of each setter, so errors reported while setting a value are raised to
        ' the caller right away.
        _objSMS.RaisePendingException()
    End Sub

End Class

End Namespace
