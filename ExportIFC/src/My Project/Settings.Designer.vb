'------------------------------------------------------------------------------
' Settings of the add-in (My Project/Settings.settings).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My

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
         Global.System.Configuration.DefaultSettingValueAttribute("Export IFC")>
        Public ReadOnly Property nomeAplicacao() As String
            Get
                Return CType(Me("nomeAplicacao"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.Export_IFC.My.MySettings
            Get
                Return Global.Export_IFC.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
