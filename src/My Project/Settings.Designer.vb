Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property ConnectionString() As String
            Get
                Return CType(Me("ConnectionString"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property SqlConnectionString() As String
            Get
                Return CType(Me("SqlConnectionString"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property DataFolder() As String
            Get
                Return CType(Me("DataFolder"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property TakeonFolder() As String
            Get
                Return CType(Me("TakeonFolder"), String)
            End Get
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.WelleRia.My.MySettings
            Get
                Return Global.WelleRia.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
