Namespace My
    ''' <summary>
    ''' The program's settings, read from its app.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=localhost;Initial Catalog=RFIDWarehouse;User ID=warehouse;Password=warehouse")> _
        Public ReadOnly Property LocalDbConnectionString() As String
            Get
                Return CType(Me("LocalDbConnectionString"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("5000")> _
        Public ReadOnly Property TagLoggerWatchdogPeriod() As Integer
            Get
                Return CType(Me("TagLoggerWatchdogPeriod"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("1000")> _
        Public ReadOnly Property MaxTeUnprocessed() As Integer
            Get
                Return CType(Me("MaxTeUnprocessed"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("10")> _
        Public ReadOnly Property MaxConsecutiveCycles() As Integer
            Get
                Return CType(Me("MaxConsecutiveCycles"), Integer)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
