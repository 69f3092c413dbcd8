Namespace ARKWECommon
''' <summary>
''' The settings the share picker (frmEnterpriseWithShare) and the profile dialogs keep about a report's hosts: where
''' the hosts come from, the kind of scan profile, and the back end and enumeration switches of
''' ADConnectionManager under the names these forms give them.
''' </summary>
Public Module mVariables

    ''' <summary>
    ''' Where a report takes its hosts from: 0 the network tree (nothing is stored), 1 a saved scan
    ''' profile (stored in tblReportHostInputSettings with the profile name and type).
    ''' </summary>
    Public Enum ReportHostInputOptionEnum As Integer
        SelectDirectly = 0
        SingleOption = 0
        DomainNetBios = 0
        SelectFromRecentScanProfile = 1
        IncludeAdditionalHostInExcludeHost = 1
        SetPermissionForHostInput = 1
    End Enum

    ''' <summary>The kind of a saved scan profile; a profile that cannot be read counts as a host list.</summary>
    Public Enum ScanProfileTypeEnum As Integer
        None = 0
        Vulnerability = 1
        PROFILE_TYPE_HOST_BASED = 1
    End Enum

    ''' <summary>Values of ADConnectionManager.BackEndDatabase: 0 Access files through ADODB, 1 SQL Server.</summary>
    Public Enum ADODBConnDB As Integer
        ACCESS = 0
        SQLCONNECTIONOBJECT = 1
    End Enum

    ''' <summary>Values of ADConnectionManager.BackEndDatabase under the names the forms give them.</summary>
    Public Enum BackEndDatabaseEnum As Integer
        AccessDatabase = 0
        Access = 0
        ACCESS_DB = 0
        MSAccess = 0
        MicrosoftAccess = 0
        SQLServerDatabase = 1
        SQLServer = 1
        MS_SQL_DB = 1
        SQLBE = 1
        DAO_JET = 0
    End Enum

    ''' <summary>
    ''' Values of ADConnectionManager.EnumerationMode: 0 the NetAPI (browser service) enumeration,
    ''' 1 the directory (LDAP) enumeration, where domains can be added.
    ''' </summary>
    Public Enum ADEnumerationMode As Integer
        ADApi = 0
        WinNTNetEnumeration = 0
        DirectoryEntry = 1
        ServerEnuM = 1
        AllDomains = 1
        OnlineMode = 1
    End Enum

    ''' <summary>The enumeration modes under the names the account loader gives them.</summary>
    Public Enum ADsEnumErrorCodes As Integer
        SELLETO_AD_Server_Enumeration_Failed = 0
        SELLETO_AD_Server_Enumeration_AsWG = 1
    End Enum

End Module
End Namespace
