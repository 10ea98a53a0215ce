Namespace My

    ''' <summary>
    ''' The script's user settings, reached as My.Settings. The KillingSpree constructor copies both
    ''' from setting.cfg and saves them; OnKeyDown compares each key press with keyEnable.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("F10")>
        Public Property keyEnable() As Global.System.Windows.Forms.Keys
            Get
                Return CType(Me("keyEnable"), Global.System.Windows.Forms.Keys)
            End Get
            Set(ByVal value As Global.System.Windows.Forms.Keys)
                Me("keyEnable") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property Highscore() As Integer
            Get
                Return CType(Me("Highscore"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("Highscore") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.KillingSpree2.My.MySettings
            Get
                Return Global.KillingSpree2.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
