' Stand-in for the OpenNETCF registry classes (OpenNETCF.Win32), which exist only for the .NET
' Compact Framework: each call hands on to Microsoft.Win32.Registry, which Mono implements.
Namespace OpenNETCF.Win32
    Public NotInheritable Class Registry
        Public Shared ReadOnly LocalMachine As New RegistryKey(Microsoft.Win32.Registry.LocalMachine)
    End Class

    Public NotInheritable Class RegistryKey
        Private myKey As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal key As Microsoft.Win32.RegistryKey)
            myKey = key
        End Sub

        Public Function CreateSubKey(ByVal subkey As String) As RegistryKey
            Return New RegistryKey(myKey.CreateSubKey(subkey))
        End Function

        Public ReadOnly Property ValueCount As Integer
            Get
                Return myKey.ValueCount
            End Get
        End Property

        Public Function GetValue(ByVal name As String) As Object
            Return myKey.GetValue(name)
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            myKey.SetValue(name, value)
        End Sub

        Public Sub Close()
            myKey.Close()
        End Sub
    End Class
End Namespace
