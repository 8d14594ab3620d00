Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The user's saved logon settings; SettingsKey (the SpecialKey) keeps one set apart from another.
    ''' </summary>
    <Global.System.Configuration.SettingsProvider(GetType(KeyedSettingsProvider))>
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
        Public Property UserName() As String
            Get
                Return CType(Me("UserName"), String)
            End Get
            Set(value As String)
                Me("UserName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ServerName() As String
            Get
                Return CType(Me("ServerName"), String)
            End Get
            Set(value As String)
                Me("ServerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DataBaseName() As String
            Get
                Return CType(Me("DataBaseName"), String)
            End Get
            Set(value As String)
                Me("DataBaseName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Protocol() As String
            Get
                Return CType(Me("Protocol"), String)
            End Get
            Set(value As String)
                Me("Protocol") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Adress() As String
            Get
                Return CType(Me("Adress"), String)
            End Get
            Set(value As String)
                Me("Adress") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Port() As String
            Get
                Return CType(Me("Port"), String)
            End Get
            Set(value As String)
                Me("Port") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property TCPLib() As String
            Get
                Return CType(Me("TCPLib"), String)
            End Get
            Set(value As String)
                Me("TCPLib") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property MultiLib() As String
            Get
                Return CType(Me("MultiLib"), String)
            End Get
            Set(value As String)
                Me("MultiLib") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Provider() As String
            Get
                Return CType(Me("Provider"), String)
            End Get
            Set(value As String)
                Me("Provider") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property UserNamePGSQL() As String
            Get
                Return CType(Me("UserNamePGSQL"), String)
            End Get
            Set(value As String)
                Me("UserNamePGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property HostPGSQL() As String
            Get
                Return CType(Me("HostPGSQL"), String)
            End Get
            Set(value As String)
                Me("HostPGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DataBaseNamePGSQL() As String
            Get
                Return CType(Me("DataBaseNamePGSQL"), String)
            End Get
            Set(value As String)
                Me("DataBaseNamePGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property PortPGSQL() As String
            Get
                Return CType(Me("PortPGSQL"), String)
            End Get
            Set(value As String)
                Me("PortPGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SSLCertificatePGSQL() As String
            Get
                Return CType(Me("SSLCertificatePGSQL"), String)
            End Get
            Set(value As String)
                Me("SSLCertificatePGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SSLKeyPSQL() As String
            Get
                Return CType(Me("SSLKeyPSQL"), String)
            End Get
            Set(value As String)
                Me("SSLKeyPSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property RootCertificatePSQL() As String
            Get
                Return CType(Me("RootCertificatePSQL"), String)
            End Get
            Set(value As String)
                Me("RootCertificatePSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property KerberosServiceNamePSQL() As String
            Get
                Return CType(Me("KerberosServiceNamePSQL"), String)
            End Get
            Set(value As String)
                Me("KerberosServiceNamePSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Windows-1251")>
        Public Property ClientEncodingPSQL() As String
            Get
                Return CType(Me("ClientEncodingPSQL"), String)
            End Get
            Set(value As String)
                Me("ClientEncodingPSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property UserNameHSTR() As String
            Get
                Return CType(Me("UserNameHSTR"), String)
            End Get
            Set(value As String)
                Me("UserNameHSTR") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ServerNameHSTR() As String
            Get
                Return CType(Me("ServerNameHSTR"), String)
            End Get
            Set(value As String)
                Me("ServerNameHSTR") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SQLServerHSTR() As String
            Get
                Return CType(Me("SQLServerHSTR"), String)
            End Get
            Set(value As String)
                Me("SQLServerHSTR") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property AdressHSTR() As String
            Get
                Return CType(Me("AdressHSTR"), String)
            End Get
            Set(value As String)
                Me("AdressHSTR") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DataBasePGSQL() As String
            Get
                Return CType(Me("DataBasePGSQL"), String)
            End Get
            Set(value As String)
                Me("DataBasePGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property IntegratedSecutity() As Boolean
            Get
                Return CType(Me("IntegratedSecutity"), Boolean)
            End Get
            Set(value As Boolean)
                Me("IntegratedSecutity") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property IntegratedSecurityPGSQL() As Boolean
            Get
                Return CType(Me("IntegratedSecurityPGSQL"), Boolean)
            End Get
            Set(value As Boolean)
                Me("IntegratedSecurityPGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CheckCertificateRevocationPGSQL() As Boolean
            Get
                Return CType(Me("CheckCertificateRevocationPGSQL"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CheckCertificateRevocationPGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property IncludeRealmPGSQL() As Boolean
            Get
                Return CType(Me("IncludeRealmPGSQL"), Boolean)
            End Get
            Set(value As Boolean)
                Me("IncludeRealmPGSQL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property SSLModePSQL() As Integer
            Get
                Return CType(Me("SSLModePSQL"), Integer)
            End Get
            Set(value As Integer)
                Me("SSLModePSQL") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ConnectSQL.My.MySettings
            Get
                Return Global.ConnectSQL.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
