' Integer type tags naming which kind of value a database property holds.
Namespace WindowsMobile.Data
    Friend Enum DBPropertyType As Integer
        Int16 = 2
        UInt16 = 18
        Int32 = 3
        UInt32 = 19
        FileTime = 64
        [String] = 31
        CeBlob = 65
        [Boolean] = 11
        [Double] = 5
    End Enum
End Namespace
