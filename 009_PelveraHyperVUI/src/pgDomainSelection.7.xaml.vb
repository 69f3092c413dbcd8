Imports System.Windows.Controls
Imports System.Data.SqlClient
Imports Pelvera.Windows.Application
Imports WinForms = System.Windows.Forms
Imports System.Threading.Thread
Imports Hyper_V_Suite_Common.General_Common
Imports Hyper_V_Suite_Common.FrameworkCommon
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mVariables
Imports Pelvera.Diagnostics.Hyper_V
Imports System.Net.NetworkInformation
Imports CheckBox = System.Windows.Controls.CheckBox
Imports System.Management
Imports Microsoft.Win32
Imports System.Windows.Media.Effects
Imports Pelvera.DirectoryServices
Imports System.DirectoryServices
Imports Pelvera.Administration.Hyper_V
Imports Pelvera.ReportServices.Hyper_V
Imports Pelvera.Hyper_V.Common

Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Because these fields are declared WithEvents, any Handles clause in this partial class binds
    ''' to whatever control a field currently holds. Assigning a new control moves those handlers to
    ''' it, and assigning Nothing leaves them unattached.
    ''' </summary>
    Friend WithEvents grdHost As System.Windows.Controls.Grid
    Friend WithEvents lblHostName As System.Windows.Controls.Label
    Friend WithEvents chkHostCurrentCredentials As System.Windows.Controls.CheckBox
    Friend WithEvents lblHostUserName As System.Windows.Controls.Label
    Friend WithEvents cmbHostUserName As System.Windows.Controls.ComboBox
    Friend WithEvents lblHostPassword As System.Windows.Controls.Label
    ''' <summary>
    ''' PasswordBox.Password is not a dependency property, so it cannot be data-bound. Code must
    ''' read and clear it directly on the control.
    ''' </summary>
    Friend WithEvents pwdHostPassword As System.Windows.Controls.PasswordBox
    Friend WithEvents chkHostSavePassword As System.Windows.Controls.CheckBox
    Friend WithEvents btnHostValidate As System.Windows.Controls.Button
    Friend WithEvents btnHostCancel As System.Windows.Controls.Button
    Friend WithEvents tiDomain As System.Windows.Controls.TabItem
    Friend WithEvents grdDomainOptions As System.Windows.Controls.Grid
    Friend WithEvents rbAllServers As System.Windows.Controls.RadioButton
    ''' <summary>
    ''' Each help ToggleButton sits beside its own Popup and Label. A Popup renders its content only
    ''' while IsOpen is True, so hiding a Popup's content means closing the Popup.
    ''' </summary>
    Friend WithEvents tbtnAllServersHelp As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents popAllServersHelp As System.Windows.Controls.Primitives.Popup
    Friend WithEvents lblAllServersHelp As System.Windows.Controls.Label
    Friend WithEvents rbSelectedServers As System.Windows.Controls.RadioButton
    Friend WithEvents tbtnSelectedServersHelp As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents popSelectedServersHelp As System.Windows.Controls.Primitives.Popup
    Friend WithEvents lblSelectedServersHelp As System.Windows.Controls.Label
    Friend WithEvents btnDomainNext As System.Windows.Controls.Button
    ''' <summary>
    ''' The domain credential fields live inside this Popup, so they are visible only while it is
    ''' open.
    ''' </summary>
    Friend WithEvents popDomainCredentials As System.Windows.Controls.Primitives.Popup
    Friend WithEvents grdDomainCredentials As System.Windows.Controls.Grid
    Friend WithEvents chkDomainCurrentCredentials As System.Windows.Controls.CheckBox
    Friend WithEvents cmbDomainUserName As System.Windows.Controls.ComboBox
    Friend WithEvents lblDomainPassword As System.Windows.Controls.Label
    Friend WithEvents pwdDomainPassword As System.Windows.Controls.PasswordBox
    Friend WithEvents chkDomainSavePassword As System.Windows.Controls.CheckBox
    Friend WithEvents lblDomainStatus As System.Windows.Controls.Label
    Friend WithEvents spDomainProgress As System.Windows.Controls.StackPanel
    Friend WithEvents tbDomainProgress As System.Windows.Controls.TextBlock
    Friend WithEvents pbDomainProgress As System.Windows.Controls.ProgressBar
    Friend WithEvents btnDomainValidate As System.Windows.Controls.Button
    Friend WithEvents spADTree As System.Windows.Controls.StackPanel
    Friend WithEvents tvADTree As System.Windows.Controls.TreeView
    Friend WithEvents tviADTree As System.Windows.Controls.TreeViewItem
    Friend WithEvents btnBrowseAD As System.Windows.Controls.Button
    Friend WithEvents imgBrowseAD As System.Windows.Controls.Image
    ''' <summary>
    ''' This second credential Popup is a separate set of controls from popDomainCredentials, and
    ''' its user name is a TextBox rather than a ComboBox.
    ''' </summary>
    Friend WithEvents popCredentials As System.Windows.Controls.Primitives.Popup
    Friend WithEvents tbCredentialsTitle As System.Windows.Controls.TextBlock
    Friend WithEvents txtCredentialUserName As System.Windows.Controls.TextBox
    Friend WithEvents pwdCredentialPassword As System.Windows.Controls.PasswordBox
    Friend WithEvents lblCredentialsError As System.Windows.Controls.Label
    Friend WithEvents btnCredentialsOK As System.Windows.Controls.Button
    Friend WithEvents btnCredentialsCancel As System.Windows.Controls.Button
    ''' <summary>
    ''' The server progress controls are separate from spDomainProgress, so each lookup shows its
    ''' own progress.
    ''' </summary>
    Friend WithEvents spServersProgress As System.Windows.Controls.StackPanel
    Friend WithEvents tbServersProgress As System.Windows.Controls.TextBlock
    Friend WithEvents pbServersProgress As System.Windows.Controls.ProgressBar
    Friend WithEvents btnServersStop As System.Windows.Controls.Button
    Friend WithEvents btnServersOK As System.Windows.Controls.Button

End Class
