'------------------------------------------------------------------------------
' My.Settings of SynchroCIP, read from SynchroCIP.exe.config (src/App.config).
' Application scope: Mono's settings provider replaces user-scoped values of the
' exe.config with the defaults below, so user scope would ignore that file.
'------------------------------------------------------------------------------

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("localhost")>
        Public ReadOnly Property Serveur() As String
            Get
                Return CType(Me("Serveur"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("3306")>
        Public ReadOnly Property Port() As Integer
            Get
                Return CType(Me("Port"), Integer)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("synchrocip")>
        Public ReadOnly Property Base() As String
            Get
                Return CType(Me("Base"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("synchrocip")>
        Public ReadOnly Property Utilisateur() As String
            Get
                Return CType(Me("Utilisateur"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("synchrocip")>
        Public ReadOnly Property MotDePasse() As String
            Get
                Return CType(Me("MotDePasse"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("export/export.csv")>
        Public ReadOnly Property CheminExport() As String
            Get
                Return CType(Me("CheminExport"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("bac/scan")>
        Public ReadOnly Property CheminBac() As String
            Get
                Return CType(Me("CheminBac"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue(".")>
        Public ReadOnly Property CheminLog() As String
            Get
                Return CType(Me("CheminLog"), String)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("True")>
        Public ReadOnly Property VersionZero() As Boolean
            Get
                Return CType(Me("VersionZero"), Boolean)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("False")>
        Public ReadOnly Property ProxyHTTP() As Boolean
            Get
                Return CType(Me("ProxyHTTP"), Boolean)
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("http://localhost:8099/")>
        Public ReadOnly Property UrlMonitoring() As String
            Get
                Return CType(Me("UrlMonitoring"), String)
            End Get
        End Property

    End Class

    <HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property

    End Module

End Namespace
