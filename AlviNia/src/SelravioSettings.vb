Namespace AlviNia
    ''' <summary>
    ''' Persistent settings of the library, one registry value each under
    ''' HKCU\Software\Selravio\Settings (named like the setting).
    ''' </summary>
    Public NotInheritable Class SelravioSettings

        Public Enum aSetting
            TempPath
        End Enum

        Private Const SettingsKey As String = "HKCU\Software\Selravio\Settings\"

        Private Sub New()
        End Sub

        ''' <summary>A stored setting ("" when unset). Writing stores it for later runs.</summary>
        Public Shared Property Settings(ByVal Setting As aSetting) As String
            Get
                Return PlainHelper.RegistryRW_STR(SettingsKey & Setting.ToString())
            End Get
            Set(ByVal value As String)
                PlainHelper.RegistryRW_STR(SettingsKey & Setting.ToString()) = value
            End Set
        End Property

    End Class
End Namespace
