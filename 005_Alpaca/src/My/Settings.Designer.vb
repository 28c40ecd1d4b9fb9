Option Strict On
Option Explicit On

Namespace My

    ''' <summary>The part's settings (Settings.settings).</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastAccountNumber() As String
            Get
                Return CType(Me("LastAccountNumber"), String)
            End Get
            Set
                Me("LastAccountNumber") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Alpaca.My.MySettings
            Get
                Return Global.Alpaca.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
