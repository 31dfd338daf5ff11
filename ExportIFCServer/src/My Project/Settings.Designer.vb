'------------------------------------------------------------------------------
' Settings of the licence client (My Project/Settings.settings): where each licence database lives.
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
         Global.System.Configuration.DefaultSettingValueAttribute("https://localhost/licencas-sp/")>
        Public ReadOnly Property BaseSP() As String
            Get
                Return CType(Me("BaseSP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://localhost/licencas-mp/")>
        Public ReadOnly Property BaseMP() As String
            Get
                Return CType(Me("BaseMP"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.ExportIFC_Server.My.MySettings
            Get
                Return Global.ExportIFC_Server.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
