' Lets callers set and read the licence company, key and type, and ask whether the product is
' licensed, with all licence state held on the SMS object's shared serial modem engine. Each
' accessor first calls ReportPendingError on that gateway; each setter clears FullMode and
' LicenseValidated, stores a normalised value, then calls ThrowForStatus. IsLicensed calls
' ValidateLicense(True) and returns the gateway's FullMode.
Namespace garmeLin
Partial Public Class License
    Implements ILicense, IDisposable

#Region " Variables & Properties "

#Region " Internal "

    Private _companyName As String = ""
    Public Property Company() As String Implements ILicense.Company
        Get
            _gateway.ReportPendingError()
            Return _companyName
        End Get
        Set(ByVal Value As String)
            _gateway.ReportPendingError()

            ' Any change to the licence details drops the licensed state, with LicenseValidated, before
            ' the new value is stored. IsLicensed checks it again.
            _gateway.FullMode = False
            _gateway.LicenseValidated = False

            ' Nothing becomes "" so Trim and ToUpper cannot fail, and " acme co " is stored as
            ' "ACME CO".
            If Value Is Nothing Then Value = ""
            _companyName = Value.Trim.ToUpper

            ' The new value is already stored, so it is kept even if this throws.
            Me.ThrowForStatus()
        End Set
    End Property

    Private _licenseKey As String = ""
    Public Property Key() As String Implements ILicense.Key
        Get
            _gateway.ReportPendingError()
            Return _licenseKey
        End Get
        Set(ByVal Value As String)
            _gateway.ReportPendingError()

            ' Same reset as Company, so changing any of the three details leaves the licence
            ' unvalidated until IsLicensed runs again.
            _gateway.FullMode = False
            _gateway.LicenseValidated = False

            If Value Is Nothing Then Value = ""
            _licenseKey = Value.Trim.ToUpper

            Me.ThrowForStatus()
        End Set
    End Property

    Private _licenseTypeName As String = ""
    Public Property LicenseType() As String Implements ILicense.LicenseType
        Get
            _gateway.ReportPendingError()
            Return _licenseTypeName
        End Get
        Set(ByVal Value As String)
            _gateway.ReportPendingError()

            _gateway.FullMode = False
            _gateway.LicenseValidated = False

            If Value Is Nothing Then Value = ""
            _licenseTypeName = Value.Trim.ToUpper

            Me.ThrowForStatus()
        End Set
    End Property

#End Region

#Region " Internal "

    ''' <summary>
    ''' Taken from the SMS object that created this instance; the licence flags live here, not in
    ''' this class.
    ''' </summary>
    Private _gateway As SerialDevice.SerialModem
    Private _disposed As Boolean = False

#End Region

#End Region

#Region " New "

    ''' <summary>
    ''' Friend, so only code in this assembly can create a License; the ByRef argument is only read,
    ''' never reassigned.
    ''' </summary>
    Friend Sub New(ByRef SMS_Class As SMS)
        _gateway = SMS_Class.Engine
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property IsLicensed() As Boolean Implements ILicense.IsLicensed
        Get
            _gateway.ReportPendingError()

            Me.ValidateLicense(True)
            ' FullMode is captured straight after validation, before the later error checks, which
            ' may throw instead of returning it.
            Dim result As Boolean = _gateway.FullMode

            _gateway.ReportPendingError()

            Me.ThrowForStatus()
            Return result
        End Get
    End Property

#End Region

End Class
End Namespace
