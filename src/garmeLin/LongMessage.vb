' Four choices for handling long text, with implicit values 0 to 3 in declared order.
Namespace garmeLin
Public Enum LongMessage
    Truncate
    SimpleSplit
    FormattedSplit
    Concatenate
End Enum
End Namespace
