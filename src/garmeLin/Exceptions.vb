Namespace garmeLin

''' <summary>
''' One exception per engine error category; each is built from the message the dispatchers compose.
''' </summary>
Public Class GeneralException
    Inherits System.Exception
    ''' <summary>
    ''' Friend constructor, so only code in this assembly can raise these. The message goes
    ''' unchanged to System.Exception, so Message returns exactly the composed text.
    ''' </summary>
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SMSSendException
    Inherits System.Exception
    ''' <summary>
    ''' Each class derives straight from System.Exception, not from GeneralException, so a Catch for
    ''' GeneralException misses the others. Callers that want all of them must catch
    ''' System.Exception or each type separately.
    ''' </summary>
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SMSReadException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SMSDeleteException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class WapPushException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class vCardException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class vCalendarException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SmartMessageException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class PictureSMSException
    Inherits System.Exception
    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

End Namespace
