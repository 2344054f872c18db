' Wraps a Windows CE auto-reset event, created through coredll's CreateEvent, as a WaitHandle
' whose Handle the base class waits on. One constructor gives the event a name, so callers using
' the same name share one kernel object, and the other creates an unnamed event. Set, Reset and
' Pulse each pass a function code to EventModify and first check the myDisposed flag. Close
' releases the handle and then sets that flag, so calls made after Close throw
' ObjectDisposedException instead of touching a closed handle.
Imports System
Imports System.Threading
Imports TelvoNix.WindowsMobile.InteropServices
Imports System.Runtime.InteropServices

Namespace Threading

    ''' <summary>
    ''' Implement extended version of AutoResetEvent object.
    ''' </summary>
    ''' <remarks>
    ''' This class allowes using named event.
    ''' </remarks>
    Friend NotInheritable Class AutoResetEventEx
        Inherits WaitHandle
        Implements IDisposable


        ' Fields
        Private myDisposed As Boolean


        ' Constructors
        Public Sub New(ByVal eventName As String, ByVal initialState As Boolean)
            MyBase.New()
            If initialState Then
                ' The second argument, 0, selects auto-reset, and the third gives the initial
                ' state, where 1 is signaled and 0 is not.
                Me.Handle = Native.CreateEvent(IntPtr.Zero, 0, 1, eventName)
            Else
                Me.Handle = Native.CreateEvent(IntPtr.Zero, 0, 0, eventName)
            End If
            ' The new handle goes through ApiHelper.CheckResult before the constructor returns.
            ApiHelper.CheckResult(Me.Handle)
        End Sub

        Public Sub New(ByVal initialState As Boolean)
            MyBase.New()
            If initialState Then
                ' Passing IntPtr.Zero as the name picks the IntPtr overload of CreateEvent and
                ' creates an unnamed event.
                Me.Handle = Native.CreateEvent(IntPtr.Zero, 0, 1, IntPtr.Zero)
            Else
                Me.Handle = Native.CreateEvent(IntPtr.Zero, 0, 0, IntPtr.Zero)
            End If
            ApiHelper.CheckResult(Me.Handle)
        End Sub


        ' Methods
        Public Sub Pulse()
            ' Every public operation repeats this check, so none of them reaches EventModify after
            ' Close.
            If Me.myDisposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If
            ' On an auto-reset event a pulse releases at most one waiter and leaves the event
            ' nonsignaled.
            ApiHelper.CheckResult(Native.EventModify(MyBase.Handle, Native.EVENT_PULSE))
        End Sub


        Public Sub [Set]()
            If Me.myDisposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If
            ' The event stays signaled until one waiter is released.
            ApiHelper.CheckResult(Native.EventModify(MyBase.Handle, Native.EVENT_SET))
        End Sub


        Public Sub Reset()
            If Me.myDisposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If
            ' EVENT_RESET puts the event back to nonsignaled, which only matters when no waiter
            ' has consumed the signal yet.
            ApiHelper.CheckResult(Native.EventModify(MyBase.Handle, Native.EVENT_RESET))
        End Sub


        Public Overrides Sub Close()
            If Not Me.myDisposed Then
                ' CloseHandle runs at most once, because myDisposed is set afterwards and a
                ' repeated Close skips this block.
                ApiHelper.CheckResult(Native.CloseHandle(MyBase.Handle))
                Me.myDisposed = True
            End If
        End Sub


        ' Nested Types
        Private Class Native
            ' Methods
            <DllImport("coredll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
            Public Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpName As String) As IntPtr
            End Function
            ''' <summary>
            ''' This overload lets the unnamed-event constructor pass a null pointer as lpName.
            ''' </summary>
            <DllImport("coredll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
            Public Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As IntPtr) As IntPtr
            End Function
            <DllImport("coredll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
            Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Integer
            End Function
            <DllImport("coredll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
            Public Shared Function EventModify(ByVal hEvent As IntPtr, ByVal func As Integer) As Integer
            End Function
            ' Constants: the func values for EventModify.
            Public Const EVENT_PULSE As Integer = 1
            Public Const EVENT_RESET As Integer = 2
            Public Const EVENT_SET As Integer = 3
        End Class
    End Class
End Namespace
