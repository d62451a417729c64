Namespace Protocols
    ''' <summary>
    ''' Declares no members, so it holds no state and does nothing.
    ''' </summary>
    Friend Class ModemProtocol
    End Class
End Namespace
