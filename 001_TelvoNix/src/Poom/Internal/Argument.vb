Namespace Poom.Internal
    ''' <summary>
    ''' Argument checks shared by the wrappers.
    ''' </summary>
    Friend NotInheritable Class Argument

        Private Sub New()
        End Sub

        Public Shared Sub VerifyNotNull(ByVal name As String, ByVal value As Object)
            If value Is Nothing Then Throw New ArgumentNullException(name)
        End Sub

    End Class
End Namespace
