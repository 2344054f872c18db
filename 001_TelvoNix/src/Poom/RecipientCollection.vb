' Wraps a native recipients list reached through poomlib.dll and presents it as a .NET collection.
' Every read goes straight to the native side. Count, Item, Add and RemoveAt pass the stored
' pointer to an exported function and hand the returned status to CheckHResult. Nothing is cached,
' and each Item access builds a new Recipient around the pointer it gets back. The IList and
' ICollection members are private explicit implementations built on Count, Item and RemoveAt, and
' the nested enumerator walks indexes through Item as well. The pointer is handed to ReleaseComPtr
' when the collection is finalized.
Imports TelvoNix.Poom.Internal.Core

Namespace Poom
    Partial Public NotInheritable Class RecipientCollection
        Implements IComWrapper
        Implements IList

        Private theApplication As OutlookApplication
        Private myIRecipients As IntPtr

        Friend Sub New(ByVal application As OutlookApplication, ByVal pIRecipients As IntPtr)
            theApplication = application
            myIRecipients = pIRecipients
        End Sub

#Region "Count"

        Private Declare Function IRecipients_get_Count Lib "poomlib.dll" ( _
                ByVal pIRecipients As IntPtr, _
                ByRef rnCount As Integer _
            ) As Integer

        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Dim iCount As Integer
                ' The count is fetched from the native list on every read. Item and RemoveAt each
                ' call it again, so one Item access costs two native calls.
                CheckHResult(IRecipients_get_Count(ComPointer, iCount))
                Return iCount
            End Get
        End Property

#End Region

#Region "Add"

        Private Declare Function IRecipients_Add Lib "poomlib.dll" ( _
            ByVal pIRecipients As IntPtr, _
            ByVal zName As String, _
            ByRef rpIRecipient As IntPtr _
            ) As Integer

        Public Function Add(ByVal name As String) As Recipient
            ' The out pointer starts at IntPtr.Zero. Whatever it holds after the status check is
            ' wrapped in a new Recipient.
            Dim pIRecipient As IntPtr = IntPtr.Zero
            CheckHResult(IRecipients_Add(ComPointer, name, pIRecipient))
            Return New Recipient(pIRecipient)
        End Function

#End Region

#Region "Item"

        Private Declare Function IRecipients_Item Lib "poomlib.dll" ( _
                ByVal pIRecipients As IntPtr, _
                ByVal iIndex As Int32, _
                ByRef rpIRecipient As IntPtr _
            ) As Integer

        Default Public ReadOnly Property Item(ByVal index As Integer) As Recipient
            Get
                ' Bounds are checked against a fresh Count before native code is called, so -1 or
                ' Count itself throws ArgumentOutOfRangeException. For example, with 3 recipients
                ' only 0, 1 and 2 pass.
                If index < 0 OrElse index >= Count() Then Throw New ArgumentOutOfRangeException(GetExceptionString("Common_IndexOutOfBounds"))
                Dim pIRecipient As IntPtr = IntPtr.Zero
                CheckHResult(IRecipients_Item(ComPointer, index, pIRecipient))
                Return New Recipient(pIRecipient)
            End Get
        End Property

#End Region

#Region "Remove"

        Private Declare Function IRecipients_Remove Lib "poomlib.dll" ( _
            ByVal pIRecipients As IntPtr, _
            ByVal iIndex As Integer _
        ) As Integer


        Public Sub RemoveAt(ByVal index As Integer)
            ' This uses the same bounds rule as Item, so the native remove only ever sees indexes
            ' 0 to Count - 1. IList.Remove and IList.RemoveAt both end up here.
            If index < 0 OrElse index >= Count() Then Throw New ArgumentOutOfRangeException(GetExceptionString("Common_IndexOutOfBounds"))
            CheckHResult(IRecipients_Remove(ComPointer, index))
        End Sub

