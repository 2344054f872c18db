' Named numeric API result codes compared by value, with zero meaning success.
Imports System

Namespace WindowsMobile.InteropServices
    Friend Enum ApiError As Integer
        Success = 0
        FileNotFound = 2
        InvalidParameter = 87
        InsufficientBuffer = 122
        NoMoreItems = 259
    End Enum
End Namespace
