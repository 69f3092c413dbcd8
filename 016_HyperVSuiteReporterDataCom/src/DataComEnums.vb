''' <summary>
''' Values of ADConnectionManager.BackEndDatabase under the names the collectors compare it with:
''' 0 is the Access file database, reached through ADODB; anything else is SQL Server.
''' </summary>
Public Enum BackEndDatabaseKind
    Access = 0
    MSAccess = 0
    mdb = 0
    eDBAccess = 0
    LocationAccess = 0
    VAL_ACCESS_BE = 0
    ADO = 0
    Xml = 0
    Micrsoft_Access = 0
End Enum

''' <summary>
''' The scan option of CollectData under the names the collectors give it: 0 the hosts of the
''' domain, 1 the hosts chosen for the domain summary, 2 the hosts of the scan profile.
''' </summary>
Public Enum ScanOptionKind
    CurrentDomain = 0
    Server = 0
    CurrentSummary = 1
    HostList = 1
    UseCurrentProfileSelectedrecord = 2
    profile = 2
End Enum

''' <summary>
''' EnumMode 0 enumerates the domain's computers into tblServers before a domain scan reads them.
''' </summary>
Public Enum EnumModeKind
    enumAll = 0
    eDomain = 0
End Enum
