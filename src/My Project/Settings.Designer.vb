Namespace My

    ''' <summary>
    ''' The user settings of Settings.settings, saved by My.Settings.Save.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DirBootLoader() As String
            Get
                Return CType(Me("DirBootLoader"), String)
            End Get
            Set(ByVal value As String)
                Me("DirBootLoader") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property PuertoBL() As String
            Get
                Return CType(Me("PuertoBL"), String)
            End Get
            Set(ByVal value As String)
                Me("PuertoBL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property PrimerArranque() As Integer
            Get
                Return CType(Me("PrimerArranque"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("PrimerArranque") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Idioma() As String
            Get
                Return CType(Me("Idioma"), String)
            End Get
            Set(ByVal value As String)
                Me("Idioma") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("CAN")>
        Public Property Sistema() As String
            Get
                Return CType(Me("Sistema"), String)
            End Get
            Set(ByVal value As String)
                Me("Sistema") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property FastMode() As Boolean
            Get
                Return CType(Me("FastMode"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("FastMode") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.BootloaderDC_190iD.My.MySettings
            Get
                Return Global.BootloaderDC_190iD.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
