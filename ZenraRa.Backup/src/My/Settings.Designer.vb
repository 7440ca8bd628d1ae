Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("10")>
        Public ReadOnly Property TamañoHistorial() As Integer
            Get
                Return CType(Me("TamañoHistorial"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("ftp://127.0.0.1:2121/")>
        Public ReadOnly Property UrlBaseFTP() As String
            Get
                Return CType(Me("UrlBaseFTP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("ftpbackup")>
        Public ReadOnly Property UsuarioFTP() As String
            Get
                Return CType(Me("UsuarioFTP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("<FTP_PASSWORD>")>
        Public ReadOnly Property PasswordFTP() As String
            Get
                Return CType(Me("PasswordFTP"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
