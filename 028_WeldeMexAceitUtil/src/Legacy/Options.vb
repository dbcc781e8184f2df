' Reads and writes option values stored in the LocalMachine registry under the database options
' path for a given version. Only CustomSharedDb is handled; it is stored as a single named value.
Option Compare Text

Imports Microsoft.Win32

Namespace Legacy

    Public Class Options

        Private Shared ReadOnly CUSTOM_DB_SHARED_VALUE_NAME As String = "CustomDataBaseShared"

        ''' <summary>
        ''' The private constructor prevents instances, so only the shared members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Property OptionValue(ByVal [option] As OptionEnum) As Object
            Get
                ' Uses this assembly's version as the version that selects the registry path.
                Return OptionValue([option], Runtime.GetAssemblyVersion())
            End Get
            Set(ByVal value As Object)
                OptionValue([option], Runtime.GetAssemblyVersion()) = value
            End Set
        End Property

        Public Shared Property OptionValue(ByVal [option] As OptionEnum, _
            ByVal aceitVersion As String) As Object
            Get
                ' For any other option, the getter returns Nothing and the setter does nothing.
                If [option] = OptionEnum.CustomSharedDb Then
                    Using key As RegistryKey = Aceit.Util.Environment.Registry.OpenSubKey(My.Computer.Registry.LocalMachine, _
                        Aceit.Util.Environment.Registry.GetDatabaseOptionsPath(aceitVersion), False)
                        Return key.GetValue(CUSTOM_DB_SHARED_VALUE_NAME)
                    End Using
                End If
            End Get
            Set(ByVal value As Object)
                If [option] = OptionEnum.CustomSharedDb Then
                    ' The key is opened writable under LocalMachine, so this setter needs write
                    ' rights to that hive.
                    Using key As RegistryKey = Aceit.Util.Environment.Registry.OpenSubKey(My.Computer.Registry.LocalMachine, _
                        Aceit.Util.Environment.Registry.GetDatabaseOptionsPath(aceitVersion), True)
                        key.SetValue(CUSTOM_DB_SHARED_VALUE_NAME, value)
                    End Using
                End If
            End Set
        End Property

    End Class

End Namespace
