' Holds four 32-bit integers in a fixed order so the structure can be passed to native database
' calls by reference, and provides two preset values.
Namespace WindowsMobile
    Structure CEGuid
        ' Don't change the order of the members! It will break the code
        ' interacting with native APIs.
        Public Data1 As Integer
        Public Data2 As Integer
        Public Data3 As Integer
        Public Data4 As Integer

        Public Sub New(ByVal data1 As Integer, ByVal data2 As Integer, _
                       ByVal data3 As Integer, ByVal data4 As Integer)
            Me.Data1 = data1
            Me.Data2 = data2
            Me.Data3 = data3
            Me.Data4 = data4
        End Sub

        ''' <summary>
        ''' All fields -1; PropertyDatabase passes it to CeOpenDatabaseEx when opening a database by
        ''' name.
        ''' </summary>
        Public Shared ReadOnly Invalid As CEGuid = New CEGuid(-1, -1, -1, -1)
        Public Shared ReadOnly System As CEGuid = New CEGuid(0, 0, 0, 0)

        Public Overrides Function ToString() As String
            ' Hex is unpadded, so System prints as 0-0-0-0.
            Return String.Format("{0:X}-{1:X}-{2:X}-{3:X}", Data1, Data2, Data3, Data4)
        End Function

    End Structure
End Namespace
