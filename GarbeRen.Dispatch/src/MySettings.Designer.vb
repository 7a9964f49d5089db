Option Strict On
Option Explicit On

Namespace My
<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
    
    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DispatchQueueFolder() As String
        Get
            Return CType(Me("DispatchQueueFolder"),String)
        End Get
        Set
            Me("DispatchQueueFolder") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DefaultJobLocation() As String
        Get
            Return CType(Me("DefaultJobLocation"),String)
        End Get
        Set
            Me("DefaultJobLocation") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DefaultOutputDWF() As Boolean
        Get
            Return CType(Me("DefaultOutputDWF"),Boolean)
        End Get
        Set
            Me("DefaultOutputDWF") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DefaultOutputDWFx() As Boolean
        Get
            Return CType(Me("DefaultOutputDWFx"),Boolean)
        End Get
        Set
            Me("DefaultOutputDWFx") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DefaultOutputPDF() As Boolean
        Get
            Return CType(Me("DefaultOutputPDF"),Boolean)
        End Get
        Set
            Me("DefaultOutputPDF") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DefaultNotifyEmailAddress() As String
        Get
            Return CType(Me("DefaultNotifyEmailAddress"),String)
        End Get
        Set
            Me("DefaultNotifyEmailAddress") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property NeedSettingsUpgrade() As Boolean
        Get
            Return CType(Me("NeedSettingsUpgrade"),Boolean)
        End Get
        Set
            Me("NeedSettingsUpgrade") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("smtp.office365.com")>  _
    Public Property EmailServerName() As String
        Get
            Return CType(Me("EmailServerName"),String)
        End Get
        Set
            Me("EmailServerName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("587")>  _
    Public Property EmailPort() As String
        Get
            Return CType(Me("EmailPort"),String)
        End Get
        Set
            Me("EmailPort") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property EmailAddress() As String
        Get
            Return CType(Me("EmailAddress"),String)
        End Get
        Set
            Me("EmailAddress") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property EmailPassword() As String
        Get
            Return CType(Me("EmailPassword"),String)
        End Get
        Set
            Me("EmailPassword") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property EmailUseSSL() As Boolean
        Get
            Return CType(Me("EmailUseSSL"),Boolean)
        End Get
        Set
            Me("EmailUseSSL") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property SendNewJobEmail() As Boolean
        Get
            Return CType(Me("SendNewJobEmail"),Boolean)
        End Get
        Set
            Me("SendNewJobEmail") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
    Public Property GarbeRenPlatform() As Integer
        Get
            Return CType(Me("GarbeRenPlatform"),Integer)
        End Get
        Set
            Me("GarbeRenPlatform") = value
        End Set
    End Property
End Class
End Namespace
