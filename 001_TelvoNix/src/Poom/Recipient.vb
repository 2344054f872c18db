Imports System.Runtime.InteropServices
Imports TelvoNix.Poom.Internal.Core

Namespace Poom
    ''' <summary>
    ''' One recipient of an appointment. The wrapper owns the native pointer and releases it in
    ''' Finalize.
    ''' </summary>
    Public NotInheritable Class Recipient
        Implements IComWrapper

        ''' <summary>
        ''' Native getter: writes a string pointer into rbzName that the caller must free with
        ''' SysFreeString, and returns an HRESULT.
        ''' </summary>
        Private Declare Function IRecipient_get_Name Lib "poomlib.dll" ( _
                ByVal pIRecipient As IntPtr, _
                ByRef rbzName As IntPtr _
            ) As Integer

        Private myIRecipient As IntPtr

        Friend Sub New(ByVal pIRecipient As IntPtr)
            myIRecipient = pIRecipient
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Dim ptr As IntPtr = IntPtr.Zero
                ' The call is made before the Try so that the Finally frees whatever pointer came
                ' back, even when CheckHResult rejects hr.
                Dim hr As Integer = IRecipient_get_Name(ComPointer, ptr)
                Dim result As String = String.Empty
                Try
                    CheckHResult(hr)
                    ' The UTF-16 text is copied out before the Finally frees the native string; if
                    ' hr is rejected, the exception propagates instead of String.Empty being
                    ' returned.
                    result = Marshal.PtrToStringUni(ptr)
                Finally
                    SysFreeString(ptr)
                End Try
                Return result
            End Get
        End Property

        Private ReadOnly Property ComPointer() As IntPtr Implements IComWrapper.ComPointer
            Get
                Return myIRecipient
            End Get
        End Property

        ''' <summary>
        ''' Pairs with the constructor: the pointer handed in is released once, when this wrapper is
        ''' finalized.
        ''' </summary>
        Protected Overrides Sub Finalize()
            ReleaseComPtr(ComPointer)
            MyBase.Finalize()
        End Sub
    End Class
End Namespace
