Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Namespace WindowsMobile.InteropServices

    ''' <summary>
    '''   Class for marshaling memory between managed and native code
    ''' </summary>
    Friend NotInheritable Class MemoryBlock : Implements IDisposable
        ''' <summary>
        ''' Keeps the marshaled source alive for the block's lifetime, and disposes it with the
        ''' block if it is IDisposable.
        ''' </summary>
        Private myObject As Object
        Private meIsDisposed As Boolean
        Private theBaseAddress As IntPtr

        ''' <summary>
        ''' Allocates <paramref name="size"/> bytes of <b>zero-initialized</b> 
        '''   local memory. Free memory by calling <c>Dispose</c> method.
        ''' </summary>
        Public Sub New(ByVal size As Integer)
            Me.theBaseAddress = Alloc(size)
        End Sub

        ''' <summary>
        ''' Allocates memory for new object of type <c>Type(source)</c> and 
        '''     marshals <paramref name="source"/> to it. It's a convenience method.
        ''' </summary>
        Public Sub New(ByVal source As ValueType)
            ' The size is the marshaled layout of the value, not its managed size. A structure of
            ' five 4-byte fields takes 20 bytes.
            Me.New(Marshal.SizeOf(source))
            ' fDeleteOld is False because the block is newly zeroed and holds nothing to release.
            Marshal.StructureToPtr(source, Me.BaseAddress, False)
            Me.myObject = source ' Prevent premature object disposing by GC
        End Sub

        Public ReadOnly Property BaseAddress() As IntPtr
            Get
                Return Me.theBaseAddress
            End Get
        End Property

        ''' <summary>
        ''' Public name for Dispose. BaseAddress keeps returning the released address afterwards, so
        ''' it must not be used after Free.
        ''' </summary>
        Public Sub Free()
            CType(Me, IDisposable).Dispose()
        End Sub

        ''' <summary>
        ''' LPTR combines the fixed and zero-init flags, so every block starts as zeros. A zero or
        ''' -1 result throws through ApiHelper.
        ''' </summary>
        Public Shared Function Alloc(ByVal size As Integer) As IntPtr
            ' Description of this API call says that flag should be 0 (LMEM_FIXED), 
            '   but LMEM_FIXED is useless (it's effectively the same as LMEM_MOVEABLE)
            Dim ptr As IntPtr = Native.LocalAlloc(Native.LPTR, size)
            ApiHelper.CheckResult(ptr)
            Return ptr
        End Function

        ''' <summary>
        ''' Uses the marshaled size of the type.
        ''' </summary>
        Public Shared Function Alloc(ByVal type As Type) As IntPtr
            Return Alloc(Marshal.SizeOf(type))
        End Function

        Public Shared Sub Free(ByVal ptr As IntPtr)
            ' A zero pointer is a no-op. Otherwise LocalFree must return zero on success, and any
            ' other result raises the last error.
            If ptr.Equals(IntPtr.Zero) Then Exit Sub

            ' See MSDN note for LocalFree API
            ApiHelper.CheckResult(Native.LocalFree(ptr), IntPtr.Zero)
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            ' Makes repeated Free calls do nothing. An explicit dispose also suppresses the
            ' finalizer.
            If Me.meIsDisposed Then Exit Sub

            If Me.myObject IsNot Nothing Then
                If TypeOf Me.myObject Is IDisposable Then CType(Me.myObject, IDisposable).Dispose()
                Me.myObject = Nothing
            End If

            ' Free memory
            MemoryBlock.Free(Me.BaseAddress)

            ' Since we're disposing and cleaning up, no need for further GC
            If disposing Then GC.SuppressFinalize(Me)
            ' Set last, so a free that throws leaves the block marked as not disposed.
            Me.meIsDisposed = True
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
        End Sub

        Protected Overrides Sub Finalize()
            Me.Dispose(False)
        End Sub

        Private NotInheritable Class Native
            Public Const LMEM_FIXED As Integer = &H0
            Public Const LMEM_ZEROINIT As Integer = &H40
            Public Const LPTR As Integer = LMEM_FIXED Or LMEM_ZEROINIT

            <DllImport("coredll", EntryPoint:="LocalAlloc", _
                       CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
            Public Shared Function LocalAlloc(ByVal fuFlags As Integer, ByVal cbBytes As Integer) As IntPtr
            End Function

            <DllImport("coredll", EntryPoint:="LocalFree", _
                       CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
            Public Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
            End Function

            Private Sub New()
                '  No instances, no external inheritance
            End Sub
        End Class

    End Class
End Namespace
