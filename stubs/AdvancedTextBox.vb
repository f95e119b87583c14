' Stand-in for the host's AdvancedTextBox assembly: only the search field enum that src passes to
' the GetDetails lookups.
Namespace AdvancedTextBox
    Public Enum eSearchField
        ID
        ObjectID
        Code
    End Enum
End Namespace
