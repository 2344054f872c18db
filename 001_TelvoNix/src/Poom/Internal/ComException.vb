' Exception for native failures that also carries the Core.HResult code. Core.CheckHResult throws
' it for negative codes that have no more specific .NET exception.
Imports System.Runtime.InteropServices

Namespace Poom.Internal
    Friend Class ComException
        Inherits ExternalException

        ''' <summary>
        ''' Set only by the two constructors that take an hResult; with the other constructors it
        ''' stays zero.
        ''' </summary>
        Private fHResult As Core.HResult

        Public Sub New()
            ' Do nothing.
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        Public Sub New(ByVal message As String, ByVal hResult As Core.HResult)
            MyBase.New(message)
            fHResult = hResult
        End Sub

        Public Sub New(ByVal message As String, ByVal hResult As Core.HResult, ByVal innerException As Exception)
            Me.New(message, innerException)
            fHResult = hResult
        End Sub

        Public ReadOnly Property HResult() As Core.HResult
            Get
                Return fHResult
            End Get
        End Property

    End Class
End Namespace
