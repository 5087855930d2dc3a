Option Strict On
Option Explicit On

Namespace My

    ' The user-scoped database settings DatabaseSettings reads and writes (all strings, empty by default).
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DatabaseMode() As String
            Get
                Return CType(Me("DatabaseMode"), String)
            End Get
            Set(ByVal value As String)
                Me("DatabaseMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property MDBFilename() As String
            Get
                Return CType(Me("MDBFilename"), String)
            End Get
            Set(ByVal value As String)
                Me("MDBFilename") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLAuthenticationMode() As String
            Get
                Return CType(Me("SQLAuthenticationMode"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLAuthenticationMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLConnectorCatalog() As String
            Get
                Return CType(Me("SQLConnectorCatalog"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLConnectorCatalog") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLConnectorPassword() As String
            Get
                Return CType(Me("SQLConnectorPassword"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLConnectorPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLConnectorUserID() As String
            Get
                Return CType(Me("SQLConnectorUserID"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLConnectorUserID") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLDataCatalog() As String
            Get
                Return CType(Me("SQLDataCatalog"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLDataCatalog") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLDataSource() As String
            Get
                Return CType(Me("SQLDataSource"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLDataSource") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SQLProvider() As String
            Get
                Return CType(Me("SQLProvider"), String)
            End Get
            Set(ByVal value As String)
                Me("SQLProvider") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.ImpressionPackager.My.MySettings
            Get
                Return Global.ImpressionPackager.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
