' Turns native error codes into managed exceptions. Each CheckResult overload tests a return value
' or handle and, on failure, reads the last error and throws a mapped exception. That error is
' read only when the check fails, so CheckResult must follow the native call before any other
' native call, and the import needs SetLastError set to True, as every import shown has.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WindowsMobile.InteropServices

    Friend NotInheritable Class ApiHelper

        Private Const INVALID_HANDLE_VALUE As Integer = -1
        Private Const E_POINTER As Integer = &H80000005

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Used by callers that have already read and tested the code, as ReadRecord does.
        ''' </summary>
        Shared Sub ThrowException(ByVal code As ApiError)
            Throw ApiHelper.GetExceptionForError(code)
        End Sub

        Private Shared Function GetExceptionForLastError() As Exception
            ' Grab the error code before doing anything else, otherwise it will be overwriten
            Dim code As ApiError = ApiHelper.GetLastError()
            Return GetExceptionForError(code)
        End Function

        Private Shared Function GetExceptionForError(ByVal code As ApiError) As Exception
            Select Case code
                Case ApiError.FileNotFound
                    Return New FileNotFoundException("API function call failed: file not found.")
                Case ApiError.InvalidParameter
                    Return New ArgumentException("API function call failed: error in arguments.")
                Case ApiError.InsufficientBuffer
                    Return New ArgumentException("API function call failed: data buffer too small.")
                Case ApiError.NoMoreItems
                    Return New ExternalException("API function call failed: No more items are available.")
                Case CType(E_POINTER, ApiError)
                    Return New ExternalException("API function call failed: invalid pointer.")
                ' Covers calls that failed without setting an error.
                Case ApiError.Success
                    Return New ExternalException("API function call failed: no error code was set.")
                Case Else
                    ' Code 5, for example, ends the message with 0x5.
                    Return New ExternalException("Error calling API function. Error code: 0x" & CInt(code).ToString("X"))
            End Select
        End Function

        Shared Function GetLastError() As ApiError
            Return CType(Marshal.GetLastWin32Error(), ApiError)
        End Function

        Public Shared Sub CheckResult(ByVal result As Integer)
            ' Result is usually returned as an integer, but we need to check only whether it's 0 or nonzero
            If result = 0 Then
                Throw ApiHelper.GetExceptionForLastError()
            End If
        End Sub

        Public Shared Sub CheckResult(ByVal handle As IntPtr)
            ' Both -1 and zero count as failure, since native calls return either one as an
            ' invalid handle.
            If handle.ToInt32() = INVALID_HANDLE_VALUE OrElse _
                handle.Equals(IntPtr.Zero) Then
                Throw ApiHelper.GetExceptionForLastError()
            End If
        End Sub

        ''' <summary>
        ''' MemoryBlock.Free passes IntPtr.Zero here, because LocalFree returns zero on success.
        ''' </summary>
        Public Shared Sub CheckResult(ByVal handle As IntPtr, ByVal expected As IntPtr)
            If Not handle.Equals(expected) Then
                ' Don't know what's wrong, so throw last error
                Throw ApiHelper.GetExceptionForLastError()
            End If
        End Sub

    End Class

End Namespace
