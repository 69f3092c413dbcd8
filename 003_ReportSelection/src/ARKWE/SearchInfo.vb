Namespace ARKWE
    ''' <summary>
    ''' What a host-selection dialog (EnterpriseForm, frmEnterpriseWithShares, ReportHostsForm) is
    ''' asked to do, set by the wizard that opens it: which report the hosts are for, whether
    ''' domains may be picked, which hosts list ("Enum Object Type") they are saved under.
    ''' </summary>
    Public Class SearchInfo
        Public Enum PowerExportActionEnum
            PowerExportActionDefaultHostSelection = 0
            PowerExportActionUserAndGroupSelection = 1
            PowerExoprtActionSharedFolderSelection = 2
        End Enum

        Public Property ReportID As String
        Public Property ReportName As String
        ''' <summary>The report name used while a scheduled task is being edited.</summary>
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
        ''' <summary>True when the hosts are picked for a scheduled task (Power Export).</summary>
        Public Property OperationMode As Boolean
        ''' <summary>-1 for no limit.</summary>
        Public Property MaximumServerSelection As Integer
        Public Property Currentstep As Integer
        Public Property ReportsTreeview As TreeView
    End Class
End Namespace
