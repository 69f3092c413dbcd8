' Holds the settings a caller sets before a report runs: account and ACE filters, permission
' lists, flags, connection and data-handler objects, and the window handles and text boxes used
' for progress display. It also serves fixed catalogs of report IDs, titles, descriptions and
' categories. A report ID is "Report" followed by a number, and the number decides its category:
' 201 to 299 are permission reports, and every other number is a domain, user or resource report.
' GetReportTitles reads the current tab from the data handler, so GObj_DataHandler must be
' assigned first. BuildFolderPathCondition and GetCriteriaDescription turn caller input into
' condition and description text.
Imports ARKWECommon
Imports Utilities.DatabaseHelpers
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.ComponentModel

<ProgId("Reports_NET.Reports")>
Partial Public Class Reports

#Region "Variables"

#Region "Private Variables"

    ''' <summary>
    ''' Assigned only through GObj_DataHandler. CurrentFilter and GetReportTitles dereference it, so
    ''' both fail until a handler has been supplied.
    ''' </summary>
    Private _dataHandler As DataHandler

    ''' <summary>
    ''' These handles are kept as plain Integers. The code here only stores them and hands them back
    ''' through the matching properties.
    ''' </summary>
    Private _statusWindowHandle As Integer
    Private _folderNameWindowHandle As Integer
    ''' <summary>
    ''' These control fields hold the same instances the caller passed in, so text written through
    ''' either side shows in one control.
    ''' </summary>
    Private _folderTextBox As System.Windows.Forms.RichTextBox
    Private _folderProcessingTextBox As System.Windows.Forms.RichTextBox
    Private _powerExportFolderTextBox As System.Windows.Forms.TextBox
    Private _powerExportFolderProcessingTextBox As System.Windows.Forms.TextBox
    Private _statusTextBox As System.Windows.Forms.TextBox
    Private _cancelWindowHandle As Integer
    ''' <summary>
    ''' The account name is stored as given. Only its property getter and setter touch it here.
    ''' </summary>
    Private _connectAsUserName As String


    Private _connectAsUserPassword As String
    Private _enumMode As Integer
    Private _includeSid As Boolean
    Private _includeMembership As Boolean
    Private _isAuditReport As Boolean
    Private _isBasic As Boolean
    ''' <summary>
    ''' The audit selection is held untouched for whatever code reads AuditReportInfoSelection.
    ''' </summary>
    Private _auditReportInfoSelection As SELLETOCommon.AuditInfoSelection
    ''' <summary>
    ''' WithEvents lets methods attach to this worker's events with a Handles clause. The worker is
    ''' created along with the Reports instance, not on demand.
    ''' </summary>
    Friend WithEvents Worker As New System.ComponentModel.BackgroundWorker
    Private _ValidatorInfo As SELLETOCommon.ValidatorStreamInfo
    Private _hideIdenticalPermissions As Boolean

#End Region

#End Region

#Region "Properties"

#Region "service Proerties"

#Region "Input Validation Properties"

    ''' <summary>
    ''' These three validation values have no checks here. They are stored and returned exactly as
    ''' set.
    ''' </summary>
    Private _DomainCondition As String
    Private _ServerCondition As String
    Private _IsSQLExport As Boolean

