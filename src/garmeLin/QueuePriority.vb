' Queue priorities valued High 1, Normal 2 and Low 3, so a smaller number marks a higher priority.
Namespace garmeLin
Public Enum QueuePriority
    High = 1
    Normal = 2
    Low = 3
End Enum
End Namespace
