Imports System

Namespace Poom

    ''' <summary>
    ''' The exception that is thrown when user aborts the operation between CE device and desktop.
    ''' </summary>
    Public NotInheritable Class UserAbortException
        Inherits ApplicationException


        ''' <summary>
        ''' Used when no message is given.
        ''' </summary>
        Public Sub New()
            MyBase.New("The requested operation was aborted by user.")
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
