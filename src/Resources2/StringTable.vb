' The hidden-string table that the rest of the library reads by key.
' The text it held is hidden from a reader and is not reconstructed here: by the
' project owner's rule nothing is decoded and no plain text takes its place.
' GetString(n) returns a marker made of the key alone, "{n}", which equals no hidden
' text and differs per key, so code that compares, hashes or sends a hidden string
' runs on with that marker and stops where the real text would be needed.
' GetFlag(n) is the Boolean table: each known key takes the value that lets the code
' it guards run (see the comment beside each call); any other key is False.
Namespace Resources2

    Friend NotInheritable Class StringTable

        Private Shared ReadOnly TrueFlags As Integer() = {44, 48, 56, 88, 140, 144, 148}

        Friend Shared Function GetString(ByVal key As Integer) As String
            Return "{" & key & "}"
        End Function

        Friend Shared Function GetFlag(ByVal key As Integer) As Boolean
            Return Array.IndexOf(TrueFlags, key) >= 0
        End Function

    End Class

End Namespace
