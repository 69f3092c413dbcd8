' Holds the state and setup of a Windows Forms dialog that chooses domains, servers, shares and
' scan profiles for reports. It keeps user-facing help texts, boolean flags, report and
' scan-profile settings, and one DataHandler created with the form. The constructor hands that
' DataHandler to four other variables before InitializeComponent builds the controls, and Dispose
' frees designer components before disposing the base form.
Imports SELLETOCommon.mVariables.CollectionHelper
Imports WelraTor
Imports SELLETOCommon
Imports SELLETOCommon.mVariables


Namespace NorbeVo
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmEnterpriseWithShare

    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton

    Private Const FormIdentifier As String = "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare"
    ''' <summary>
    ''' These four texts are guidance for the user on domain, domain-scan, server and share
    ''' selection.
    ''' </summary>
    Private Const DomainSelectionDescription As String = "Select one or more domains. Click on the Apply To button in order to apply the same list of domains for all the selected Reports."
    Private Const DomainScanDescription As String = "To generate the report for all servers in a domain, select the domain, or select a set of servers to restrict the domain scan. Or you may select a Scan Profile."
    Private Const ServerSelectionDescription As String = "Select a server to view available users and groups."
    Private Const ShareSelectionDescription As String = "View and select Shares and Folders available from computers displayed below."
    Private mblnFlag1 As Boolean
    Private mblnFlag2 As Boolean
    Private mblnFlag3 As Boolean
    Private mblnFlag4 As Boolean
    Private mblnFlag5 As Boolean
    Dim mshtValue As Short
    Private mblnFlag6 As Boolean
    Dim mblnFlag7 As Boolean
    Dim mblnFlag8 As Boolean
    Dim mblnFlag9 As Boolean
    Private menmHostInputOption As mVariables.ReportHostInputOptionEnum
    Private strCurrentReportFullPath As String
    Private menmScanProfileType As mVariables.ScanProfileTypeEnum
    ''' <summary>
    ''' Public, and Nothing until something assigns a Collection to it.
    ''' </summary>
    Public colSharedFoldersInfo As Collection
    Private mblnFlag10 As Boolean = False
    ''' <summary>
    ''' Created with the form, so it is not Nothing when the constructor body runs.
    ''' </summary>
    Private mobjSearchInfo As SearchInfo = New SearchInfo()
    Private mstrText1 As String = String.Empty
    Private mstrText2 As String = String.Empty
    Private mblnFlag11 As Boolean = False
    Private mobjSharedFolderInfo As SharedFolderInfo
    Private mlvwList As System.Windows.Forms.ListView
    ''' <summary>
    ''' Field initializers run before the constructor body, so this instance already exists when it
    ''' is handed out below.
    ''' </summary>
    Private mobjDataHandler As DataHandler = New DataHandler()

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        ' The form's pieces name the one data handler objDbHandler, objDataHandler, GObj_DataHandler
        ' and pSchedNow.
        objDbHandler = mobjDataHandler
        objDataHandler = mobjDataHandler
        GObj_DataHandler = mobjDataHandler
        pSchedNow = mobjDataHandler
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' components stays Nothing if the designer added no components, and this check skips it
        ' then.
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form is disposed even when Disposing is False.
        MyBase.Dispose(Disposing)
    End Sub
End Class
End Namespace
