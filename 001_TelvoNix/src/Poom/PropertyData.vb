' Item sensitivity, importance level and home-or-visiting city selector, as fixed integer values.
Namespace Poom
    Public Enum Sensitivity
        Normal = 0
        [Private] = 2
    End Enum

    Public Enum Importance
        Low = 0
        Normal = 1
        High = 2
    End Enum

    Public Enum CurrentCity
        HomeCity = 0
        VisitingCity = 1
    End Enum
End Namespace
