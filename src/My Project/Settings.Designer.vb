Namespace My

    ''' <summary>
    ''' The DataBridge's assembly path and output folder, kept for the next start.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property AssemblyFilePath() As String
            Get
                Return CType(Me("AssemblyFilePath"), String)
            End Get
            Set(ByVal value As String)
                Me("AssemblyFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property OutputDirectory() As String
            Get
                Return CType(Me("OutputDirectory"), String)
            End Get
            Set(ByVal value As String)
                Me("OutputDirectory") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.Dordania.TrueView.DataBridge.My.MySettings
            Get
                Return Global.Dordania.TrueView.DataBridge.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
