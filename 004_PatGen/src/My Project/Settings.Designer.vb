Option Strict On
Option Explicit On

Namespace My

    ''' <summary>The user settings of PatGen (My Project/Settings.settings).</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("C:\AlviRex\BelneRex\PatGen\Patterns.plib")>
        Public Property OpenLibPath() As String
            Get
                Return CType(Me("OpenLibPath"), String)
            End Get
            Set
                Me("OpenLibPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("C:\AlviRex\BelneRex\PatGen\Patterns.plib")>
        Public Property SaveLibPath() As String
            Get
                Return CType(Me("SaveLibPath"), String)
            End Get
            Set
                Me("SaveLibPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("C:\AlviRex\BelneRex\PatGen\ViewPatterns.plib")>
        Public Property ViewLibPath() As String
            Get
                Return CType(Me("ViewLibPath"), String)
            End Get
            Set
                Me("ViewLibPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property MemberColors() As String
            Get
                Return CType(Me("MemberColors"), String)
            End Get
            Set
                Me("MemberColors") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property ShowMemberTopologyNotifications() As Boolean
            Get
                Return CType(Me("ShowMemberTopologyNotifications"), Boolean)
            End Get
            Set
                Me("ShowMemberTopologyNotifications") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("5;12;2;12")>
        Public Property ObjectSize() As String
            Get
                Return CType(Me("ObjectSize"), String)
            End Get
            Set
                Me("ObjectSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("PatGen")>
        Public Property ModelColor() As String
            Get
                Return CType(Me("ModelColor"), String)
            End Get
            Set
                Me("ModelColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property FadeBacksideObjects() As Boolean
            Get
                Return CType(Me("FadeBacksideObjects"), Boolean)
            End Get
            Set
                Me("FadeBacksideObjects") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False;True;True;True")>
        Public Property DrawBG() As String
            Get
                Return CType(Me("DrawBG"), String)
            End Get
            Set
                Me("DrawBG") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
