Imports System.Runtime.InteropServices

' Stand-in for the Windows Mobile message window (Microsoft.WindowsCE.Forms.MessageWindow and
' Message): a window handle to which the device posts messages. A Windows Forms timer on the
' thread that creates the window asks the device for the window's pending messages and hands
' them to WndProc, so they arrive while that thread pumps messages; Dispose stops it.
Namespace Microsoft.WindowsCE.Forms
    Public Structure Message
        Public Property HWnd As IntPtr
        Public Property Msg As Integer
        Public Property WParam As IntPtr
        Public Property LParam As IntPtr
    End Structure

    Public Class MessageWindow
        Implements IDisposable

        <StructLayout(LayoutKind.Sequential)>
        Private Structure MSG
            Public hwnd As IntPtr
            Public message As Integer
            Public wParam As IntPtr
            Public lParam As IntPtr
            Public time As Integer
            Public x As Integer
            Public y As Integer
        End Structure

        <DllImport("coredll")>
        Private Shared Function PeekMessageW(ByRef msg As MSG, ByVal hwnd As IntPtr, ByVal filterMin As Integer, ByVal filterMax As Integer, ByVal remove As Integer) As Integer
        End Function

        Private Const PM_REMOVE As Integer = 1
        Private Shared ourLastHwnd As Integer
        Private myHwnd As New IntPtr(Threading.Interlocked.Increment(ourLastHwnd))
        Private WithEvents myPump As New System.Windows.Forms.Timer With {.Interval = 10, .Enabled = True}

        Public ReadOnly Property Hwnd As IntPtr
            Get
                Return myHwnd
            End Get
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Private Sub myPump_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myPump.Tick
            Dim posted As MSG
            While PeekMessageW(posted, myHwnd, 0, 0, PM_REMOVE) <> 0
                WndProc(New Message With {.HWnd = posted.hwnd, .Msg = posted.message, .WParam = posted.wParam, .LParam = posted.lParam})
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            myPump.Dispose()
        End Sub
    End Class
End Namespace
