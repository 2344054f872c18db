' Typed list of DBProperty objects built on CollectionBase. DBRecord owns one, and ReadRecord
' fills it with AddRange in buffer order. Add and Insert reject Nothing.
Namespace WindowsMobile.Data
  Friend NotInheritable Class DBPropertyCollection : Inherits CollectionBase

    Public Sub New()
      MyBase.New()
    End Sub

    ' typed version of list indexer: returns DBProperty objects
    Default Public Property Item(ByVal index As Integer) As DBProperty
      Get
        Return CType(List(index), DBProperty)
      End Get
      Set(ByVal value As DBProperty)
        List(index) = value
      End Set
    End Property

    Public Function Add(ByVal value As DBProperty) As Integer
      If value Is Nothing Then
        Throw New ArgumentNullException("value")
      Else
        Return List.Add(value)
      End If
    End Function

    ''' <summary>
    ''' Only the array itself is checked; a Nothing element inside it is added as it is.
    ''' </summary>
    Public Sub AddRange(ByVal range As DBProperty())
      If range Is Nothing Then
        Throw New ArgumentNullException("range")
      Else
        Dim i As DBProperty
        For Each i In range
          List.Add(i)
        Next
      End If
    End Sub

    Public Function Insert(ByVal index As Integer, ByVal value As DBProperty) As Integer
      If value Is Nothing Then
        Throw New ArgumentNullException("value")
      Else
        List.Insert(index, value)
      End If
    End Function

    ''' <summary>
    ''' DBProperty does not override Equals, so Contains, IndexOf and Remove match the same
    ''' instance, not a property with equal fields.
    ''' </summary>
    Public Function Contains(ByVal value As DBProperty) As Boolean
      Return List.Contains(value)
    End Function

    Public Function IndexOf(ByVal value As DBProperty) As Integer
      Return List.IndexOf(value)
    End Function

    Public Sub Remove(ByVal value As DBProperty)
      List.Remove(value)
    End Sub

    Public Sub CopyTo(ByVal array As DBProperty(), ByVal index As Integer)
      List.CopyTo(array, index)
    End Sub

  End Class
End Namespace
