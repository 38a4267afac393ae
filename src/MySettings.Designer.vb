Option Strict On
Option Explicit On


<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.2.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("33")> _
    Public ReadOnly Property s0() As Byte
        Get
            Return CType(Me("s0"), Byte)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("89")> _
    Public ReadOnly Property s1() As Byte
        Get
            Return CType(Me("s1"), Byte)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("26")> _
    Public ReadOnly Property s2() As Byte
        Get
            Return CType(Me("s2"), Byte)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("37")> _
    Public ReadOnly Property s3() As Byte
        Get
            Return CType(Me("s3"), Byte)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Server() As String
        Get
            Return CType(Me("Server"), String)
        End Get
        Set(ByVal value As String)
            Me("Server") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property User() As String
        Get
            Return CType(Me("User"), String)
        End Get
        Set(ByVal value As String)
            Me("User") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property Idioma() As Integer
        Get
            Return CType(Me("Idioma"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Idioma") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property TPV() As String
        Get
            Return CType(Me("TPV"), String)
        End Get
        Set(ByVal value As String)
            Me("TPV") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Modelo() As String
        Get
            Return CType(Me("Modelo"), String)
        End Get
        Set(ByVal value As String)
            Me("Modelo") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property BDD() As String
        Get
            Return CType(Me("BDD"), String)
        End Get
        Set(ByVal value As String)
            Me("BDD") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Color() As String
        Get
            Return CType(Me("Color"), String)
        End Get
        Set(ByVal value As String)
            Me("Color") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("H")> _
    Public Property ToolBar() As Char
        Get
            Return CType(Me("ToolBar"), Char)
        End Get
        Set(ByVal value As Char)
            Me("ToolBar") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1.2")> _
    Public Property TF() As Double
        Get
            Return CType(Me("TF"), Double)
        End Get
        Set(ByVal value As Double)
            Me("TF") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property Help() As Boolean
        Get
            Return CType(Me("Help"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("Help") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("500")> _
    Public ReadOnly Property FitGridMs() As Integer
        Get
            Return CType(Me("FitGridMs"), Integer)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("packet size=4096;integrated security=true;pooling=false;data source=SERVER;initial cata" & _
        "log=BDD")> _
    Public ReadOnly Property CN() As String
        Get
            Return CType(Me("CN"), String)
        End Get
    End Property
End Class
