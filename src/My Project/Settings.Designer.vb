Namespace My
    ''' <summary>The project's settings. A program's .config overrides them in its applicationSettings section.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings =
            CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=(local);Initial Catalog=MCMain;Integrated Security=True")>
        Public ReadOnly Property MCMainConnectionString As String
            Get
                Return CType(Me("MCMainConnectionString"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As Global.brasaLio.My.MySettings
            Get
                Return Global.brasaLio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