#End Region


    ''' <summary>
    ''' This is a plain pass-through. The getter returns whatever was last assigned, including
    ''' Nothing.
    ''' </summary>
    Public Property ValidatorInfo() As SELLETOCommon.ValidatorStreamInfo
        Get
            Return _ValidatorInfo
        End Get
        Set(ByVal value As SELLETOCommon.ValidatorStreamInfo)
            _ValidatorInfo = value
        End Set
    End Property

    Public Property AuditReportInfoSelection() As SELLETOCommon.AuditInfoSelection
        Get
            Return _auditReportInfoSelection
        End Get
        Set(ByVal value As SELLETOCommon.AuditInfoSelection)
            _auditReportInfoSelection = value

        End Set
    End Property
    Public Property IsBasic() As Boolean
        Get
            Return _isBasic
        End Get
        Set(ByVal value As Boolean)
            _isBasic = value
        End Set
    End Property
    Public Property IncludeSID() As Boolean
        Get
            Return _includeSid
        End Get
        Set(ByVal value As Boolean)
            _includeSid = value
        End Set
    End Property

    Public Property IncludeMembership() As Boolean
        Get
            Return _includeMembership
        End Get
        Set(ByVal value As Boolean)
            _includeMembership = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field lives in the partial class. This property only forwards reads and writes
    ''' to it.
    ''' </summary>
    Public Property InheritanceMode() As Integer
        Get
            Return _inheritanceMode
        End Get
        Set(ByVal value As Integer)
            _inheritanceMode = value
        End Set
    End Property

    Public Property ExactPermissions() As Boolean
        Get
            Return _exactPermissions
        End Get
        Set(ByVal value As Boolean)
            _exactPermissions = value
        End Set
    End Property
    Public Property IncludeFiles() As Boolean
        Get
            Return _includeFiles
        End Get
        Set(ByVal value As Boolean)
            _includeFiles = value
        End Set
    End Property

    Public Property IsAuditReport() As Boolean
        Get
            Return _isAuditReport
        End Get
        Set(ByVal value As Boolean)
            _isAuditReport = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' This property reads and writes _isCollecting, so setting it also changes any logic that
    ''' tests _isCollecting. BuildFolderPathCondition chooses its column from this flag.
    ''' </summary>
    Public Property IsSearchReport() As Boolean
        Get
            Return _isCollecting
        End Get
        Set(ByVal value As Boolean)
            _isCollecting = value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            Return _reportName
        End Get
        Set(ByVal value As String)
            _reportName = value
        End Set
    End Property

    ''' <summary>
    ''' The list is handed out by reference, so a caller that adds to the returned list changes the
    ''' list this object holds.
    ''' </summary>
    Public Property SelectedAceTypes() As Collections.Generic.List(Of String)
        Get
            Return _selectedAceTypes
        End Get
        Set(ByVal value As Collections.Generic.List(Of String))
            _selectedAceTypes = value
        End Set
    End Property

    Public Property BasicPermissions() As Collections.Generic.List(Of String)
        Get
            Return _basicPermissions
        End Get
        Set(ByVal value As Collections.Generic.List(Of String))
            _basicPermissions = value
        End Set
    End Property
    Public Property CommonPermissions() As Collections.Generic.List(Of String)
        Get
            Return _commonPermissions
        End Get
        Set(ByVal value As Collections.Generic.List(Of String))
            _commonPermissions = value

        End Set
    End Property
    Public Property AdvancedPermissions() As Collections.Generic.List(Of String)
        Get
            Return _advancedPermissions
        End Get
        Set(ByVal value As Collections.Generic.List(Of String))
            _advancedPermissions = value

        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            Return _enumMode
        End Get
        Set(ByVal value As Integer)
            _enumMode = value

        End Set
    End Property

    ''' <summary>
    ''' Together with ConnectAsUserPassword, this holds an alternate account's credentials exactly
    ''' as supplied.
    ''' </summary>
    Public Property ConnectAsUserName() As String
        Get
            Return _connectAsUserName
        End Get
        Set(ByVal value As String)
            _connectAsUserName = value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            Return _connectAsUserPassword
        End Get
        Set(ByVal value As String)
            _connectAsUserPassword = value
        End Set
    End Property

    Public Property HideIdenticalPermissions() As Boolean
        Get
            Return _hideIdenticalPermissions
        End Get
        Set(ByVal value As Boolean)
            _hideIdenticalPermissions = value
        End Set
    End Property

    Public Property DomainCondition() As String
        Get
            Return _DomainCondition
        End Get
        Set(ByVal value As String)
            _DomainCondition = value
        End Set
    End Property

    Public Property ServerCondition() As String
        Get
            Return _ServerCondition
        End Get
        Set(ByVal value As String)
            _ServerCondition = value
        End Set
    End Property

    Public Property IsSQLExport() As Boolean
        Get
            Return _IsSQLExport
        End Get
        Set(ByVal value As Boolean)
            _IsSQLExport = value
        End Set
    End Property

    ''' <summary>
    ''' GetFilter is evaluated against the current data handler on every read, and nothing is
    ''' cached, so each read can reflect changes in the handler.
    ''' </summary>
    Private ReadOnly Property CurrentFilter() As String
        Get
            Return GetFilter(_dataHandler)
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Service Window Notification"