#End Region


        Public ReadOnly Property Application() As OutlookApplication
            Get
                Return theApplication
            End Get
        End Property

        Private ReadOnly Property ComPointer() As System.IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIRecipients
            End Get
        End Property

        Protected Overrides Sub Finalize()
            ReleaseComPtr(ComPointer)
            MyBase.Finalize()
        End Sub

        'Implements the enumerator.
        Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New RecipientEnumerator(Me)
        End Function

        ''' <summary>
        ''' An index-based cursor over the live collection that keeps no snapshot. Count is re-read
        ''' on every MoveNext, so adding or removing recipients during a loop changes where it
        ''' stops.
        ''' </summary>
        Private NotInheritable Class RecipientEnumerator
            Implements IEnumerator

            '   private type and field for iteration state  
            Private iCollection As RecipientCollection
            Private iCurrentIndex As Integer


            '   constructor - takes a RecipientCollection to operate with  
            Public Sub New(ByVal itemCollection As RecipientCollection)
                iCollection = itemCollection
                Reset()
            End Sub

            '   .NET compiler calls Current to get current state  
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' Each read calls Item, which re-checks bounds and builds a new Recipient.
                    ' Reading before the first MoveNext (index -1), or after MoveNext has returned
                    ' False, throws ArgumentOutOfRangeException.
                    Return iCollection.Item(iCurrentIndex)
                End Get
            End Property

            '   .NET compiler calls MoveNext to increment state  
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' increment the index  
                iCurrentIndex = iCurrentIndex + 1

                ' check to see if the incrementing iterator has   
                ' exceeded the number of items in the collection  
                '   If it has, return false
                If iCurrentIndex < iCollection.Count Then
                    '   otherwise, we return true and the value   
                    '   returned by .Current is the one we want
                    Return True
                End If
                Return False
            End Function

            '   the constructor calls Reset when the enumerator is created  
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                ' Starting at -1 makes the first MoveNext land on index 0. On an empty collection
                ' that first test is 0 < 0, so it returns False.
                iCurrentIndex = -1
            End Sub

        End Class

        'Exposes the ICollection interface on the List collection.
        Private Sub CopyTo(ByVal [array] As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

            If array Is Nothing Then
                Throw New ArgumentNullException("array")
            End If

            If index < 0 Then
                Throw New ArgumentOutOfRangeException("Index must be equal to or greater than zero.")
            End If

            If array.Rank > 1 Then
                Throw New ArgumentException("Array must have single dimension.")
            End If

            If index >= array.Length Then
                Throw New ArgumentException("Index must be lesser than array length.")
            End If

            ' Example: an array of length 5 with index 3 leaves 2 slots, so 2 recipients fit and 3
            ' throw. Because the earlier check rejects index equal to the array length, even an
            ' empty collection throws in that case.
            If Count > array.Length - index Then
                Throw New ArgumentException("No enough space in the array.")
            End If

            Dim i As Integer
            For i = 0 To Count - 1
                ' Each slot receives a new Recipient from Item. SetValue throws if the array's
                ' element type cannot hold a Recipient.
                array.SetValue(Me.Item(i), index + i)
            Next
        End Sub

        Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Nothing
            End Get
        End Property


        'Exposes the IList interface on the List collection.      
        Private Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            ' Adding through IList is refused. New recipients are created only by name through the
            ' public Add, which returns the wrapper rather than an index.
            Throw New NotSupportedException()
        End Function

        Private Sub Clear() Implements System.Collections.IList.Clear
            Throw New NotSupportedException()
        End Sub

        Private Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Dim i As Integer
            For i = 0 To Count - 1
                ' The comparison uses the Equals of a newly built Recipient for each index, so the
                ' result depends on how Recipient defines equality. The For bound Count is read
                ' once when the loop starts.
                If Me.Item(i).Equals(value) = True Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Dim i As Integer
            For i = 0 To Count - 1
                ' This matches the same way as Contains and returns the first matching index, or
                ' -1 when nothing matches.
                If Me.Item(i).Equals(value) = True Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Private Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            Throw New NotSupportedException()
        End Sub

        Private ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                Return True
            End Get
        End Property


        Private ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                Return True
            End Get
        End Property

        Private Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get
                Return Me.Item(index)
            End Get

            Set(ByVal Value As Object)
                ' Replacing an element through IList is refused; reads go through the public Item.
                Throw New NotSupportedException()
            End Set
        End Property

        Private Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            ' When nothing matches, IndexOf gives -1, which RemoveAt rejects with
            ' ArgumentOutOfRangeException rather than ignoring.
            RemoveAt(IndexOf(value))
        End Sub

        Private Sub IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            RemoveAt(index)
        End Sub

    End Class
End Namespace
