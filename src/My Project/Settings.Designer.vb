Option Strict On
Option Explicit On

Namespace My
    ' My.Settings, as the settings designer generates it from Settings.settings.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Sample County")>
        Public ReadOnly Property ProjectCounty() As String
            Get
                Return CType(Me("ProjectCounty"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ZalteFen.My.MySettings
            Get
                Return Global.ZalteFen.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
