Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The Add Domain dialog's last domain, server and user (user-scoped; the password is never kept).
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
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DomainName() As String
            Get
                Return CType(Me("DomainName"), String)
            End Get
            Set(ByVal value As String)
                Me("DomainName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DomainServer() As String
            Get
                Return CType(Me("DomainServer"), String)
            End Get
            Set(ByVal value As String)
                Me("DomainServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DomainUsername() As String
            Get
                Return CType(Me("DomainUsername"), String)
            End Get
            Set(ByVal value As String)
                Me("DomainUsername") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.ZendaVan.My.MySettings
            Get
                Return Global.ZendaVan.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
