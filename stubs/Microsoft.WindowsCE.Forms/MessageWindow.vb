' Stand-in for the Windows Mobile message window (Microsoft.WindowsCE.Forms.MessageWindow and
' Message): a window handle to which native code posts messages, handed to WndProc.
Namespace Microsoft.WindowsCE.Forms
    Public Structure Message
        Public Property HWnd As IntPtr
        Public Property Msg As Integer
        Public Property WParam As IntPtr
        Public Property LParam As IntPtr
    End Structure

    Public Class MessageWindow
        Implements IDisposable

        Private Shared ourLastHwnd As Integer
        Private myHwnd As IntPtr = New IntPtr(Threading.Interlocked.Increment(ourLastHwnd))

        Public ReadOnly Property Hwnd As IntPtr
            Get
                Return myHwnd
            End Get
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
