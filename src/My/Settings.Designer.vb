Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("8035")> _
        Public ReadOnly Property Port() As Integer
            Get
                Return CType(Me("Port"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("15")> _
        Public ReadOnly Property UserTimeout() As Integer
            Get
                Return CType(Me("UserTimeout"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("10")> _
        Public ReadOnly Property MaxConnections() As Integer
            Get
                Return CType(Me("MaxConnections"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("5")> _
        Public ReadOnly Property MaxConcurrentUsers() As Integer
            Get
                Return CType(Me("MaxConcurrentUsers"), Integer)
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("30")> _
        Public Property MaxLeaseDays() As Integer
            Get
                Return CType(Me("MaxLeaseDays"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("MaxLeaseDays") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogCommMessages() As Boolean
            Get
                Return CType(Me("LogCommMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogCommMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogErrorMessages() As Boolean
            Get
                Return CType(Me("LogErrorMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogErrorMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogServiceMessages() As Boolean
            Get
                Return CType(Me("LogServiceMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogServiceMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogFileMessages() As Boolean
            Get
                Return CType(Me("LogFileMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogFileMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogCheckMessages() As Boolean
            Get
                Return CType(Me("LogCheckMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogCheckMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogLeaseMessages() As Boolean
            Get
                Return CType(Me("LogLeaseMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogLeaseMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogTimeoutMessages() As Boolean
            Get
                Return CType(Me("LogTimeoutMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogTimeoutMessages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property LogStatusMessages() As Boolean
            Get
                Return CType(Me("LogStatusMessages"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LogStatusMessages") = value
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
        Friend ReadOnly Property Settings() As Global.VelmeVio.My.MySettings
            Get
                Return Global.VelmeVio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
