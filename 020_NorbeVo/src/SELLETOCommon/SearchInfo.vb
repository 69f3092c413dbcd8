Namespace ARKWECommon
''' <summary>
''' What the share picker (frmEnterpriseWithShare) is asked to do, set by the dialog that opens it: which report the
''' hosts are for, whether domains may be picked, and which hosts list ("Enum Object Type") the
''' selection is saved under.
''' </summary>
Public Class SearchInfo
    ''' <summary>
    ''' The text the picker shows above its tree, under the names of the share picker and of the
    ''' reporter's host dialogs: domains (the default), a server's users and groups, shares and folders.
    ''' </summary>
    Public Enum PowerExportActionEnum
        PowerExportActionDefaultHostSelection = 0
        CrossDomain = 0
        PowerExportActionUserAndGroupSelection = 1
        PowerExport = 1
        PowerExoprtActionSharedFolderSelection = 2
        WithShare = 2
        SelectServers = 3
    End Enum

    Public Property ReportID As String
    ''' <summary>The report's name; a key may follow after "|".</summary>
    Public Property ReportName As String
    ''' <summary>The task name the selection of a search report is saved under.</summary>
    Public Property TempReportName As String
    Public Property EnumObjectType As String
    Public Property HostSelectionDescriptionType As PowerExportActionEnum
    Public Property AllowDomainSelection As Boolean
    Public Property LoadOnlyDomain As Boolean
    Public Property EnableApplyToOption As Boolean
    Public Property IsDomainReport As Boolean
    Public Property IsPermissionsReport As Boolean
    Public Property IsSearchReport As Boolean
    Public Property IsStandardReport As Boolean
    ''' <summary>False: by object; True: by domain (the stored option is read per report).</summary>
    Public Property OperationMode As Boolean
    ''' <summary>-1 for no limit.</summary>
    Public Property MaximumServerSelection As Integer
    Public Property Currentstep As Integer
    Public Property ReportsTreeview As TreeView
End Class
End Namespace
