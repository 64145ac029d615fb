Imports System.Configuration

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <UserScopedSettingAttribute(), DefaultSettingValueAttribute("127.0.0.1")> _
        Public Property dbAddr() As String
            Get
                Return CType(Me("dbAddr"), String)
            End Get
            Set(value As String)
                Me("dbAddr") = value
            End Set
        End Property

        <UserScopedSettingAttribute(), DefaultSettingValueAttribute("4133")> _
        Public Property dbPort() As Integer
            Get
                Return CType(Me("dbPort"), Integer)
            End Get
            Set(value As Integer)
                Me("dbPort") = value
            End Set
        End Property

        <UserScopedSettingAttribute(), DefaultSettingValueAttribute("sa")> _
        Public Property dbUser() As String
            Get
                Return CType(Me("dbUser"), String)
            End Get
            Set(value As String)
                Me("dbUser") = value
            End Set
        End Property

        <UserScopedSettingAttribute(), DefaultSettingValueAttribute("sa")> _
        Public Property dbPass() As String
            Get
                Return CType(Me("dbPass"), String)
            End Get
            Set(value As String)
                Me("dbPass") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.ExportPlanetdata.My.MySettings
            Get
                Return Global.ExportPlanetdata.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
