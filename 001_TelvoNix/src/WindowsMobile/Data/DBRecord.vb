' Pairs a record's object ID with its properties; ReadRecord builds one for each record read.
Namespace WindowsMobile.Data

  Friend Class DBRecord
    Private theProperties As DBPropertyCollection
    Private theOid As Int32

    Public Sub New()
      Me.theProperties = New DBPropertyCollection
    End Sub

    ''' <summary>
    ''' A record made with the public constructor keeps Oid 0.
    ''' </summary>
    Friend Sub New(ByVal oid As Int32)
      Me.New()
      Me.theOid = oid
    End Sub

    Public ReadOnly Property Properties() As DBPropertyCollection
      Get
        Return Me.theProperties
      End Get
    End Property

    Public ReadOnly Property Oid() As Int32
      Get
        Return Me.theOid
      End Get
    End Property

  End Class

End Namespace
