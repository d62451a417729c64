' Holds two text fields and seven collections, each created new for every instance, so two
' instances never share a list.
Namespace Sessions
Friend Class SessionState
    ''' <summary>
    ''' Both text fields start as empty strings rather than Nothing.
    ''' </summary>
    Friend Title As String = ""
    Friend Description As String = String.Empty
    ''' <summary>
    ''' This Visual Basic Collection is 1-based, so the first entry is Names(1).
    ''' </summary>
    Friend Names As New Collection
    Friend Tags As New Collection
    Friend Items As New Collection
    Friend Notes As New Collection
    Friend Links As New Collection
    Friend Comments As New Collection
    Friend Errors As New Collection
End Class
End Namespace
