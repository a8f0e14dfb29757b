Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' User-scoped defaults of the extension. ocSettings copies them into its default property set
    ''' (and so into a new user.config); the user's values live in that user.config. qryExtentType 8 is
    ''' elrimexQueryExtentType4Xtn.FullExtent, comToolDescSelected 17 the tool &amp;H11.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("ElriMexXtn")> _
        Public Property appPrefix() As String
            Get
                Return CType(Me("appPrefix"), String)
            End Get
            Set(ByVal value As String)
                Me("appPrefix") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("lyr")> _
        Public Property xtnConfSubDirLyr() As String
            Get
                Return CType(Me("xtnConfSubDirLyr"), String)
            End Get
            Set(ByVal value As String)
                Me("xtnConfSubDirLyr") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("en")> _
        Public Property xtnLanguage() As String
            Get
                Return CType(Me("xtnLanguage"), String)
            End Get
            Set(ByVal value As String)
                Me("xtnLanguage") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("30")> _
        Public Property comTimeOut() As Integer
            Get
                Return CType(Me("comTimeOut"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("comTimeOut") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("0")> _
        Public Property qryMinScale() As Double
            Get
                Return CType(Me("qryMinScale"), Double)
            End Get
            Set(ByVal value As Double)
                Me("qryMinScale") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("8")> _
        Public Property qryExtentType() As Integer
            Get
                Return CType(Me("qryExtentType"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("qryExtentType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("17")> _
        Public Property comToolDescSelected() As Integer
            Get
                Return CType(Me("comToolDescSelected"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("comToolDescSelected") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.ArcMapClassElriMex.My.MySettings
            Get
                Return Global.ArcMapClassElriMex.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
