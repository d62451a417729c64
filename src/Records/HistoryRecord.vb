' Groups twelve assembly-visible fields with no methods or checks, so each value keeps its type
' default until a caller sets it.
Namespace Records
Friend Class HistoryRecord
    Friend Id As Integer
    Friend Size As Integer
    Friend Name As String
    Friend Path As String
    ''' <summary>
    ''' Unset dates stay DateTime.MinValue and unset strings stay Nothing.
    ''' </summary>
    Friend Created As DateTime
    Friend Owner As String
    Friend Version As Integer
    Friend Hash As String
    Friend Flags As Integer
    Friend Status As Integer
    Friend Retries As Integer
    Friend Modified As DateTime
End Class
End Namespace
