' The project's settings (My.Settings), as written from My Project\Settings.settings.
Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property RemoveImg() As Boolean
            Get
                Return CType(Me("RemoveImg"), Boolean)
            End Get
            Set(value As Boolean)
                Me("RemoveImg") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property RemoveColor() As Boolean
            Get
                Return CType(Me("RemoveColor"), Boolean)
            End Get
            Set(value As Boolean)
                Me("RemoveColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("-2119578145")>
        Public Property bom_LastVehHash() As Integer
            Get
                Return CType(Me("bom_LastVehHash"), Integer)
            End Get
            Set(value As Integer)
                Me("bom_LastVehHash") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("WILLARD FACTION")>
        Public Property bom_LastVehName() As String
            Get
                Return CType(Me("bom_LastVehName"), String)
            End Get
            Set(value As String)
                Me("bom_LastVehName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("861409633")>
        Public Property ga_LastVehHash() As Integer
            Get
                Return CType(Me("ga_LastVehHash"), Integer)
            End Get
            Set(value As Integer)
                Me("ga_LastVehHash") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("SHITZU JETMAX")>
        Public Property ga_LastVehName() As String
            Get
                Return CType(Me("ga_LastVehName"), String)
            End Get
            Set(value As String)
                Me("ga_LastVehName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("-2128233223")>
        Public Property lrs_LastVehHash() As Integer
            Get
                Return CType(Me("lrs_LastVehHash"), Integer)
            End Get
            Set(value As Integer)
                Me("lrs_LastVehHash") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("NAGASAKI BLAZER")>
        Public Property lrs_LastVehName() As String
            Get
                Return CType(Me("lrs_LastVehName"), String)
            End Get
            Set(value As String)
                Me("lrs_LastVehName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("-1216765807")>
        Public Property pdm_LastVehHash() As Integer
            Get
                Return CType(Me("pdm_LastVehHash"), Integer)
            End Get
            Set(value As Integer)
                Me("pdm_LastVehHash") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("TRUFFADE ADDER")>
        Public Property pdm_LastVehName() As String
            Get
                Return CType(Me("pdm_LastVehName"), String)
            End Get
            Set(value As String)
                Me("pdm_LastVehName") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
