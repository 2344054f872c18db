Imports System.Runtime.InteropServices
Imports TelvoNix.WindowsMobile.InteropServices

Namespace WindowsMobile
    ''' <summary>
    '''   Structure CEBlob holds a block of native memory and its size
    ''' </summary>
    Structure CEBlob : Implements IDisposable

        Public Count As Int32       ' Size of memory block in bytes 
        Public DataPtr As IntPtr    ' Pointer to a memory block 

        ''' <summary>
        ''' Holds no memory. Disposing it frees nothing because MemoryBlock.Free skips a zero
        ''' pointer.
        ''' </summary>
        Public Shared ReadOnly Empty As CEBlob = New CEBlob(0, IntPtr.Zero)

        Public Sub New(ByVal count As Integer, ByVal dataPtr As IntPtr)
            Me.Count = count
            Me.DataPtr = dataPtr
        End Sub

        ''' <param name="data">Bytes to be copied to a newly allocated memory block</param>
        Public Sub New(ByVal data() As Byte)
            If data.Rank > 1 Then
                Throw New RankException("Array data() must have only one dimension.")
            End If

            ' An empty array allocates nothing and leaves DataPtr zero, so GetData and Dispose
            ' both still work on it.
            If data.Length > 0 Then
                ' Allocate necessary memory block
                Me.Count = data.Length
                ' The memory comes from LocalAlloc and is released only by Dispose. Copies of this
                ' value share the same pointer, so only one copy may be disposed.
                Me.DataPtr = MemoryBlock.Alloc(Me.Count)
                Marshal.Copy(data, 0, Me.DataPtr, Me.Count)
            Else
                Me.Count = 0
                Me.DataPtr = IntPtr.Zero
            End If
        End Sub

        Public Function GetData() As Byte()
            ' A Count of zero or less returns a new empty array without reading DataPtr.
            If Me.Count > 0 Then
                Dim data(Me.Count - 1) As Byte
                Marshal.Copy(Me.DataPtr, data, 0, Me.Count)
                Return data
            End If
            Return New Byte() {}
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("[{0} bytes at 0x{1:X}]", Me.Count, Me.DataPtr.ToInt32())
        End Function

        ''' <summary>
        ''' Frees memory
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Free memory
            MemoryBlock.Free(Me.DataPtr)

            ' Resetting the fields makes a second Dispose on this same copy free nothing.
            Me.Count = 0
            Me.DataPtr = IntPtr.Zero

            ' Since we're disposing and cleaning up, no need for further GC
            GC.SuppressFinalize(Me)
        End Sub

    End Structure

End Namespace
