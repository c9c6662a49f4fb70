Namespace My

    ''' <summary>
    ''' Application-scoped settings of the library. A host program overrides them in its .config,
    ''' in the section applicationSettings/My.MySettings.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://prod.eet.cz:443/eet/services/EETServiceSOAP/v3")>
        Public ReadOnly Property EET_cz_etrzby_www_EETService() As String
            Get
                Return CType(Me("EET_cz_etrzby_www_EETService"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property AcceptAllAnswers() As Boolean
            Get
                Return CType(Me("AcceptAllAnswers"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property AcceptAllRequests() As Boolean
            Get
                Return CType(Me("AcceptAllRequests"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property StandAlone() As Boolean
            Get
                Return CType(Me("StandAlone"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property LogOn() As Boolean
            Get
                Return CType(Me("LogOn"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("EET.log")>
        Public ReadOnly Property LogPath() As String
            Get
                Return CType(Me("LogPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Debug")>
        Public ReadOnly Property LogLevel() As Global.Rebex.LogLevel
            Get
                Return CType(Me("LogLevel"), Global.Rebex.LogLevel)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://chart.googleapis.com/chart")>
        Public ReadOnly Property QRChartUrl() As String
            Get
                Return CType(Me("QRChartUrl"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
