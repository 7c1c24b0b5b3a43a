Namespace My

    ''' <summary>
    ''' The program's settings: the four boxes of the form, saved for the user, and the URL of the
    ''' AddressInfo web service, read from the application's configuration.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("someone@yourdomain.com")> _
        Public Property EmailTo() As String
            Get
                Return CType(Me("EmailTo"), String)
            End Get
            Set(ByVal value As String)
                Me("EmailTo") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("you@yourdomain.com")> _
        Public Property EmailFrom() As String
            Get
                Return CType(Me("EmailFrom"), String)
            End Get
            Set(ByVal value As String)
                Me("EmailFrom") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("localhost")> _
        Public Property SMTPServer() As String
            Get
                Return CType(Me("SMTPServer"), String)
            End Get
            Set(ByVal value As String)
                Me("SMTPServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property Message() As String
            Get
                Return CType(Me("Message"), String)
            End Get
            Set(ByVal value As String)
                Me("Message") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8001/AddressInfoSRVC.asmx")> _
        Public ReadOnly Property SendMyIPAddress_GetIP_AddressInfo() As String
            Get
                Return CType(Me("SendMyIPAddress_GetIP_AddressInfo"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.SendMyIPAddress.My.MySettings
            Get
                Return Global.SendMyIPAddress.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