#Region "Declaration"

    ''' <summary>
    ''' Receives the raw path from PutUNCFolderPathName. No trimming or validation is applied.
    ''' </summary>
    Private _filterClause As String

#End Region

    ''' <summary>
    ''' Stores the path verbatim, so an empty or Nothing argument overwrites any earlier value.
    ''' </summary>
    Public Sub PutUNCFolderPathName(ByVal strPath As String)

        _filterClause = strPath

    End Sub


    ''' <summary>
    ''' Builds a LIKE clause matching the path anywhere in the column. For "\\srv\share" with the
    ''' default field outside search mode, the result is "([Folder Path] like " plus
    ''' Quotes("%\\srv\share%") plus ")". When ISEmpty reports the path as empty, the result is
    ''' Nothing.
    ''' </summary>
    Private Function BuildFolderPathCondition(ByVal strFolderPath As String, Optional ByVal strFieldName As String = "[Folder Path]") As String

        ' Any runtime error in the body jumps to the handler below. The handler logs the error and
        ' makes the function return Nothing, so callers never see an exception from this method.
        On Error GoTo Err_GetUNCFolderPathNameSQLCondition

        Dim strUNCFolderPathNameSQLCondition As String

        strUNCFolderPathNameSQLCondition = Nothing

        If Not ISEmpty(strFolderPath) Then

            ' Not binds looser than "=", so this reads Not (IsSearchReport = True). The branch
            ' therefore runs whenever the report is not a search report.
            If Not IsSearchReport = True Then
                strUNCFolderPathNameSQLCondition = "(" & strFieldName & " like " & Quotes("%" & strFolderPath & "%") & ")"
            Else ' This Logic is Added For Search Report Where There Is No Folder Path
                ' Search mode ignores strFieldName and always matches against [Folder or File
                ' Path].
                strUNCFolderPathNameSQLCondition = "([Folder or File Path] like " & Quotes("%" & strFolderPath & "%") & ")"
            End If
        End If

' The normal path and the error path both leave through this label, so the function result is
' assigned in one place.
Exit_GetUNCFolderPathNameSQLCondition:
        BuildFolderPathCondition = strUNCFolderPathNameSQLCondition
        Exit Function

Err_GetUNCFolderPathNameSQLCondition:
        ' The log entry uses the name GetUNCFolderPathNameSQLCondition rather than
        ' BuildFolderPathCondition, so search logs under that name.
        Call WriteToLog(Err.Number, Err.Description, "Reports", "GetUNCFolderPathNameSQLCondition")
        strUNCFolderPathNameSQLCondition = Nothing
        ' Resume clears the error state before control goes to the exit label, and the result is
        ' reset to Nothing first.
        Resume Exit_GetUNCFolderPathNameSQLCondition

    End Function

#End Region
#Region "Constants and Variables"

    Private Const EnumeratorText As String = "Enumerator"

    Private Const SameAsParentText As String = "Same as parent"

    ''' <summary>
    ''' Takes an Object so late-bound and COM callers can pass the handler. CType throws
    ''' InvalidCastException if the value is not a DataHandler.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            _dataHandler = CType(Value, DataHandler)

        End Set
    End Property
    ''' <summary>
    ''' This handle and the two that follow are stored as Integers. CurrentWindowHandle below is a
    ''' String.
    ''' </summary>
    Public Property PermissionsReportStatusWindowHandle() As Integer
        Get
            Return _statusWindowHandle
        End Get
        Set(ByVal Value As Integer)
            _statusWindowHandle = Value

        End Set
    End Property
    Public Property PermissionsReportFolderNameWindowHandle() As Integer
        Get
            Return _folderNameWindowHandle
        End Get
        Set(ByVal Value As Integer)
            _folderNameWindowHandle = Value

        End Set
    End Property
    Public Property PermissionReportFolderTexbox() As System.Windows.Forms.RichTextBox
        Get
            Return _folderTextBox
        End Get
        Set(ByVal Value As System.Windows.Forms.RichTextBox)
            _folderTextBox = Value

        End Set
    End Property

    Public Property PermissionReportFolderProcessingTexbox() As System.Windows.Forms.RichTextBox
        Get
            Return _folderProcessingTextBox
        End Get
        Set(ByVal Value As System.Windows.Forms.RichTextBox)
            _folderProcessingTextBox = Value
        End Set
    End Property


    ''' <summary>
    ''' These two text boxes are simple TextBox controls, unlike the RichTextBox pair above.
    ''' </summary>
    Public Property PermissionReportFolderTexbox_PowerExport() As System.Windows.Forms.TextBox
        Get
            Return _powerExportFolderTextBox
        End Get
        Set(ByVal Value As System.Windows.Forms.TextBox)
            _powerExportFolderTextBox = Value

        End Set
    End Property
    Public Property PermissionReportFolderProcessingTexbox_PowerExport() As System.Windows.Forms.TextBox
        Get
            Return _powerExportFolderProcessingTextBox
        End Get
        Set(ByVal Value As System.Windows.Forms.TextBox)
            _powerExportFolderProcessingTextBox = Value
        End Set
    End Property
    Public Property PermissionsReportCancelWindowHandle() As Integer
        Get
            Return _cancelWindowHandle
        End Get
        Set(ByVal Value As Integer)
            _cancelWindowHandle = Value

        End Set
    End Property

    ''' <summary>
    ''' Despite its name, this property reads and writes _statusTextBox, the status text box field.
    ''' </summary>
    Public Property PermissionReportCancel() As System.Windows.Forms.TextBox
        Get
            Return _statusTextBox
        End Get
        Set(ByVal Value As System.Windows.Forms.TextBox)
            _statusTextBox = Value

        End Set
    End Property
    Public Property CurrentWindowHandle() As String
        Get
            Return _currentWindowHandle
        End Get
        Set(ByVal Value As String)
            _currentWindowHandle = Value

        End Set
    End Property

    ''' <summary>
    ''' Write-only and typed as Object for the same reason as GObj_DataHandler. The value is cast to
    ''' SELLETOCommon.ConnectionManager, and a mismatched type throws at assignment.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            _connectionManager = CType(Value, SELLETOCommon.ConnectionManager)
        End Set
    End Property

