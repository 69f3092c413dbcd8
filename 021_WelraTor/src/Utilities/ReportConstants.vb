' Gives shared string keys and enums to the report code: resource names used for table prefixes
' and table lookups, tab and display names, database keys, file names and a ".dbo." qualifier. The
' DatabaseType enum lists many names for the same two backend values.
Imports WelraTor
Namespace Global.Utilities
Module ReportConstants

    Public Const TAB_NAME_MONITOR_INFO As String = "Monitor Info"
    Public Const TAB_NAME_VIDEO_ADAPTER_INFO As String = "Video Adapter Info"

    ''' <summary>
    ''' NetworkConfiguration passes this value to GetSQLTablesPrefixName and GetTableResName, so
    ''' changing it changes which prefixed tables and status entries are found.
    ''' </summary>
    Public Const RESOURCE_NAME_NETWORK_CONFIGURATION As String = "NetworkConfigurations"
    Public Const RESOURCE_NAME_OS_HOTFIXES As String = "OSInfos"
    Public Const RESOURCE_NAME_PRINTER_INFO As String = "PrinterInfos"
    Public Const RESOURCE_NAME_HARDWARE_INFO As String = "HardwareInfos"
    Public Const RESOURCE_NAME_IE_CONFIGURATION As String = "IEConfigurations"
    Public Const RESOURCE_NAME_DISPLAY_CONFIGURATION As String = "DisplayConfigurations"
    Public Const RESOURCE_NAME_COMPUTER_STATUS_INFO As String = "ComputerStatusInfos"
    Public Const RESOURCE_NAME_ENVIRONMENT_INFO As String = "EnvironmentInfos"
    Public Const TAB_NAME_ENVIRONMENT_INFO As String = "Summary"
    Public Const RESOURCE_NAME_EVALUATION_SETTINGS As String = "EvalSettings"

    Public Const RESOURCE_DISPLAY_NAME_NETWORK_CONFIGURATION As String = "Network Configuration"
    Public Const RESOURCE_DISPLAY_NAME_OS_HOTFIXES As String = "Operating System & Hot Fixes"
    Public Const RESOURCE_DISPLAY_NAME_PRINTER_INFO As String = "Printer Info"
    Public Const RESOURCE_DISPLAY_NAME_HARDWARE_INFO As String = "Hardware Info"
    Public Const RESOURCE_DISPLAY_NAME_IE_CONFIGURATION As String = "Internet Explorer Configuration"
    Public Const RESOURCE_DISPLAY_NAME_DISPLAY_CONFIGURATION As String = "Display Configuration"
    Public Const RESOURCE_DISPLAY_NAME_COMPUTER_STATUS_INFO As String = "Current Status"
    Public Const RESOURCE_DISPLAY_NAME_ENVIRONMENT_INFO As String = "Environment Info"

    Public Const ARCHIVE_COMPARISON As String = "Archive"

    Public Const MAIN_DB As String = "MainDB"
    Public Const INFO_DB As String = "Info"
    Public Const DOM_DB As String = "StandardDom"
    Public Const RES_DB As String = "Resource"
    Public Const BR_DB As String = "BR"
    ''' <summary>
    ''' Holds the same text as INFO_DB, so both keys resolve to the same database.
    ''' </summary>
    Public Const TEMPSCH_DB As String = "Info"
    Public Const ENUMERATOR_DB As String = "Enumeration"
    Public Const EVAL_DB As String = "Eval"
    Public Const POWER_DB As String = "PowerSearch"

    ''' <summary>
    ''' Same qualifier that stdFrom writes inline between the database name and the table name.
    ''' </summary>
    Public Const DBO As String = ".dbo."

    Public Const DB_NAME_SETTINGS_DATABASE As String = "ARKInfo.src"

    Public Const POWER_SEARCH As String = "Power Search"
    Public Const POWER_SEARCH_DB As String = "PowerSearch.dat"

    Public Enum AuthenticationMode As Integer
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum

    ''' <summary>
    ''' Only two distinct values exist: 0 for the file database and 1 for SQL Server. Because
    ''' several names share each value, calling ToString on a value returns one of those names, and
    ''' which one is not specified.
    ''' </summary>
    Public Enum DatabaseType As Integer
        MDB = 0
        SQL = 1
        ' The same two values under the names the report code gives them.
        Access = 0
        AccessDB = 0
        Access_MDB = 0
        adoAccess = 0
        ADDBAccessKit = 0
        Database = 0
        Dbase3 = 0
        Jet = 0
        MSAccess = 0
        SQLServer = 1
        SQL_Server = 1
        SqlDB = 1
        ADSQLDatabase = 1
        CONNECTION_SQLDATABASE = 1
    End Enum

End Module
End Namespace
