Option Strict On
Option Explicit On

' My.Settings: the entries of My\Settings.settings (values in App.config).
Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>The folder of the build installers on the updates host: {UpdateBuildsURL}{build}/desktopx64.msi</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("https://updates.example/install-files/builds/")> _
        Public ReadOnly Property UpdateBuildsURL() As String
            Get
                Return CType(Me("UpdateBuildsURL"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.JalsaRo.My.MySettings
            Get
                Return Global.JalsaRo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