#End Region

#Region "Report Details"

    ''' <summary>
    ''' Because this is the class's Default property, reports("Report16") calls it directly. It has
    ''' no As clause, so it returns Object. Any ID not listed returns an empty string.
    ''' </summary>
    Default Public ReadOnly Property GetReportDescription(ByVal strReportID As String)
        Get
            Select Case strReportID
                Case "Report1"
                    Return "This report lists the trusted and trusting domains."
                Case "Report2"
                    Return "This report lists all servers with their OS Type, Server Type, Service Pack and Build Number."
                Case "Report3"
                    Return "This report lists all servers with the installed Windows Operating System."
                Case "Report4"
                    Return "This report lists all Domain Controllers (PDC and BDC)."
                Case "Report5"
                    Return "This report lists all Servers running with IIS, Exchange Server and SQL Server."
                Case "Report6"
                    Return "This report lists all Servers running with TCP/IP,FTP and Telnet services."
                Case "Report7"
                    Return "This report list all Servers that have AUDITING Enabled or Disabled."
                Case "Report8"
                    Return "This report lists all Built-in and Custom User accounts, and Local and Global Group accounts in a machine."
                Case "Report9"
                    Return "This report lists all Built-in and Custom User accounts in a machine."
                Case "Report10"
                    Return "This report lists all Local and Global Group accounts in a machine."
                Case "Report11"
                    Return "This report lists all Built-in and Custom User accounts that are Disabled or Active."
                Case "Report12"
                    Return "This report lists all Built-in and Custom User accounts that are locked-out or not locked-out."
                Case "Report13"
                    Return "This report lists all Built-in and Custom User accounts with their password settings (Password never expires, User must change password at next logon and User cannot change password)."
                ' This entry is keyed "Report114", the same ID that GetReportName and the Users
                ' and Groups title list use.
                Case "Report114"
                    Return "This report lists the User and Group accounts that belong to a Built-in or Custom Group."
                Case "Report15"
                    Return "This report lists all User and Group accounts with their Log on rights (Log on locally, Log on as a service and Log on as a batch job)."
                Case "Report16"
                    Return "This report lists all shares with their Path, Maximum Uses and comment."
                Case "Report17"
                    Return "This report lists all shares with their corresponding permissions."
                Case "Report18"
                    Return "This report lists all the members of a group along with their sub-group members."
                Case "Report301"
                    Return "This report lists all machines with their currently logged on User account."
                Case "Report302"
                    Return "This report lists all machines with their shared Printers."
                Case "Report303"
                    Return "This report lists all machines with their logical drives and their size."
                Case "Report304"
                    Return "This report lists all scheduled tasks in a machine."
                Case "Report305"
                    Return "This report lists all installed applications in a machine."
                Case "Report318"
                    Return "This report lists the privileges assigned for all accounts in a machine."
                Case "Report222"
                    Return "This report lists the folder permissions assigned to a specific user/group account."
                Case "Report224"
                    Return "This report lists the effective permissions assigned to a specific user/group account for a set of folders."
                Case "Report225"
                    Return "This report lists the effective permissions assigned to a specific user/group account for files available in a set of folders."
                Case "Report211"
                    Return "This report lists the permissions assigned to a specific folder."
                Case "Report213"
                    Return "This report lists the permissions (explicit and inherit) assigned to the users for a set of folders."
                Case "Report214"
                    Return "This report lists the effective permissions for users and groups assigned to set of folders."
                Case "Report215"
                    Return "This report lists the effective permissions for users and groups assigned to files available in a set of folders."
                Case "Report223"
                    Return "This report lists the file permissions assigned to a specific user/group account."
                Case "Report212"
                    Return "This report lists the permissions assigned to files under a specific folder."

                Case Else
                    Return ""
            End Select
        End Get
    End Property


    ''' <summary>
    ''' A new array is built on every call, and Clone returns a further copy typed as Object, which
    ''' converts implicitly to String().
    ''' </summary>
    Public ReadOnly Property GetReportCategories() As String()
        Get
            Dim strCategories As String() = New String() {"Permissions", "Shares and Resources", "Users and Groups", "Domains"}
            GetReportCategories = strCategories.Clone
        End Get
    End Property

    ''' <summary>
    ''' Each entry is "display name;number", and callers split on the semicolon. The numbers follow
    ''' the "If Permission Then 2 Else 1" rule in GetReportCategoryIDForReport.
    ''' </summary>
    Public ReadOnly Property GetDisplayNameOfReportCategories() As String()
        Get
            Dim strCategories As String() = New String() {"Domains, Users and Groups and Shares and Resources;1", "Permissions;2"}
            GetDisplayNameOfReportCategories = strCategories.Clone
        End Get

    End Property
    ''' <summary>
    ''' The category comes from the number left after removing "Report". For example, "Report222"
    ''' gives 222, a permission report, while "Report114" gives 114 and "Report301" gives 301, both
    ''' domain/user/resource reports.
    ''' </summary>
    Public ReadOnly Property GetReportCategoryIDForReport(ByVal strReportID As String) As Short
        Get
            Dim intCategoryID As Short = 0 'If Permission Then 2 Else 1

            ' CShort throws if the remaining text is not numeric, or if it is above 32767, which
            ' overflows Short.
            Dim intReportIDNumeric As Short = CShort(Replace(strReportID, "Report", ""))

            ' And evaluates both comparisons. Both ends are exclusive, so 200 and 300 fall into
            ' the non-permission category.
            If intReportIDNumeric > 200 And intReportIDNumeric < 300 Then
                intCategoryID = ReportCategory.ReportCategory_PERMISSIONS_REPORTS
            Else
                intCategoryID = ReportCategory.ReportCategory_DOMAIN_USER_RESOURCE_REPORTS
            End If

            Return intCategoryID
        End Get
    End Property

    ''' <summary>
    ''' Maps a category number back to the tab names that GetReportTitles switches on.
    ''' </summary>
    Public ReadOnly Property GetReportCategoryNamesForID(ByVal iCategoryID As Short) As String()
        Get

            Dim result As String() = Nothing

            Select Case iCategoryID
                Case ReportCategory.ReportCategory_DOMAIN_USER_RESOURCE_REPORTS
                    ' New String(2) gives upper bound 2, which is three elements, matching the
                    ' three initializers. VB requires the bound and the initializer count to
                    ' agree.
                    result = New String(2) {"Domains", "Users and Groups", "Shares and Resources"}

                Case ReportCategory.ReportCategory_PERMISSIONS_REPORTS
                    result = New String(0) {"Permissions"}
            End Select
            ' An ID matching neither case leaves result as Nothing, so the Clone call throws a
            ' NullReferenceException.
            Return result.Clone
        End Get
    End Property


    ''' <summary>
    ''' Returns "title;ReportID" pairs for the data handler's current tab. Callers split each entry
    ''' on the semicolon to get the ID used by GetReportName and GetReportDescription.
    ''' </summary>
    Public ReadOnly Property GetReportTitles() As String()
        Get
            Dim strReportTitles() As String = Nothing
            With _dataHandler

                ' Removes the "Reports-" prefix, so a tab named "Reports-Domains" selects the
                ' "Domains" case. The tab names match the strings in GetReportCategories.
                Select Case Replace(.GStr_Tab, "Reports-", "")
                    Case "Domains"
                            strReportTitles = New String(6) {"List of trusted and trusting domains;Report1", "List of machines with their OS and service pack;Report2", _
                                                                            "List of Windows Servers;Report3", _
                                                                            "List of Domain Controllers;Report4", _
                                                                            "List of Application Servers (IIS, Exchange Server, SQL Server etc.);Report5", _
                                                                            "List of machines that run TCPIP services (FTP, telnet etc.);Report6", _
                                                                            "List of machines that have auditing enabled (or disabled);Report7"}

                    Case "Users and Groups"
                            strReportTitles = New String(9) {"List of Users and Groups;Report8", _
                                                             "List of User accounts;Report9", _
                                                             "List of Local and Global groups;Report10", _
                                                             "List of disabled user accounts;Report11", _
                                                             "List of locked-out user accounts;Report12", _
                                                             "Password settings of all user accounts (Password never expires etc.);Report13", _
                                                             "Members of Local Administrators group;Report114", _
                                                             "Log on rights assigned for all accounts (Log on locally etc.);Report15", _
                                                             "Privileges assigned for all accounts;Report318", _
                                                             "Group membership with nested groups;Report18"}

                    Case "Shares and Resources"
                            strReportTitles = New String(1) {"List of Shares;Report16", "List of Shares with permissions;Report17"}

                    ' The Permissions tab offers four permission reports. The other 2xx IDs named
                    ' in GetReportName and GetReportDescription are not listed under any tab here.
                    Case "Permissions"
                            strReportTitles = New String(3) {"List of permissions for specific users and groups on folders;Report222", _
                                                             "List of permissions for folders;Report211", _
                                                             "List of permissions for specific users and groups on files;Report223", _
                                                             "List of permissions for files;Report212"}

                End Select
            End With

            ' If the tab matches no case, strReportTitles is still Nothing at this point and Clone
            ' throws.
            Return strReportTitles.Clone

        End Get

    End Property

    ''' <summary>
    ''' Uses the same ID keys as GetReportDescription. Each returned name equals the text before the
    ''' semicolon in the GetReportTitles entries, so a title can be matched back to its ID.
    ''' </summary>
    Public ReadOnly Property GetReportName(ByVal strReportID As String)
        Get
            Select Case strReportID

                Case "Report1"
                    Return "List of trusted and trusting domains"
                Case "Report2"
                    Return "List of machines with their OS and service pack"
                Case "Report3"
                    Return "List of Windows Servers"
                Case "Report4"
                    Return "List of Domain Controllers"
                Case "Report5"
                    Return "List of Application Servers (IIS, Exchange Server, SQL Server etc.)"
                Case "Report6"
                    Return "List of machines that run TCPIP services (FTP, telnet etc.)"
                Case "Report7"
                    Return "List of machines that have auditing enabled (or disabled)"

                Case "Report8"
                    Return "List of Users and Groups"
                Case "Report9"
                    Return "List of User accounts"
                Case "Report10"
                    Return "List of Local and Global groups"
                Case "Report11"
                    Return "List of disabled user accounts"
                Case "Report12"
                    Return "List of locked-out user accounts"
                Case "Report13"
                    Return "Password settings of all user accounts (Password never expires etc.)"
                Case "Report114"
                    Return "Members of Local Administrators group"
                Case "Report15"
                    Return "Log on rights assigned for all accounts (Log on locally etc.)"

                Case "Report16"
                    Return "List of Shares"
                Case "Report17"
                    Return "List of Shares with permissions"
                Case "Report18"
                    Return "Group membership with nested groups"

                Case "Report301"
                    Return "List of currently logged on users"
                Case "Report302"
                    Return "List of printers"
                Case "Report303"
                    Return "List of machines with their logical drives and their size"
                Case "Report304"
                    Return "List of scheduled tasks"
                Case "Report305"
                    Return "List of applications installed in a machine"
                Case "Report318"
                    Return "Privileges assigned for all accounts"

                Case "Report222"
                    Return "List of permissions for specific users and groups on folders"
                Case "Report211"
                    Return "List of permissions for folders"
                Case "Report213"
                    Return "List of all permissions for folders (Inherited & Explicit)"
                Case "Report223"
                    Return "List of permissions for specific users and groups on files"
                Case "Report212"
                    Return "List of permissions for files"
                Case "Report214"
                    Return "List of effective permissions for users and groups on folders"

                Case "Report215"
                    Return "List of effective permissions for users and groups on files"
                Case "Report224"
                    Return "List of effective permissions for specific users and groups on folders"
                Case "Report225"
                    Return "List of effective permissions for specific users and groups on files"

                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Builds a readable criteria text only for report IDs below 200, and returns an empty string
    ''' for every other ID. The parameters are untyped, so varCriteria1 and varCriteria2 are
    ''' expected to be arrays indexable from 0.
    ''' </summary>
    Public ReadOnly Property GetCriteriaDescription(ByVal strReportID, ByVal varCriteria1, Optional ByVal varCriteria2 = Nothing, Optional ByVal blnDefaultCriteria = True) As String
        Get
            Dim strArrayIndex As Short
            Dim iCriteria2 As Short 'Index for report criteria
            ' The string-to-Short conversion is implicit. Non-numeric text after removing "Report"
            ' throws here, before any criteria are read.
            Dim intReportIDNumeric As Short = Replace(strReportID, "Report", "")

            Dim strOperator As String
            Dim strCriteriaDescription As String = ""

            If intReportIDNumeric < 200 Then

                ' With default criteria, both loops run only for index 0, so only the first value
                ' of each array is described even if more are present.
                If blnDefaultCriteria Then
                    iCriteria2 = 0
                    strArrayIndex = 0
                Else
                    ' Otherwise UBound sets the last index to visit. A missing varCriteria1 leaves
                    ' the bound at 0, yet the loop below still indexes element 0.
                    If Not IsNothing(varCriteria1) Then strArrayIndex = UBound(varCriteria1)
                    If Not IsNothing(varCriteria2) Then iCriteria2 = UBound(varCriteria2)
                End If

                Dim strCriteria1 As String
                Dim strCriteria2 As String

                If strReportID = "Report1" Then
                    strCriteria1 = "Domains:"
                Else
                    strCriteria1 = GetCriteria1Caption
                End If

                ' Drops the final character of the caption, normally the trailing colon. For
                ' example, "Domains:" becomes "Domains".
                strCriteria1 = Left(strCriteria1, Len(strCriteria1) - 1)

                strCriteriaDescription &= "("
                ' Report2 joins its first-criteria values with AND. Every other report joins them
                ' with OR.
                If strReportID <> "Report2" Then
                    strOperator = " OR"
                Else
                    strOperator = " AND"
                End If

                ' For a non-default call on Report3 with values {"A","B"} and a caption of
                ' "Server", this appends " Server = " & Quotes("A") & " OR" and then the same for
                ' "B".
                For intCtr As Short = 0 To strArrayIndex
                    strCriteriaDescription &= " " & strCriteria1 & " = " & Quotes(varCriteria1(intCtr)) & strOperator
                Next

                ' Cutting Len(strOperator) characters removes the trailing " OR" or " AND" before
                ' the closing parenthesis. The example becomes "( Server = … OR Server = … )".
                strCriteriaDescription = Left(strCriteriaDescription, Len(strCriteriaDescription) - Len(strOperator)) & " )"

                ' The second group is appended only when varCriteria2 was passed. It always uses
                ' OR, and is joined to the first group with AND.
                If Not IsNothing(varCriteria2) Then
                    strCriteria2 = GetCriteria2Caption
                    strCriteria2 = Left(strCriteria2, Len(strCriteria2) - 1)
                    strCriteriaDescription &= " AND ("

                    If strReportID <> "Report114" Then
                        For intCtr2 As Short = 0 To iCriteria2
                            strCriteriaDescription &= " " & strCriteria2 & " = " & Quotes(varCriteria2(intCtr2)) & " OR"
                        Next
                    Else
                        ' Report114 values have their first two characters dropped by Mid(…, 3)
                        ' before quoting. For example, "xxAdmins" is shown as Quotes("Admins").
                        For intCtr3 As Short = 0 To iCriteria2
                            strCriteriaDescription &= " " & strCriteria2 & " = " & Quotes(Mid(varCriteria2(intCtr3), 3)) & " OR"
                        Next
                    End If

                    ' Only two characters are cut here, which removes "OR" but keeps the space
                    ' before it. The group therefore ends with two spaces before the ")".
                    strCriteriaDescription = Left(strCriteriaDescription, Len(strCriteriaDescription) - 2) & " )"
                End If

            End If

            Return strCriteriaDescription
        End Get
    End Property

#End Region

#End Region

End Class
