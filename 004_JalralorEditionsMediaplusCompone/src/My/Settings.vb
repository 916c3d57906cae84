''' <summary>
''' The project's settings (My.Settings): the values a unit reads from the project's configuration.
''' </summary>
Namespace My

    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly pioDefault As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return pioDefault
            End Get
        End Property

        ''' <summary>The Guid of unit AU3x4808, empty like the Guid of the units that set none.</summary>
        <Global.System.Configuration.ApplicationScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("00000000-0000-0000-0000-000000000000")>
        Public ReadOnly Property AU3x4808 As String
            Get
                Return CStr(Me("AU3x4808"))
            End Get
        End Property

    End Class

    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property

    End Module

End Namespace
