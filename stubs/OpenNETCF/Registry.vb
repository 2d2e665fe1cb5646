' Stand-in for OpenNETCF's registry classes (OpenNETCF.Win32), which the device build took from the
' OpenNETCF library. Each call hands on to Mono's own registry, so values persist between runs.
Namespace OpenNETCF.Win32

    Public NotInheritable Class Registry
        Public Shared ReadOnly LocalMachine As New RegistryKey(Microsoft.Win32.Registry.LocalMachine)
    End Class

    Public Class RegistryKey
        Private ReadOnly m_key As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal key As Microsoft.Win32.RegistryKey)
            m_key = key
        End Sub

        ''' <summary>
        ''' The device takes paths with a leading backslash, which the desktop registry refuses.
        ''' </summary>
        Public Function CreateSubKey(ByVal subkey As String) As RegistryKey
            Return New RegistryKey(m_key.CreateSubKey(subkey.TrimStart("\"c)))
        End Function

        Public ReadOnly Property ValueCount() As Integer
            Get
                Return m_key.ValueCount
            End Get
        End Property

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            m_key.SetValue(name, value)
        End Sub

        Public Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
            Return m_key.GetValue(name, defaultValue)
        End Function
    End Class

End Namespace
