Option Strict On
Option Explicit On



<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
    
    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    ''' <summary>
    ''' The account the connect-as lists put first; with no name kept, the logged-on user is used.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute()> _
    Public Property CC_CurrentUser() As ConnectAsUser
        Get
            If Me("CC_CurrentUser") Is Nothing Then Me("CC_CurrentUser") = New ConnectAsUser()
            Return CType(Me("CC_CurrentUser"), ConnectAsUser)
        End Get
        Set(ByVal value As ConnectAsUser)
            Me("CC_CurrentUser") = value
        End Set
    End Property
End Class

''' <summary>A user account as the settings keep it (DOMAIN\name).</summary>
<Global.System.Serializable()> _
Public Class ConnectAsUser
    Public Property Name As String = ""
End Class


Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.Pelvera.Hyper_V.UI.MySettings
            Get
                Return Global.Pelvera.Hyper_V.UI.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
