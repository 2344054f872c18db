' Sort key that pairs a property id with its flags; both fields are private.
Namespace WindowsMobile.Data
    Friend Structure CESortOrderSpec
        Private myPropertyId As Integer
        Private myFlags As Integer
    End Structure
End Namespace
