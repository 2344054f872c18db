' Bit flags selecting watched folders; Calendar Or Tasks gives 5.
Namespace Poom
    <Flags()> _
    Public Enum WatchedFolders
        Calendar = &H1
        Contacts = &H2
        Tasks = &H4
        All = &H1F
    End Enum
End Namespace
