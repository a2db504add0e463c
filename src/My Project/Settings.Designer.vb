Namespace My

    ''' <summary>The library's settings, from My Project/Settings.settings (values in app.config).</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared _defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return _defaultInstance
            End Get
        End Property

        ''' <summary>The address that hears of every new contract.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("newcontracts@example.com")>
        Public ReadOnly Property emailNewContract As String
            Get
                Return CType(Me("emailNewContract"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As Global.Logic.My.MySettings
            Get
                Return Global.Logic.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
