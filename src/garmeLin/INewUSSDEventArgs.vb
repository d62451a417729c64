Namespace garmeLin
''' <summary>
''' It has only getters, so consumers can read Message and Status but cannot set them.
''' </summary>
Public Interface INewUSSDEventArgs
    ReadOnly Property Message() As String
    ReadOnly Property Status() As USSDStatus
End Interface
End Namespace
