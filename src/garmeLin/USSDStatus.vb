' Six USSD session outcomes, numbered 0 to 5 in declared order, from no further action needed to
' network timeout.
Namespace garmeLin
Public Enum USSDStatus
    NoFurtherUserActionRequired
    FurtherUserActionRequired
    USSDTerminatedByNetwork
    OtherLocalClientHasResponded
    OperationNotSupported
    NetworkTimeout
End Enum
End Namespace
