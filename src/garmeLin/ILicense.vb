' License details: company, key and type are settable strings, and IsLicensed is read-only.
Namespace garmeLin
Public Interface ILicense
    Property Company() As String
    Property Key() As String
    Property LicenseType() As String
    ReadOnly Property IsLicensed() As Boolean
End Interface
End Namespace
