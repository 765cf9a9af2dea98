' My.Settings of the project, as Settings.settings describes them.
Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property DkmIN_ImportPathPrevious() As String
            Get
                Return CType(Me("DkmIN_ImportPathPrevious"), String)
            End Get
            Set(ByVal value As String)
                Me("DkmIN_ImportPathPrevious") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property DkmIN_TemplateFile() As String
            Get
                Return CType(Me("DkmIN_TemplateFile"), String)
            End Get
            Set(ByVal value As String)
                Me("DkmIN_TemplateFile") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.TORTERIO.CalsaTro.My.MySettings
            Get
                Return Global.TORTERIO.CalsaTro.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
