' Filters for reading received messages: unread, read or all, with implicit values 0 to 2.
Namespace garmeLin
Public Enum MessageType
    ReceivedUnreadMessages
    ReceivedReadMessages
    ReceivedAllMessages
End Enum
End Namespace
