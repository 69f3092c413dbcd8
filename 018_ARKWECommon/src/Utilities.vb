' Wraps Windows network, LSA and directory calls in shared helpers that resolve computer and
' domain names, list domains, hosts and shares, turn SIDs into account names and find a user's
' newest last logon across domain controllers. Name lookups call NetWkstaGetInfo, open an IPC$
' session when it returns access denied, retry, then free the API buffer and, in some of them,
' cancel the session. Domain and host listings either fill a caller's list or append rows to an
' Access or SQL table picked by ADConnectionManager.BackEndDatabase. Tables of user rights and
' security options sit in shared fields, are built on first read, and three share case-insensitive
' registry-path keys.
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.Drawing.Printing
Imports System.IO
Imports System.ComponentModel
Imports System.Security.AccessControl

''' <summary>
''' The class keeps no instance fields, only constants and shared caches. GetNetBiosName,
''' GetSharesFromHost and LookupIPAddress are declared as instance members, so a caller needs an
''' object for them even though they read no instance state; everything else is Shared and can be
''' called on the class name.
''' </summary>
Public Class Utilities
    ''' <summary>
    ''' Flag bits for the dwFlags argument of the WNet connection calls. EstablishSession and
    ''' EstablishSessionEX pass the literal &amp;H8 Or &amp;H1, which equals these two combined, 9,
    ''' so changing these constants does not change what those two methods send.
    ''' </summary>
    Public Const CONNECT_UPDATE_PROFILE As Integer = &H1
    Public Const CONNECT_INTERACTIVE As Integer = &H8
    ''' <summary>
    ''' Source name handed to WriteToLog together with a method label, so log lines written by this
    ''' class can be told apart from those of other classes.
    ''' </summary>
    Private Const pc As String = "ARKWECommon.Utilities"

    ''' <summary>
    ''' Flags for FormatMessage: FROM_SYSTEM takes the text from the system message table,
    ''' FROM_HMODULE from the module passed in lpSource; they can be Or-ed to search both.
    ''' </summary>
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As UInt32 = &H1000
    Public Const FORMAT_MESSAGE_FROM_HMODULE As Integer = &H800
    ''' <summary>
    ''' Filter bits for NetUserEnum's Filter argument. Each is a distinct power of two, so several
    ''' account kinds can be requested in one call by Or-ing them, e.g. NORMAL (2) Or
    ''' WORKSTATION_TRUST (&amp;H10) gives &amp;H12.
    ''' </summary>
    Public Const FILTER_TEMP_DUPLICATE_ACCOUNT As Integer = &H1
    Public Const FILTER_NORMAL_ACCOUNT As Integer = &H2
    Public Const FILTER_INTERDOMAIN_TRUST_ACCOUNT As Integer = &H8
    Public Const FILTER_WORKSTATION_TRUST_ACCOUNT As Integer = &H10
    Public Const FILTER_SERVER_TRUST_ACCOUNT As Integer = &H20
    Shared MyShares As Utilities.ShareCollection
    '<< Constants for NetShareEnum >>
    ' Share types for NetShareEnum by byref of SHARE_INFO_1 type
    Public Const SV_TYPE_SERVER As Integer = &H2

    'Share type for NetServerEnum
    Public Const SV_TYPE_DOMAIN_ENUM = &H80000000

    'OS ShareType Constant for NetServerEnum
    Public Const SV_TYPE_DOMAIN_CTRL As Integer = 8
    ''' <summary>
    ''' Backup-controller bit of the server-type field, tested together with SV_TYPE_DOMAIN_CTRL
    ''' (8). A host reporting either bit is treated as a domain controller by CheckIsDC, GetOSType
    ''' and the host-listing methods; the two values equal MACHINETYPE.DomainController and
    ''' MACHINETYPE.BackupDomainController.
    ''' </summary>
    Public Const SV_TYPE_DOMAIN_BAKCTRL As Integer = &H10

    'NetShareEnum Return/Errors
    Public Const ERROR_MORE_DATA = 234
    ''' <summary>
    ''' NetServerEnum results the listing methods accept. With ERROR_MORE_DATA (234) the buffer
    ''' still holds entriesread complete records, which are read like a full result; the remaining
    ''' entries are never fetched because every caller passes a zero resume handle.
    ''' </summary>
    Public Const ERROR_SUCCESS = 0

    'ostype int Constant.
    Public Const OS_TYPE_ALL As Integer = 0
    ''' <summary>
    ''' Each OS_TYPE value is a single bit, so a caller can Or several into the mask given to
    ''' GetComputersCollectionsInDomain, e.g. OS_TYPE_WINDOWS_7 Or OS_TYPE_WINDOWS_2008_SERVER_R2 is
    ''' 256 Or 512 = 768. GetOSType returns exactly one of these, or 0 (the value of OS_TYPE_ALL)
    ''' when no version branch matches.
    ''' </summary>
    Public Const OS_TYPE_WINDOWS_NT_SERVER As Integer = 1
    Public Const OS_TYPE_WINDOWS_NT_WORKSTATION As Integer = 2
    Public Const OS_TYPE_WINDOWS_2000_SERVER As Integer = 4
    Public Const OS_TYPE_WINDOWS_2000_PROFESSIONAL As Integer = 8
    Public Const OS_TYPE_WINDOWS_XP_PROFESSIONAL As Integer = 16
    Public Const OS_TYPE_WINDOWS_2003_SERVER As Integer = 32
    Public Const OS_TYPE_WINDOWS_VISTA As Integer = 64
    Public Const OS_TYPE_WINDOWS_2008_SERVER As Integer = 128
    Public Const OS_TYPE_WINDOWS_7 As Integer = 256
    Public Const OS_TYPE_WINDOWS_2008_SERVER_R2 As Integer = 512
    ''' <summary>
    ''' GetOSType returns this same value for the client branch of both version 6.2 and version 6.3,
    ''' so a mask containing this bit selects hosts of either version.
    ''' </summary>
    Public Const OS_TYPE_WINDOWS_8 As Integer = 1024
    Public Const OS_TYPE_WINDOWS_SERVER_2012 As Integer = 2048
    Public Const OS_TYPE_WINDOWS_SERVER_2012_R2 As Integer = 8192


    Public Const POLICY_VIEW_AUDIT_INFORMATION As Integer = &H2
    ''' <summary>
    ''' Combines the high mask &amp;HF0000 with every bit from &amp;H1 through &amp;H800;
    ''' POLICY_VIEW_AUDIT_INFORMATION supplies &amp;H2. The twelve low bits together are &amp;HFFF,
    ''' so the constant is &amp;HF0000 Or &amp;HFFF = &amp;HF0FFF.
    ''' </summary>
    Public Const POLICY_ALL_ACCESS As Integer = &HF0000 Or &H800 Or _
    &H400 Or &H200 Or &H100 Or &H80 Or &H40 Or _
    &H20 Or &H10 Or &H8 Or &H4 Or _
    POLICY_VIEW_AUDIT_INFORMATION Or &H1

    ''' <summary>
    ''' Access bits for LsaOpenPolicy's DesiredAccess argument; both &amp;H800 and &amp;H1 are
    ''' already part of POLICY_ALL_ACCESS, so a handle opened with that mask has them too.
    ''' </summary>
    Public Const POLICY_LOOKUP_NAMES As Integer = &H800
    Public Const POLICY_VIEW_LOCAL_INFORMATION As Integer = &H1
    Public Const EERROR_NO_MORE_ITEMS = &H8000001A
    Public Const ERROR_PRIV_NOT_AVAIL As Integer = &H80004005
    ''' <summary>
    ''' Relative identifiers of the built-in Administrator and Guest accounts, kept as text; a SID
    ''' string whose last dash-separated part is "500" belongs to the first, "501" to the second.
    ''' </summary>
    Public Const Administrator_RID As String = "500"
    Public Const Guest_RID As String = "501"

    ''' <summary>
    ''' Unicode Declare form. The ByVal String arguments for account and domain act as buffers the
    ''' API writes into, which is how the ConvertSID functions get results back in the 255-space
    ''' strings they pass on the second call.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    ''' <summary>
    ''' Shared caches behind the four table properties below. Each starts as Nothing, is built on
    ''' the first read of its property and is then returned as the same instance to every later
    ''' caller, so a caller that adds or removes entries changes what all other callers see.
    ''' </summary>
    Public Shared privilegeCollection As Dictionary(Of String, String()) = Nothing
    Public Shared secEditRegistryCollection As Dictionary(Of String, String()) = Nothing
    Public Shared SecurityOptionsPolicyValuesChoices As Dictionary(Of String, String()) = Nothing
    Public Shared PolicyValuesDisplayUnits As Dictionary(Of String, String) = Nothing

#Region "NetWKSTAGetInfo the call will return the required information in a byref of WKSTA_INFO_100 type"
    ''' <summary>
    ''' Level 100 returns a WKSTA_INFO_100 in a buffer the API allocates, which the caller must
    ''' release with NetApiBufferFree. A result of 5, ERROR_ACCESS_DENIED, is what the name lookups
    ''' treat as the cue to open an IPC$ session and ask again.
    ''' </summary>
    Public Declare Unicode Function NetWkstaGetInfo Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr) As Integer
#End Region

#Region "NetApiBufferFree This API is used to release the memory returned by the NetWkstaGetInfo API"
    ''' <summary>
    ''' Releases buffers allocated by NetWkstaGetInfo, NetShareEnum, NetServerEnum, NetServerGetInfo
    ''' and NetGetDCName. The callers free only after PtrToStructure has copied the records out,
    ''' since that copy turns the string pointers into managed strings that no longer depend on the
    ''' buffer.
    ''' </summary>
    Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" (ByVal buffer As IntPtr) As Integer

#End Region

    <DllImport("Kernel32.dll", EntryPoint:="FormatMessageW", SetLastError:=True, CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.StdCall)> _
    Public Shared Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByRef lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer
    End Function

#Region "The structure WKSTA_INFO_100 will hold the data returned from NetWkstaGetInfo API"
    ''' <summary>
    ''' Field order and widths must follow the API's level-100 layout, because PtrToStructure reads
    ''' the fields in sequence. The two LPWStr fields become managed strings; wki100_langroup
    ''' carries the domain or workgroup name that GetWorkGroupInfo, GetNetBiosName and
    ''' GetNetBiosDomainName hand back.
    ''' </summary>
    Private Structure WKSTA_INFO_100
        Dim wki100_platform_id As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim wki100_computername As String            ' Name of the machine 
        <MarshalAs(UnmanagedType.LPWStr)> Dim wki100_langroup As String                ' Returns domain name 
        Dim wki100_ver_major As Integer
        Dim wki100_ver_minor As Integer

    End Structure
#End Region

    ''' <summary>
    ''' One share as stored in ShareCollection. Path holds the literal text "Access Denied" when the
    ''' share list had to be read at level 1, which carries no path.
    ''' </summary>
    Public Structure ShareType
        Dim Name As String
        Dim Path As String
        Dim Type As Integer
        Dim Remark As String

    End Structure

    ''' <summary>
    ''' Value type, so Add changes only the variable it is called on; callers that need the filled
    ''' collection pass it ByRef, as LookUpShares does, or take a return value, as GetSharesFromHost
    ''' does. Shares grows by one slot per Add and ShareCount counts only entries whose Type is 0,
    ''' the STYPE_DISKTREE value in SHARE_TYPE.
    ''' </summary>
    Public Structure ShareCollection


        Public Shares() As Utilities.ShareType
        Dim ShareCount As Integer
        ''' <summary>
        ''' Erase sets Shares back to Nothing, so the next Add takes the first-element branch and
        ''' starts a new one-slot array.
        ''' </summary>
        Sub Clear()
            Erase Shares

        End Sub
        ''' <summary>
        ''' Appends one share at the end. Example: three calls with types 0, 3 and 0 leave
        ''' Shares.Length at 3 and raise ShareCount by 2, because type 3 (STYPE_IPC) is not a disk
        ''' share and is not counted.
        ''' </summary>
        Sub Add(ByVal Name As String, ByVal Path As String, ByVal Type As Integer, ByVal Remark As String)


            If Shares Is Nothing Then
                ReDim Shares(0)
                Shares(0).Name = Name
                Shares(0).Path = Path
                Shares(0).Type = Type
                Shares(0).Remark = Remark
            Else

                ' Using the old length as the new upper bound adds exactly one slot while keeping
                ' existing entries: Length 2 becomes 3 and the new share is written at index 2.
                ReDim Preserve Shares(Shares.Length)
                Shares(Shares.Length - 1).Name = Name
                Shares(Shares.Length - 1).Path = Path
                Shares(Shares.Length - 1).Type = Type
                Shares(Shares.Length - 1).Remark = Remark
            End If

            ' Only disk shares are counted; printer, device and IPC shares, and any type carrying
            ' extra bits such as STYPE_SPECIAL, are stored in Shares but leave ShareCount
            ' unchanged.
            If Type = 0 Then
                ShareCount = ShareCount + 1
            End If


        End Sub

    End Structure

#Region "SID to name"
    ''' <summary>
    ''' Account kinds stored in LOCALGROUP_MEMBERS_INFO_2.SidUsage and ManagedMemberInfo.SidUsage;
    ''' the value is copied as the integer the structure holds.
    ''' </summary>
    Public Enum SidNameUse
        User = 1
        Group = 2
        WellKnownGroup = 3
        DeletedAccount = 4
        Unknown = 5
    End Enum

    Enum SidNameUse1
        User = 1
        Group = 2
        Domain = 3
        [Alias] = 4
        WellKnownGroup = 5
        DeletedAccount = 6
        Invalid = 7
        Unknown = 8
        Computer = 9
        Label = 10
    End Enum
#End Region

    <System.Runtime.InteropServices.DllImport("Mpr.dll")> _
    Private Shared Function WNetUseConnection(ByVal hwndOwner As IntPtr, ByVal lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer, ByVal lpAccessName As String, ByVal lpBufferSize As String, ByVal lpResult As String) As Integer

    End Function

    ''' <summary>
    ''' ANSI entry point (no character set on the Declare, alias ending in A), so the password, user
    ''' name and NETRESOURCE strings are marshaled as ANSI. EstablishSessionForWorkGroup calls it
    ''' with only dwType and lpRemoteName set.
    ''' </summary>
    Public Declare Function WNetAddConnection2 Lib "Mpr.dll" Alias "WNetAddConnection2A" (ByRef lpNetResource As Utilities.NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' ANSI form that also takes an owner window handle. With CONNECT_INTERACTIVE in dwFlags the
    ''' system may ask the user for credentials in a window owned by that handle, which is what
    ''' ShowWindowsConnectionDialog relies on.
    ''' </summary>
    Public Declare Function WNetAddConnection3 Lib "Mpr.dll" Alias "WNetAddConnection3A" (ByVal hwndOwner As Integer, ByRef lpNetResource As Utilities.NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' Named values for the NETRESOURCE fields. EstablishSession and EstablishSessionEX write the
    ''' numbers directly (scope 2, type 0, display type 2, usage 1), which equal RESOURCE_GLOBALNET,
    ''' RESOURCETYPE_ANY, RESOURCEDISPLAYTYPE_SERVER and RESOURCEUSAGE_CONNECTABLE, so editing these
    ''' enums does not change those calls.
    ''' </summary>
    Public Enum ResourceScope
        RESOURCE_CONNECTED = 1
        RESOURCE_GLOBALNET = 2
        RESOURCE_REMEMBERED = 3
        RESOURCE_RECENT = 4
        RESOURCE_CONTEXT = 5
    End Enum

    Public Enum ResourceType
        RESOURCETYPE_ANY = 0
        RESOURCETYPE_DISK = 1
        RESOURCETYPE_PRINT = 2
        RESOURCETYPE_RESERVED = 3
    End Enum

    Public Enum ResourceDisplayType
        RESOURCEDISPLAYTYPE_GENERIC = 0
        RESOURCEDISPLAYTYPE_DOMAIN = 1
        RESOURCEDISPLAYTYPE_SERVER = 2
        RESOURCEDISPLAYTYPE_SHARE = 3
        RESOURCEDISPLAYTYPE_FILE = 4
        RESOURCEDISPLAYTYPE_GROUP = 5
        RESOURCEDISPLAYTYPE_NETWORK = 6
        RESOURCEDISPLAYTYPE_ROOT = 7
        RESOURCEDISPLAYTYPE_SHAREADMIN = 8
        RESOURCEDISPLAYTYPE_DIRECTORY = 9
        RESOURCEDISPLAYTYPE_TREE = 10
        RESOURCEDISPLAYTYPE_NDSCONTAINER = 11
    End Enum

    Public Enum ResourceUsage
        RESOURCEUSAGE_CONNECTABLE = 1
        RESOURCEUSAGE_CONTAINER = 2
        RESOURCEUSAGE_NOLOCALDEVICE = 4
        RESOURCEUSAGE_SIBLING = 8
        RESOURCEUSAGE_ATTACHED = 16
        ''' <summary>
        ''' 19 is CONNECTABLE (1) Or CONTAINER (2) Or ATTACHED (16); NOLOCALDEVICE (4) and SIBLING
        ''' (8) are not included.
        ''' </summary>
        RESOURCEUSAGE_ALL = 19
    End Enum

    ''' <summary>
    ''' Sequential layout matching the native structure: four Integer fields followed by four string
    ''' pointers. Fields left at 0 or Nothing go to the API as zero and null; the session helpers
    ''' set only what they need, chiefly lpRemoteName.
    ''' </summary>
    Public Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String

    End Structure

    ''' <summary>
    ''' With fForce False the cancel is refused while files or devices on the connection are still
    ''' open; ShowWindowsConnectionDialog is the only caller here that passes True. Auto selects the
    ''' Unicode entry point on Windows.
    ''' </summary>
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer

    ''' <summary>
    ''' Callers pass -1 as prefmaxbufferlen so the API allocates a single buffer sized for every
    ''' entry; entriesread then says how many fixed-size records lie back to back in it.
    ''' </summary>
    Public Declare Unicode Function NetShareEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
    ''' <summary>
    ''' Same value the name lookups compare with the literal 5 after NetWkstaGetInfo; the share
    ''' enumerators use this constant to decide when to retry at level 1.
    ''' </summary>
    Private Const ERROR_ACCESS_DENIED As Integer = 5
    ''' <summary>
    ''' These enumerators follow the same pattern as NetShareEnum: -1 for the preferred length, a
    ''' record count in entriesread, a record layout chosen by level, and a buffer released with
    ''' NetApiBufferFree.
    ''' </summary>
    Public Declare Unicode Function NetUserEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByVal Filter As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
    Public Declare Unicode Function NetLocalGroupEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer
    Public Declare Unicode Function NetGroupEnum Lib "netapi32.dll" (ByVal ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer

    Public Declare Unicode Function NetShareGetInfo Lib "netapi32.dll" (ByVal ServerName As String, ByVal ShareName As String, ByVal Level As Integer, ByRef BufPtr As IntPtr) As Integer
    Public Declare Unicode Function NetLocalGroupGetMembers Lib "netapi32.dll" (ByVal ServerName As String, ByVal localGroupName As String, ByVal level As Integer, ByRef BufPtr As IntPtr, ByVal prefmaxbufferlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Integer

    ''' <summary>
    ''' Returns the primary domain controller's name with a leading "\\" in an API-allocated buffer;
    ''' GetDCName strips the prefix and frees the buffer.
    ''' </summary>
    <DllImport("Netapi32.dll", CharSet:=CharSet.Unicode)> _
    Private Shared Function NetGetDCName(ByVal serverName As String, ByVal domainName As String, ByRef buffer As IntPtr) As NetApiStatus
    End Function

    ''' <summary>
    ''' Only the two codes GetDCName distinguishes. Any other status falls through both of its
    ''' branches, leaving the result empty without a log line.
    ''' </summary>
    Public Enum NetApiStatus
        Success = 0
        DCNotFound = 2453
    End Enum


    ''' <summary>
    ''' Level 101 fills a SERVER_INFO_101; CheckIsDC reads only its type bits from it.
    ''' </summary>
    Public Declare Function NetServerGetInfo Lib "Netapi32" _
       (<MarshalAs(UnmanagedType.LPTStr)> ByVal servername As String, _
        ByVal level As Integer, _
        ByRef resultbuf As IntPtr) As Integer

    ''' <summary>
    ''' Servername and Domain are raw pointers: callers pass Nothing, which becomes a zero pointer
    ''' meaning the local machine and its own domain, or an unmanaged Unicode copy of a domain name.
    ''' ResumeHandle is passed ByVal as zero, so a caller can read only the first batch.
    ''' </summary>
    Public Declare Unicode Function NetServerEnum Lib "netapi32" ( _
ByVal Servername As IntPtr, ByVal Level As Integer, _
ByRef bufptr As IntPtr, ByVal PrefMaxLen As Integer, _
ByRef entriesread As Integer, ByRef TotalEntries As Integer, _
ByVal serverType As Integer, ByVal Domain As IntPtr, _
ByVal ResumeHandle As IntPtr) As Integer


#Region " LSA Stuff"


    ''' <summary>
    ''' Passed to LsaOpenPolicy; a New instance has every field zero, including Length.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure LSA_OBJECT_ATTRIBUTES
        Public Length As Integer
        Public RootDirectory As IntPtr
        Public ObjectName As IntPtr
        Public Attributes As Integer
        Public SecurityDescriptor As IntPtr
        Public SecurityQualityOfService As IntPtr
    End Structure

    ''' <summary>
    ''' Length and MaximumLength count bytes, not characters; InitLsaString derives both from a
    ''' string's UTF-16 length.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure LSA_UNICODE_STRING
        Public Length As Short
        Public MaximumLength As Short
        <MarshalAs(UnmanagedType.LPTStr)> Public Buffer As String
    End Structure

    'Gets BinaryForm Of SID
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure LSA_ENUMERATION_INFORMATION
        ''' <summary>
        ''' Each element of the array returned by LsaEnumerateAccountsWithUserRight holds one
        ''' pointer to a SID, so consecutive elements are IntPtr.Size bytes apart.
        ''' </summary>
        Public PSid As IntPtr
    End Structure

    ''' <summary>
    ''' Builds an LSA string from a managed one: Length is the UTF-16 byte count and MaximumLength
    ''' adds two bytes for a terminator, so "abc" gives 6 and 8, and an empty string 0 and 2.
    ''' Nothing throws after Buffer is set; the exception is logged and the struct returns with
    ''' Buffer Nothing and both lengths 0. Above 16,382 characters the Short MaximumLength
    ''' overflows, which is logged and leaves the unassigned length fields at 0.
    ''' </summary>
    Public Shared Function InitLsaString(ByVal value As String) As LSA_UNICODE_STRING

        Dim lus As LSA_UNICODE_STRING
        lus = New LSA_UNICODE_STRING
        Try
            lus = New LSA_UNICODE_STRING
            lus.Buffer = value
            lus.Length = CShort(value.Length * 2)
            lus.MaximumLength = CShort((value.Length + 1) * 2)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "InitLsaString")
        End Try
        Return lus
    End Function

    ''' <summary>
    ''' Returns an NTSTATUS, not a Win32 error; LsaNtStatusToWinError converts it. A handle obtained
    ''' here must be released with LsaClose.
    ''' </summary>
    Public Declare Unicode Function LsaOpenPolicy Lib "advapi32.dll" Alias "LsaOpenPolicy" (ByRef SystemName As LSA_UNICODE_STRING, ByRef ObjectAttributes As LSA_OBJECT_ATTRIBUTES, ByVal DesiredAccess As Integer, ByRef PolicyHandle As IntPtr) As Integer
    Public Declare Function LsaClose Lib "advapi32.dll" (ByVal ObjectHandle As IntPtr) As Integer
    Public Declare Function LsaFreeMemory Lib "advapi32.dll" (ByVal buffer As IntPtr) As Integer
    ''' <summary>
    ''' userRight names a right such as a key of GetUserRigths, wrapped by InitLsaString. On success
    ''' EnumerationBuffer points to CountReturned LSA_ENUMERATION_INFORMATION entries, which are
    ''' released with LsaFreeMemory, and the status is an NTSTATUS like LsaOpenPolicy's.
    ''' </summary>
    Public Declare Function LsaEnumerateAccountsWithUserRight Lib "advapi32.dll" (ByVal PolicyHandle As IntPtr, ByRef userRight As LSA_UNICODE_STRING, ByRef EnumerationBuffer As IntPtr, ByRef CountReturned As Integer) As Integer

    ''' <summary>
    ''' Members after the first take consecutive values, so PolicyAuditEventsInformation is 2 and
    ''' PolicyDnsDomainInformation 12. LsaQueryInformationPolicy takes the value as UInteger, so a
    ''' member must be converted when passed.
    ''' </summary>
    Public Enum POLICY_INFORMATION_CLASS As Long
        PolicyAuditLogInformation = 1
        PolicyAuditEventsInformation
        PolicyPrimaryDomainInformation
        PolicyPdAccountInformation
        PolicyAccountDomainInformation
        PolicyLsaServerRoleInformation
        PolicyReplicaSourceInformation
        PolicyDefaultQuotaInformation
        PolicyModificationInformation
        PolicyAuditFullSetInformation
        PolicyAuditFullQueryInformation
        PolicyDnsDomainInformation
    End Enum

    ''' <summary>
    ''' Fills Buffer with the structure chosen by InformationClass; the buffer belongs to LSA and is
    ''' released with LsaFreeMemory.
    ''' </summary>
    Declare Function LsaQueryInformationPolicy Lib "advapi32.dll" (ByVal PolicyHandle As IntPtr, ByVal InformationClass As UInteger, ByRef Buffer As IntPtr) As Integer
    Public Declare Function LsaNtStatusToWinError Lib "advapi32.dll" (ByVal Status As Integer) As Integer

#Region " policy.bas"
    Public Structure Policy_Audit_Events_Info
        Public AuditingMode As Boolean
        Public EventAuditingOptions As Policy_Audit_Event_Type  'POLICY_AUDIT_EVENT_OPTIONS
        Public MaximumAuditEventCount As Long
    End Structure


    ''' <summary>
    ''' Values 0 to 8 follow the order of the names returned by GetAuditPolicies, so an event type
    ''' indexes its display name directly, e.g. AuditCategoryPrivilegeUse (3) gives "Audit privilege
    ''' use" and AuditCategoryAccountLogon (8) "Audit account logon events".
    ''' </summary>
    Public Enum Policy_Audit_Event_Type
        AuditCategorySystem = 0
        AuditCategoryLogon
        AuditCategoryObjectAccess
        AuditCategoryPrivilegeUse
        AuditCategoryDetailedTracking
        AuditCategoryPolicyChange
        AuditCategoryAccountManagement
        AuditCategoryDirectoryServiceAccess
        AuditCategoryAccountLogon
    End Enum

    ''' <summary>
    ''' These numbers appear, as text, in the third element of every GetSecEditKeysDisplayNames
    ''' entry. Every key marked 4 (Choices) also has a label list in GetSecurityOptionsValueChoices,
    ''' and every key marked 2 (Numeric) a unit in GetPolicyValueDisplayUnit.
    ''' </summary>
    Public Enum PolicyDisplayType
        Bool = 1
        Numeric = 2
        Text = 3
        Choices = 4
        MultiText = 5
        ChoicesWithCheck = 6
    End Enum

#End Region


#End Region
#Region " Account rights APIs"
    'Account rights APIs 
    '- LsaEnumerateAccountsWithUserRight 
    '- LsaNtStatusToWinError
    Public Declare Unicode Function NetUserModalsGet Lib "netapi32.dll" ( _
        ByVal servername As String, _
        ByVal level As UInt32, _
        ByRef bufptr As IntPtr) _
        As Integer
    ''' <summary>
    ''' Copy of the level-0 record from NetUserModalsGet: length, age, logoff and history settings
    ''' as five consecutive Integers. Field order must match the native record for PtrToStructure;
    ''' USER_MODALS_INFO_3 plays the same part for level 3's lockout fields.
    ''' </summary>
    Public Structure USER_MODALS_INFO_0
        Public usrmod0_min_passwd_len As Integer
        Public usrmod0_max_passwd_age As Integer
        Public usrmod0_min_passwd_age As Integer
        Public usrmod0_force_logoff As Integer
        Public usrmod0_password_hist_len As Integer
    End Structure
    Public Structure USER_MODALS_INFO_3
        Public usrmod3_lockout_duration As Integer
        Public usrmod3_lockout_observation_window As Integer
        Public usrmod3_lockout_threshold As Integer
    End Structure
#End Region 'Account rights APIs

#Region " Network Access: Restrict clients allowed to make remote calls to SAM"
    Public Structure ACL
        Public AclRevision As Byte
        Public Sbz1 As Byte
        Public AcliSize As Int32
        Public AceCount As Int32
        Public Sbz2 As Int32
    End Structure

    Public Structure ACE_HEADER
        Public AceType As System.Byte
        Public AceFlags As System.Byte
        Public AceSize As System.Int16
    End Structure

    ''' <summary>
    ''' Filled by GetAclInformation when dwAclInformationClass is AclSizeInformation (2).
    ''' nAclInformationLength must be this structure's marshaled size, 12 bytes for its three UInt32
    ''' fields.
    ''' </summary>
    Public Structure ACL_SIZE_INFORMATION
        Public AceCount As UInt32
        Public AclBytesInUse As UInt32
        Public AclBytesFree As UInt32
    End Structure

    ''' <summary>
    ''' SidStart marks where the SID begins inside the ACE; the SID itself continues past the end of
    ''' this structure in native memory. With the 4-byte header and 4-byte mask, SidStart sits at
    ''' offset 8, so the SID's address is the ACE pointer plus 8.
    ''' </summary>
    Public Structure ACCESS_ALLOWED_ACE
        Public Header As Utilities.ACE_HEADER
        Public Mask As Int32
        Public SidStart As Int32
    End Structure

    ''' <summary>
    ''' daclPresent False means the descriptor carries no DACL, and pDacl then holds no list to
    ''' walk; with True, pDacl points inside the descriptor's own memory, so it is valid only while
    ''' that descriptor is.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("advapi32.dll", _
                                                       EntryPoint:="GetSecurityDescriptorDacl", SetLastError:=True)> _
    Public Shared Function GetSecurityDescriptorDacl( _
                    <System.Runtime.InteropServices.InAttribute()> _
 ByVal pSD As IntPtr, _
 <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Bool)> _
 <System.Runtime.InteropServices.OutAttribute()> _
 ByRef daclPresent As Boolean, _
 <System.Runtime.InteropServices.OutAttribute()> _
 ByRef pDacl As IntPtr, _
 <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Bool)> _
 <System.Runtime.InteropServices.OutAttribute()> _
 ByRef daclDefaulted As Boolean) _
            As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Bool)> Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("advapi32.dll", _
                                                       EntryPoint:="GetAclInformation", SetLastError:=True)> _
    Public Shared Function GetAclInformation( _
                        <System.Runtime.InteropServices.InAttribute()> _
 ByVal pAcl As IntPtr, _
 ByRef pAclInformation As Utilities.ACL_SIZE_INFORMATION, _
 <System.Runtime.InteropServices.InAttribute()> _
 ByVal nAclInformationLength As UInt32, _
 <System.Runtime.InteropServices.InAttribute()> _
 ByVal dwAclInformationClass As Utilities.ACL_INFORMATION_CLASS) _
            As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' Returns non-zero on success and sets acePtr to the ACE at a zero-based index. The pointer
    ''' refers to memory inside the ACL, so nothing separate has to be freed.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("advapi32.dll", _
                                                       CharSet:=System.Runtime.InteropServices.CharSet.Unicode, _
                                                       EntryPoint:="GetAce", SetLastError:=True)> _
    Public Shared Function GetAce( _
                <System.Runtime.InteropServices.InAttribute()> _
 ByVal aclPtr As IntPtr, _
 <System.Runtime.InteropServices.InAttribute()> _
 ByVal aceIndex As Int32, _
 ByRef acePtr As IntPtr) _
            As Int32
    End Function

    Public Enum ACL_INFORMATION_CLASS
        AclRevisionInformation = 1
        AclSizeInformation
    End Enum
#End Region
#Region "Group Members"
    ''' <summary>
    ''' The level-0 records of the local-group, group and user enumerations each hold one string
    ''' pointer, so entries in those buffers are IntPtr.Size bytes apart.
    ''' </summary>
    Public Structure LOCALGROUP_INFO_0
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim username As String

    End Structure
    Public Structure GROUP_INFO_0
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim username As String

    End Structure
    Public Structure USER_INFO_0
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim username As String

    End Structure
    ''' <summary>
    ''' Level-100 record from NetServerEnum: platform id and name. The listing loops step by its
    ''' marshaled size, 8 bytes in a 32-bit process and 16 in a 64-bit one, where the name pointer
    ''' is aligned to 8 bytes.
    ''' </summary>
    Public Structure SERVER_INFO_100
        Dim sv100_platform_id As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim sv100_name As String


    End Structure

    ''' <summary>
    ''' Level-101 record from NetServerEnum and NetServerGetInfo. sv101_Type holds the MACHINETYPE
    ''' bits that decide DC, server or member, and the two version fields feed GetOSType. Field
    ''' order must match the native record, since the listing loops also step through buffers by its
    ''' marshaled size.
    ''' </summary>
    Public Structure SERVER_INFO_101
        Dim sv101_platform_id As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim sv101_name As String
        Dim sv101_version_major As Integer
        Dim sv101_version_minor As Integer
        Dim sv101_Type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim sv101_commment As String


    End Structure


    ''' <summary>
    ''' Level-1 share record, which has no path; the share helpers fall back to it when level 2 is
    ''' refused with access denied.
    ''' </summary>
    Public Structure SHARE_INFO_1
        <MarshalAs(UnmanagedType.LPWStr)> Dim netname As String
        Dim ShareType As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim Remark As String

    End Structure

    Public Structure SHARE_INFO_2
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi2_netname As String
        Dim shi2_type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi2_remark As String
        Dim shi2_permissions As Integer
        Dim shi2_max_uses As Integer
        Dim shi2_current_uses As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi2_path As String
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi2_passwd As String

    End Structure

    ''' <summary>
    ''' Level-502 record, which adds a reserved field and a security-descriptor pointer after the
    ''' level-2 fields; GetSharesInComputer requests this level and reads only the name and type.
    ''' </summary>
    Public Structure SHARE_INFO_502
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi502_netname As String
        Dim shi502_type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi502_remark As String
        Dim shi502_permissions As Integer
        Dim shi502_max_uses As Integer
        Dim shi502_current_uses As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi502_path As String
        <MarshalAs(UnmanagedType.LPWStr)> Dim shi502_passwd As String
        Dim shi502_reserved As Integer 'unused 
        Dim shi502_security_descriptor As IntPtr


    End Structure

    ''' <summary>
    ''' Level-2 member record from NetLocalGroupGetMembers. Sid and DomainAndName are pointers into
    ''' the API buffer, so their contents must be copied, e.g. into a ManagedMemberInfo, before
    ''' NetApiBufferFree releases that buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure LOCALGROUP_MEMBERS_INFO_2

        Dim Sid As IntPtr
        'Declare pointer to SID structure (PSID).
        Dim SidUsage As SidNameUse
        'Account type.
        Dim DomainAndName As IntPtr
        'Domain and account name (*TCHAR).
    End Structure

    ''' <summary>
    ''' The low values name the share kind; STYPE_SPECIAL is a high bit Or-ed onto the kind for
    ''' administrative shares, so such a disk share does not compare equal to STYPE_DISKTREE (0).
    ''' </summary>
    Public Enum SHARE_TYPE As Long
        STYPE_DISKTREE = 0
        STYPE_PRINTQ = 1
        STYPE_DEVICE = 2
        STYPE_IPC = 3
        STYPE_SPECIAL = &H80000000
    End Enum
#End Region

#Region "Local Security Policy / Account Rights"
    ''' <summary>
    ''' Flag values for the Kerberos encryption-type setting that GetSecEditKeysDisplayNames marks
    ''' with display type 6. The five named bits sum to 31, and FutureEncryptionTypes is
    ''' &amp;H7FFFFFE0, every higher bit up to bit 30, so Or-ing all of them gives 2147483647.
    ''' </summary>
    Public Enum EncryptionTypes
        NoMinium = 0
        DES_CBC_CRC = 1
        DES_CBC_MD5 = 2
        RC4_HMAC_MD5 = 4
        AES128_HMAC_SHA1 = 8
        AES256_HMAC_SHA1 = 16
        FutureEncryptionTypes = 2147483616
    End Enum

    ''' <summary>
    ''' Flags for the two NTLMMin entries that GetSecEditKeysDisplayNames marks with display type 6.
    ''' A value combining RequireNTLMv2SessionSecurity and Require128BitEncryption is &amp;H80000 Or
    ''' &amp;H20000000 = &amp;H20080000.
    ''' </summary>
    Public Enum MinimumSessionSecurityNTLM
        NoMinium = 0
        RequireMessageIntegrity = &H10
        RequireMessageConfidentiality = &H20
        RequireNTLMv2SessionSecurity = &H80000
        Require128BitEncryption = &H20000000
    End Enum

    ''' <summary>
    ''' Bit meanings of the sv101_Type field. The listing methods skip hosts with &amp;H800
    ''' (UnixOrXenix), and GetOSType uses &amp;H8000 (ServerNT) with the two controller bits to tell
    ''' server editions from client ones.
    ''' </summary>
    <Flags()> _
    Public Enum MACHINETYPE
        Workstation = &H1
        Server = &H2
        SQLServer = &H4
        DomainController = &H8
        BackupDomainController = &H10
        TimeSource = &H20
        AppleFileProtocolServer = &H40
        NovellServer = &H80
        DomainMember = &H100
        PrintServer = &H200
        DialinServer = &H400
        UnixOrXenix = &H800
        NT_2K_XP = &H1000
        WinForWorkgroups = &H2000
        ServerFilePrintForNetware = &H4000
        ServerNT = &H8000
        PotentialBrowser = &H10000
        BackupBrowser = &H20000
        MasterBrowser = &H40000
        DomainMaster = &H80000
        ServerOSF = &H100000
        ServerVMS = &H200000
        Windows95OrHigher = &H400000
        DFSRoot = &H800000
        ClusterNode = &H1000000
        TerminalServer = &H2000000
        ClusterVirtualServer = &H4000000

    End Enum
#End Region

#Region "Code to get Audit Policies"
    ''' <summary>
    ''' Each read builds a new nine-element array (indices 0 to 8) and returns a clone of it, so a
    ''' caller that changes its copy never affects what another caller receives. The order must stay
    ''' in step with Policy_Audit_Event_Type.
    ''' </summary>
    Public Shared ReadOnly Property GetAuditPolicies() As String()
        Get
            Dim strAuditPolicies As String() = Nothing
            Dim arr(8) As String


            arr(0) = "Audit system events"
            arr(1) = "Audit logon events"
            arr(2) = "Audit object access"
            arr(3) = "Audit privilege use"
            arr(4) = "Audit process tracking"
            arr(5) = "Audit policy change"
            arr(6) = "Audit account management"
            arr(7) = "Audit directory service access"
            arr(8) = "Audit account logon events"


            strAuditPolicies = arr
            Return CType(strAuditPolicies.Clone(), String())

        End Get

    End Property

#End Region

#Region " Account Rights "

    ''' <summary>
    ''' Built once, on the first read. Each key is a right's internal name and its value a
    ''' two-element array: the same name at 0 and the display text at 1. This dictionary uses the
    ''' default, case-sensitive comparer, unlike the three security-option tables.
    ''' </summary>
    Public Shared ReadOnly Property GetUserRigths() As Dictionary(Of String, String())
        Get

            If privilegeCollection Is Nothing Then

                ' The field is assigned before it is filled. Dictionary.Add throws on a repeated
                ' key, so adding a duplicate here would end the first read with an exception and
                ' leave every later read returning the half-filled table.
                privilegeCollection = New Dictionary(Of String, String())

                privilegeCollection.Add("SeAssignPrimaryTokenPrivilege", New String() _
                                     {"SeAssignPrimaryTokenPrivilege", _
                   "Replace a process level token"})

                privilegeCollection.Add("SeAuditPrivilege", New String() _
                                     {"SeAuditPrivilege", _
                                     "Generate security audits"})
                privilegeCollection.Add("SeBackupPrivilege", New String() _
                                     {"SeBackupPrivilege", _
                                     "Back up files and directories"})
                privilegeCollection.Add("SeBatchLogonRight", New String() _
                                     {"SeBatchLogonRight", _
                                     "Log on as a batch job"})
                privilegeCollection.Add("SeChangeNotifyPrivilege", New String() _
                                     {"SeChangeNotifyPrivilege", _
                                     "Bypass traverse checking"})
                privilegeCollection.Add("SeCreatePagefilePrivilege", New String() _
                                     {"SeCreatePagefilePrivilege", _
                                     "Create a pagefile"})
                privilegeCollection.Add("SeDebugPrivilege", New String() _
                                     {"SeDebugPrivilege", _
                                     "Debug programs"})
                privilegeCollection.Add("SeEnableDelegationPrivilege", New String() _
                                     {"SeEnableDelegationPrivilege", _
                                     "Enable computer and user accounts to be trusted for delegation"})
                privilegeCollection.Add("SeIncreaseBasePriorityPrivilege", New String() _
                                     {"SeIncreaseBasePriorityPrivilege", _
                                     "Increase scheduling priority"})
                privilegeCollection.Add("SeIncreaseQuotaPrivilege", New String() _
                                     {"SeIncreaseQuotaPrivilege", _
                                     "Adjust memory quotas for a process"})
                privilegeCollection.Add("SeInteractiveLogonRight", New String() _
                                     {"SeInteractiveLogonRight", _
                                     "Allow log on locally"})



                privilegeCollection.Add("SeLoadDriverPrivilege", New String() _
                                     {"SeLoadDriverPrivilege", _
                                     "Load and unload device drivers"})
                privilegeCollection.Add("SeMachineAccountPrivilege", New String() _
                                     {"SeMachineAccountPrivilege", _
                                     "Add workstations to domain"})
                privilegeCollection.Add("SeNetworkLogonRight", New String() _
                                     {"SeNetworkLogonRight", _
                                     "Access this computer from the network"})
                privilegeCollection.Add("SeProfileSingleProcessPrivilege", New String() _
                                     {"SeProfileSingleProcessPrivilege", _
                                     "Profile single process"})

                privilegeCollection.Add("SeRemoteInteractiveLogonRight", New String() _
                                     {"SeRemoteInteractiveLogonRight", _
                                     "Allow log on through Remote Desktop Services"})


                privilegeCollection.Add("SeRemoteShutdownPrivilege", New String() _
                                     {"SeRemoteShutdownPrivilege", _
                                     "Force shutdown from a remote system"})
                privilegeCollection.Add("SeRestorePrivilege", New String() _
                                     {"SeRestorePrivilege", _
                                     "Restore files and directories"})
                privilegeCollection.Add("SeSecurityPrivilege", New String() _
                                     {"SeSecurityPrivilege", _
                                     "Manage auditing and security log"})
                privilegeCollection.Add("SeShutdownPrivilege", New String() _
                                     {"SeShutdownPrivilege", _
                                     "Shut down the system"})
                privilegeCollection.Add("SeSystemEnvironmentPrivilege", New String() _
                                     {"SeSystemEnvironmentPrivilege", _
                                     "Modify firmware environment values"})
                privilegeCollection.Add("SeSystemProfilePrivilege", New String() _
                                     {"SeSystemProfilePrivilege", _
                                     "Profile system performance"})
                privilegeCollection.Add("SeSystemTimePrivilege", New String() _
                                     {"SeSystemTimePrivilege", _
                                     "Change the system time"})
                privilegeCollection.Add("SeTakeOwnershipPrivilege", New String() _
                                     {"SeTakeOwnershipPrivilege", _
                                     "Take ownership of files or other objects"})
                privilegeCollection.Add("SeUndockPrivilege", New String() _
                                     {"SeUndockPrivilege", _
                                     "Remove computer from docking station"})


                privilegeCollection.Add("SeCreatePermanentPrivilege", New String() _
                                     {"SeCreatePermanentPrivilege", _
                                     "Create permanent shared objects"})
                privilegeCollection.Add("SeCreateTokenPrivilege", New String() _
                                     {"SeCreateTokenPrivilege", _
                                     "Create a token object"})
                privilegeCollection.Add("SeDenyBatchLogonRight", New String() _
                                     {"SeDenyBatchLogonRight", _
                                     "Deny log on as a batch job"})
                privilegeCollection.Add("SeDenyInteractiveLogonRight", New String() _
                                     {"SeDenyInteractiveLogonRight", _
                                     "Deny log on locally"})
                privilegeCollection.Add("SeDenyNetworkLogonRight", New String() _
                                     {"SeDenyNetworkLogonRight", _
                                     "Deny access to this computer from the network"})

                privilegeCollection.Add("SeDenyServiceLogonRight", New String() _
                                     {"SeDenyServiceLogonRight", _
                                     "Deny log on as a service"})
                privilegeCollection.Add("SeLockMemoryPrivilege", New String() _
                                     {"SeLockMemoryPrivilege", _
                                     "Lock pages in memory"})
                privilegeCollection.Add("SeServiceLogonRight", New String() _
                                     {"SeServiceLogonRight", _
                                     "Log on as a service"})
                privilegeCollection.Add("SeSyncAgentPrivilege", New String() _
                                     {"SeSyncAgentPrivilege", _
                                     "Synchronize directory service data"})
                privilegeCollection.Add("SeTcbPrivilege", New String() _
                                     {"SeTcbPrivilege", _
                                     "Act as part of the operating system"})


                privilegeCollection.Add("SeCreateGlobalPrivilege", New String() _
                                     {"SeCreateGlobalPrivilege", _
                                     "Create global objects"})
                privilegeCollection.Add("SeCreateSymbolicLinkPrivilege", New String() _
                                     {"SeCreateSymbolicLinkPrivilege", _
                                     "Create symbolic links"})
                privilegeCollection.Add("SeDenyRemoteInteractiveLogonRight", New String() _
                                     {"SeDenyRemoteInteractiveLogonRight", _
                                     "Deny log on through Remote Desktop Services"})
                privilegeCollection.Add("SeImpersonatePrivilege", New String() _
                                     {"SeImpersonatePrivilege", _
                                     "Impersonate a client after authentication"})
                privilegeCollection.Add("SeIncreaseWorkingSetPrivilege", New String() _
                                     {"SeIncreaseWorkingSetPrivilege", _
                                     "Increase a process working set"})
                privilegeCollection.Add("SeManageVolumePrivilege", New String() _
                                     {"SeManageVolumePrivilege", _
                                     "Perform volume maintenance tasks"})
                privilegeCollection.Add("SeRelabelPrivilege", New String() _
                                     {"SeRelabelPrivilege", _
                                     "Modify an object label"})
                privilegeCollection.Add("SeTimeZonePrivilege", New String() _
                                     {"SeTimeZonePrivilege", _
                                     "Change the time zone"})
                privilegeCollection.Add("SeTrustedCredManAccessPrivilege", New String() _
                                     {"SeTrustedCredManAccessPrivilege", _
                                     "Access Credential Manager as a trusted caller"})


            End If
            Return privilegeCollection

        End Get
    End Property

#End Region

#Region " Security Options"
    ''' <summary>
    ''' This is a list of registry key entries for which Domain best practice value are stored in database table and the keys too have
    ''' equivalent DisplayNames that will be used on UI when displaying these registry keys
    ''' </summary>

    Public Shared ReadOnly Property GetSecEditKeysDisplayNames() As Dictionary(Of String, String())
        Get

            ' Each value is {parent registry key, display name, display type}, where the third is
            ' an Integer literal converted to text in the String array, e.g. "4". Ignoring case,
            ' each key is its parent path plus a backslash and a value name, and the same key text
            ' is used by the choices and units tables.
            If secEditRegistryCollection Is Nothing Then
                ' CurrentCultureIgnoreCase makes "Machine\..." and "MACHINE\..." the same key, so
                ' lookups need not match letter case; two entries differing only in case would
                ' collide and make Add throw on the first read.
                secEditRegistryCollection = New Dictionary(Of String, String())(System.StringComparer.CurrentCultureIgnoreCase)
                'Accounts: Limit local account use of blank passwords to console logon only
                secEditRegistryCollection.Add("Machine\System\CurrentControlSet\Control\Lsa\LimitBlankPasswordUse", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Accounts: Limit local account use of blank passwords to console logon only", 1})
                secEditRegistryCollection.Add("Machine\System\CurrentControlSet\Control\Lsa\AuditBaseObjects", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Audit the accesss of global system objects", 1})  '"AuditBaseObjects" = dword:00000001 - Audit: Audit the accesss of global system objects -> Disabled
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\FullPrivilegeAuditing", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Audit the use of Backup and Restore privilege", 1})  '"FullPrivilegeAuditing" = hex:00 Audit: Audit the use of Backup and Restore privilege - > Disabled HKLM\System\CurrentControlSet\Control\Lsa added 
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\SCENoApplyLegacyAuditPolicy", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Force audit policy subcategory settings (Windows Vista or later) to override audit policy category settings", 1})  '; "SCENoApplyLegacyAuditPolicy"=dword:00000001 audit legacy - >Enabled level category subcategory HKLM\System\CurrentControlSet\Control\Lsa added 
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\CrashOnAuditFail", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Audit: Shut down system immediately if unable to log security audits", 1}) 'Shut down system immediately if unable to log security audits

                'New DCOMConfigSecurity Template Changes 
                secEditRegistryCollection.Add("MACHINE\Software\Policies\Microsoft\Windows NT\DCOM\MachineAccessRestriction", New String() {"MACHINE\Software\policies\Microsoft\windows NT\DCOM", "DCOM: Machine Access Restrictions in Security Descriptor Definition Language (SDDL) syntax", 3})  'DCOM: Machine Access Restrictions in Security Descriptor Definition Language (SDDL) syntax
                ' The DCOM restriction entries are text entries (3). Their parent path differs
                ' from the key only in letter case, which the case-insensitive comparer ignores
                ' for lookup.
                secEditRegistryCollection.Add("MACHINE\Software\Policies\Microsoft\Windows NT\DCOM\MachineLaunchRestriction", New String() {"MACHINE\Software\policies\Microsoft\windows NT\DCOM", "DCOM: Machine Launch Restrictions in Security Descriptor Definition Language (SDDL) syntax", 3})  'DCOM: Machine Launch Restrictions in Security Descriptor Definition Language (SDDL) syntax


                'New Devices Security Options 

                'Devices: Allow undock without having to log on;MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\UndockWithoutLogon REG_DWORD:1  ; (0x00000001)
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\UndockWithoutLogon", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Devices: Allow undock without having to log on", 1})

                'Devices: Allowed to format and eject removable media;MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateDASD REG_SZ:1;
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateDASD", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Devices: Allowed to format and eject removable media", 4})
                'Devices: Prevent users from installing printer drivers
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Print\Providers\LanMan Print Services\Servers\AddPrinterDrivers", New String() {"MACHINE\System\CurrentControlSet\Control\Print\Providers\LanMan Print Services\Servers", "Devices: Prevent users from installing printer drivers", 1})
                'Devices: Restrict CD-ROM access to locally logged-on user only
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateCDRoms", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Devices: Restrict CD-ROM access to locally logged-on user only", 1})
                'Devices: Restrict floppy access to locally logged-on user only;
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateFloppies", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Devices: Restrict floppy access to locally logged-on user only", 1})
                'Devices: Unsigned driver installation behavior
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Driver Signing\Policy", New String() {"MACHINE\Software\Microsoft\Driver Signing", "Devices: Unsigned driver installation behavior", 4})
                'New Domain Controller Security options
                'Domain controller: Allow server operators to schedule tasks
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\SubmitControl", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Domain controller: Allow server operators to schedule tasks", 1})
                'Domain controller: LDAP server signing requirements
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\NTDS\Parameters\LDAPServerIntegrity", New String() {"MACHINE\System\CurrentControlSet\Services\NTDS\Parameters", "Domain controller: LDAP server signing requirements", 4})
                'Domain controller: Refuse machine account password changes
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RefusePasswordChange", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain controller: Refuse machine account password changes", 1})

                'New Domain Member SecurityOptions
                'Domain member: Digitally encrypt or sign secure channel data (always)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RequireSignOrSeal", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Digitally encrypt or sign secure channel data (always)", 1})
                'Domain member: Digitally encrypt secure channel data (when possible)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\SealSecureChannel", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Digitally encrypt secure channel data (when possible)", 1})
                'Domain member: Digitally sign secure channel data (when possible)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\SignSecureChannel", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Digitally sign secure channel data (when possible)", 1})
                'Domain member: Disable machine account password changes
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\DisablePasswordChange", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Disable machine account password changes", 1})
                'Domain member: Maximum machine account password age
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\MaximumPasswordAge", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Maximum machine account password age", 2})
                'Domain member: Require strong (Windows 2000 or later) session key
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RequireStrongKey", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Domain member: Require strong (Windows 2000 or later) session key", 1})

                'Interactive logon: Do not display last user name
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DontDisplayLastUserName", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Do not display last user name", 1})
                'Interactive logon: Display user information when the session is locked
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DontDisplayLockedUserId", New String() {"Machine\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive Logon: Display user information when the session is locked", 4})
                'Interactive logon: Do not require CTRL+ALT+DELETE
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DisableCAD", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Do not require CTRL+ALT+DELETE", 1})
                'Interactive logon: Message text for users attempting to logon
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\LegalNoticeText", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Message text for users attempting to logon", 3})
                'Interactive logon: Message title for users attempting to logon
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\LegalNoticeCaption", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Message title for users attempting to logon", 3})
                'Interactive logon: Number of previous logons to cache (in case domain controller is not available)
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\CachedLogonsCount", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Number of previous logons to cache (in case domain controller is not available)", 2})
                'Interactive logon: Prompt user to change password before expiration
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\PasswordExpiryWarning", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Prompt user to change password before expiration", 2})
                'Interactive logon: Require Domain Controller authentication to unlock workstation
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\ForceUnlockLogon", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Require Domain Controller authentication to unlock workstation", 1})
                'Interactive logon: Require smart card
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ScForceOption", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Require smart card", 1})
                'Interactive logon: Smart card removal behavior
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\ScRemoveOption", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon", "Interactive logon: Smart card removal behavior", 4})
                'New Network Client options
                'Microsoft network client: Digitally sign communications (always)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters\RequireSecuritySignature", New String() {"MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters", "Microsoft network client: Digitally sign communications (always)", 1})
                'Microsoft network client: Digitally sign communications (if server agrees)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters\EnableSecuritySignature", New String() {"MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters", "Microsoft network client: Digitally sign communications (if server agrees)", 1})
                'Microsoft network client: Send unencrypted password to third-party SMB servers
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters\EnablePlainTextPassword", New String() {"MACHINE\System\CurrentControlSet\Services\LanmanWorkstation\Parameters", "Microsoft network client: Send unencrypted password to third-party SMB servers", 1})

                'New Network Server options
                'Microsoft network server: Amount of idle time required before suspending session
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\AutoDisconnect", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Amount of idle time required before suspending session", 2})
                'Microsoft network server: Digitally sign communications (always)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\RequireSecuritySignature", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Digitally sign communications (always)", 1})
                'Microsoft network server: Digitally sign communications (if client agrees)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableSecuritySignature", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Digitally sign communications (if client agrees)", 1})
                'Microsoft network server: Disconnect clients when logon hours expire
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableForcedLogOff", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Disconnect clients when logon hours expire", 1})
                'Microsoft network server: Server SPN target name validation level
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\SmbServerNameHardeningLevel", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Server SPN target name validation level", 4})

                'New Network Access Options
                'Network access: Do not allow anonymous enumeration of SAM accounts
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\RestrictAnonymousSAM", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Do not allow anonymous enumeration of SAM accounts", 1})  'Network access: Do not allow anonymous enumeration of SAM accounts
                ' RestrictAnonymous and RestrictAnonymousSAM share the parent "...\Control\Lsa"
                ' and differ only in the value name, so both keys coexist; only an exact repeat,
                ' ignoring case, would make Add throw.
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\RestrictAnonymous", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Do not allow anonymous enumeration of SAM accounts and shares", 1})  'MACHINE\System\CurrentControlSet\Control\Lsa\RestrictAnonymous REG_DWORD:1 ; Network access: Do not allow anonymous enumeration of SAM accounts and shares
                'Network access: Do not allow storage of passwords and credentials for network authentication
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\DisableDomainCreds", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Do not allow storage of passwords and credentials for network authentication", 1})
                'Network access: Let Everyone permissions apply to anonymous users
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\EveryoneIncludesAnonymous", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Let Everyone permissions apply to anonymous users", 1})

                'Network access: Named Pipes that can be accessed anonymously
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\NullSessionPipes", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Network access: Named Pipes that can be accessed anonymously", 5})

                'Network access: Remotely accessible registry paths 
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedPaths\Machine", New String() {"MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedPaths", "Network access: Remotely accessible registry paths", 5})

                'Network access: Remotely accessible registry paths and sub-paths
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedExactPaths\Machine", New String() {"MACHINE\System\CurrentControlSet\Control\SecurePipeServers\Winreg\AllowedExactPaths", "Network access: Remotely accessible registry paths and sub-paths", 5})

                'Network access: Restrict anonymous access to Named Pipes and Shares
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\RestrictNullSessAccess", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Network access: Restrict anonymous access to Named Pipes and Shares", 1})

                'Network access: Shares that can be accessed anonymously
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\NullSessionShares", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Network access: Shares that can be accessed anonymously", 5})

                'Network access: Sharing and security model for local accounts
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\ForceGuest", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network access: Sharing and security model for local accounts", 4})

                'New Network Security Options
                'Network security: Do not store LAN Manager hash value on next password change
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\NoLMHash", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network security: Do not store LAN Manager hash value on next password change", 1}) 'MACHINE\System\CurrentControlSet\Control\Lsa\NoLMHash REG_DWORD:1
                'Network security: LAN Manager authentication level
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\LmCompatibilityLevel", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network security: LAN Manager authentication level", 4}) 'MACHINE\System\CurrentControlSet\Control\Lsa\LmCompatibilityLevel  REG_DWORD:3
                'Network security: LDAP client signing requirements
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LDAP\LDAPClientIntegrity", New String() {"MACHINE\System\CurrentControlSet\Services\LDAP", "Network security: LDAP client signing requirements", 4})
                'Network security: Minimum session security for NTLM SSP based (including secure RPC) clients
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\NTLMMinClientSec", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Minimum session security for NTLM SSP based (including secure RPC) clients", 6})
                'Network security: Minimum session security for NTLM SSP based (including secure RPC) servers
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\NTLMMinServerSec", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Minimum session security for NTLM SSP based (including secure RPC) servers", 6})

                ' Windows Server 2008 R2 and Windows 7 Changes
                ' Network security: Restrict NTLM: Outgoing NTLM traffic to remote servers
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictSendingNTLMTraffic", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Outgoing NTLM traffic to remote servers", 4})

                ' Network security: Restrict NTLM: Incoming NTLM traffic
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictReceivingNTLMTraffic", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Incoming NTLM traffic", 4})

                ' Network security: Restrict NTLM: Audit Incoming NTLM Traffic
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\AuditReceivingNTLMTraffic", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Audit Incoming NTLM Traffic", 4})

                ' Network security: Restrict NTLM: NTLM authentication in this domain
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RestrictNTLMInDomain", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Network security: Restrict NTLM: NTLM authentication in this domain", 4})

                ' Network security: Restrict NTLM: Audit NTLM authentication in this domain
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\AuditNTLMInDomain", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Network security: Restrict NTLM: Audit NTLM authentication in this domain", 4})

                ' Network security: Restrict NTLM: Add remote server exceptions for NTLM authentication
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\ClientAllowedNTLMServers", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Restrict NTLM: Add remote server exceptions for NTLM authentication", 5})

                ' Network security: Restrict NTLM: Add server exceptions in this domain
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\DCAllowedNTLMServers", New String() {"MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters", "Network security: Restrict NTLM: Add server exceptions in this domain", 5})

                ' Network Security: Allow LocalSystem NULL session fallback
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\allownullsessionfallback", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0", "Network security: Allow LocalSystem NULL session fallback", 1})

                ' Network Security: Allow Local System to use computer identity for NTLM
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\UseMachineId", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "Network security: Allow Local System to use computer identity for NTLM", 1})

                ' Network Security: Allow PKU2U authentication requests to this computer to use online identities
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\pku2u\AllowOnlineID", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\pku2u", "Network security: Allow PKU2U authentication requests to this computer to use online identities", 1})

                ' Network Security: Configure encryption Win7 changes  HKLM\Software\Microsoft\Windows\CurrentVersion\Policies\System\Kerberos\Parameters value:SupportedEncryptionTypes 
                ' data: 0x7ffffff8 or 0x7fffffff 	Win7,WS2008R2
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\Kerberos\Parameters\SupportedEncryptionTypes", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\Kerberos\Parameters", "Network security: Configure encryption types allowed for Kerberos", 6})

                'Recovery console: Allow automatic administrative logon 
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole\SecurityLevel", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole", "Recovery console: Allow automatic administrative logon", 1})
                'Recovery console: Allow floppy copy and access to all drives and all folders
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole\SetCommand", New String() {"MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Setup\RecoveryConsole", "Recovery console: Allow floppy copy and access to all drives and all folders", 1})
                'Shutdown: Allow system to be shut down without having to log on
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ShutdownWithoutLogon", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Shutdown: Allow system to be shut down without having to log on", 1})

                'Shutdown: Clear virtual memory pagefile 
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Session Manager\Memory Management\ClearPageFileAtShutdown", New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager\Memory Management", "Shutdown: Clear virtual memory pagefile", 1})
                'System cryptography: Use FIPS compliant algorithms for encryption, hashing and signing
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\FIPSAlgorithmPolicy\Enabled", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa\FIPSAlgorithmPolicy", "System cryptography: Use FIPS compliant algorithms for encryption, hashing, and signing", 1})
                ' A second FIPS entry with the same display name as the one before it; here the
                ' value sits directly under Lsa instead of under the FIPSAlgorithmPolicy subkey,
                ' so the two keys differ even ignoring case.
                secEditRegistryCollection.Add("MACHINE\SYSTEM\CurrentControlSet\Control\Lsa\FipsAlgorithmPolicy", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "System cryptography: Use FIPS compliant algorithms for encryption, hashing, and signing", 1})
                'System cryptography: Force strong key protection for user keys stored on the computer
                secEditRegistryCollection.Add("MACHINE\Software\Policies\Microsoft\Cryptography\ForceKeyProtection", New String() {"MACHINE\Software\Policies\Microsoft\Cryptography", "System Cryptography: Force strong key protection for user keys stored on the computer", 4})

                'System objects: Default owner for objects created by members of the Administrators group
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Lsa\NoDefaultAdminOwner", New String() {"MACHINE\System\CurrentControlSet\Control\Lsa", "System objects: Default owner for objects created by members of the Administrators group", 4}) 'MACHINE\System\CurrentControlSet\Control\Lsa\NoDefaultAdminOwner REG_DWORD:1(win10)
                'System objects: Require case insensitivity for non-Windows subsystems
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Session Manager\Kernel\ObCaseInsensitive", New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager\Kernel", "System objects: Require case insensitivity for non-Windows subsystems", 1})
                'System objects: Strengthen default permissions of internal system objects (eg.Symbolic Links)
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Session Manager\ProtectionMode", New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager", "System objects: Strengthen default permissions of internal system objects (e.g. Symbolic Links)", 1})

                'System settings: Optional subsystems
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Control\Session Manager\SubSystems\optional", New String() {"MACHINE\System\CurrentControlSet\Control\Session Manager\SubSystems", "System settings: Optional subsystems", 5})

                'System settings: Use Certificate Rules on Windows executables for Software Restriction Policies
                secEditRegistryCollection.Add("MACHINE\Software\Policies\Microsoft\Windows\Safer\CodeIdentifiers\AuthenticodeEnabled", New String() {"MACHINE\Software\Policies\Microsoft\Windows\Safer\CodeIdentifiers", "System settings: Use Certificate Rules on Windows Executables for Software Restriction Policies", 1})
                ' User Account Control: Admin Approval Mode for the Built-in Administrator account
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\FilterAdministratorToken", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Admin Approval Mode for the Built-in Administrator account", 1})
                ' User Account Control: Behavior of the elevation prompt for administrators in Admin Approval Mode
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorAdmin", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Behavior of the elevation prompt for administrators in Admin Approval Mode", 4})
                ' User Account Control: Behavior of the elevation prompt for standard users
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorUser", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Behavior of the elevation prompt for standard users", 4})
                ' User Account Control: Detect application installations and prompt for elevation
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableInstallerDetection", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Detect application installations and prompt for elevation", 1})
                ' User Account Control: Only elevate executables that are signed and validated
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ValidateAdminCodeSignatures", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Only elevate executables that are signed and validated", 1})
                ' User Account Control: Only elevate UIAccess applications that are installed in secure locations
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableSecureUIAPaths", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Only elevate UIAccess applications that are installed in secure locations", 1})

                ' User Account Control: Run all administrators in Admin Approval Mode
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableLUA", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Run all administrators in Admin Approval Mode", 1})
                ' User Account Control: Switch to the secure desktop when prompting for elevation
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\PromptOnSecureDesktop", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Switch to the secure desktop when prompting for elevation", 1})

                'User Account Control: Virtualize file and registry write failures to per-user locations
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableVirtualization", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Virtualize file and registry write failures to per-user locations", 1})

                'User Account Control: Allow UIAccess applications to prompt for elevation without using the secure desktop
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\EnableUIADesktopToggle", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "User Account Control: Allow UIAccess applications to prompt for elevation without using the secure desktop", 1})

                'Machine inactivity limit
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\InactivityTimeoutSecs", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Machine inactivity limit", 2})
                'Machine account lockout threshold
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\MaxDevicePasswordFailedAttempts", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Interactive logon: Machine account lockout threshold", 2})

                'Accounts: Block Microsoft accounts
                secEditRegistryCollection.Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\NoConnectedUser", New String() {"MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System", "Accounts: Block Microsoft accounts", 4})
                'Microsoft network server: Attempt S4U2Self to obtain claim information
                secEditRegistryCollection.Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableS4U2SelfForClaims", New String() {"MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters", "Microsoft network server: Attempt S4U2Self to obtain claim information", 4})
            End If
            Return secEditRegistryCollection

        End Get
    End Property


#End Region



#Region " Security Options : Policy Values Choices"

    ''' <summary>
    ''' Maps a security-option key to the labels for its values, built once on first read. Empty
    ''' strings hold places so that each later label stays at a fixed array position, and the keys
    ''' compare case-insensitively like those in GetSecEditKeysDisplayNames.
    ''' </summary>
    Public Shared ReadOnly Property GetSecurityOptionsValueChoices() As Dictionary(Of String, String())
        Get
            If SecurityOptionsPolicyValuesChoices Is Nothing Then
                SecurityOptionsPolicyValuesChoices = New Dictionary(Of String, String())(System.StringComparer.CurrentCultureIgnoreCase)
                With SecurityOptionsPolicyValuesChoices
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\AllocateDASD", New String() {"Administrators", "Administrators and Power Users", "Administrators and Interactive Users"})
                    ' The leading empty string keeps "None" at index 1 and "Require signing" at
                    ' index 2.
                    .Add("MACHINE\System\CurrentControlSet\Services\NTDS\Parameters\LDAPServerIntegrity", New String() {"", "None", "Require signing"})
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\DontDisplayLockedUserId", New String() {"", "User display name, domain and user names", "User display name only", "Do not display user information"})
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\ScRemoveOption", New String() {"No Action", "Lock Workstation", "Force Logoff", "Disconnect if a remote Remote Desktop Services session"})
                    .Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\SmbServerNameHardeningLevel", New String() {"Off", "Accept if provided by client", "Required from client"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\ForceGuest", New String() {"Classic - local users authenticate as themselves", "Guest only - local users authenticate as Guest"})
                    ' Six labels at indices 0 through 5, one per level in the order listed.
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\LmCompatibilityLevel", New String() {"Send LM & NTLM responses", "Send LM & NTLM - use NTLMv2 session security if negotiated", "Send NTLM response only", "Send NTLMv2 response only", "Send NTLMv2 response only. Refuse LM", "Send NTLMv2 response only. Refuse LM & NTLM"})
                    .Add("MACHINE\System\CurrentControlSet\Services\LDAP\LDAPClientIntegrity", New String() {"None", "Negotiate signing", "Require signing"})

                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictSendingNTLMTraffic", New String() {"Allow all", "Audit all", "Deny all"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\RestrictReceivingNTLMTraffic", New String() {"Allow all", "Deny all domain accounts", "Deny all accounts"})
                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\AuditReceivingNTLMTraffic", New String() {"Disable", "Enable auditing for domain accounts", "Enable auditing for all accounts"})
                    ' Only the odd positions after 0 carry labels: index 0 "Disable", 1 "Deny for
                    ' domain accounts to domain servers", 3 "Deny for domain accounts", 5 "Deny
                    ' for domain servers", 7 "Deny all"; 2, 4 and 6 are empty. The next entry uses
                    ' the same positions.
                    .Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\RestrictNTLMInDomain", New String() {"Disable", "Deny for domain accounts to domain servers", "", "Deny for domain accounts", "", "Deny for domain servers", "", "Deny all"})
                    .Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\AuditNTLMInDomain", New String() {"Disable", "Enable for domain accounts to domain servers", "", "Enable for domain accounts", "", "Enable for domain servers", "", "Enable all"})
                    .Add("MACHINE\Software\Policies\Microsoft\Cryptography\ForceKeyProtection", New String() {"User input is not required when new keys are stored and used", "User is prompted when the key is first used", "User must enter a password each time they use a key"})
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorAdmin", New String() {"Elevate without prompting", "Prompt for credentials on the secure desktop", "Prompt for consent on the secure desktop", "Prompt for credentials", "Prompt for consent", "Prompt for consent for non-Windows binaries"})
                    ' Index 2 is empty, so "Prompt for credentials" sits at index 3 while indices
                    ' 0 and 1 hold the first two labels.
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\ConsentPromptBehaviorUser", New String() {"Automatically deny elevation requests", "Prompt for credentials on the secure desktop", "", "Prompt for credentials"})
                    .Add("MACHINE\Software\Microsoft\Driver Signing\Policy", New String() {"Silently succeed", "Warn but allow installation", "Do not allow installation"})

                    .Add("MACHINE\System\CurrentControlSet\Control\Lsa\NoDefaultAdminOwner", New String() {"Administrators group", "Object creator"})
                    ' As in the entry above, index 2 is empty, leaving the third label at index 3.
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\NoConnectedUser", New String() {"This policy is disabled", "Users can’t add Microsoft accounts", "", "Users can’t add or log on with Microsoft accounts"})
                    .Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\EnableS4U2SelfForClaims", New String() {"Default", "Enabled", "Disabled"})

                End With
            End If

            Return SecurityOptionsPolicyValuesChoices
        End Get

    End Property

#End Region

#Region " Security Options : Policy Value Choice Display Units"

    ''' <summary>
    ''' Unit text for the numeric (display type 2) security options, keyed by the same
    ''' case-insensitive registry paths; every key marked 2 in GetSecEditKeysDisplayNames has an
    ''' entry here. Built once on first read and shared afterwards.
    ''' </summary>
    Public Shared ReadOnly Property GetPolicyValueDisplayUnit() As Dictionary(Of String, String)
        Get
            If PolicyValuesDisplayUnits Is Nothing Then
                PolicyValuesDisplayUnits = New Dictionary(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)
                With PolicyValuesDisplayUnits
                    .Add("MACHINE\System\CurrentControlSet\Services\Netlogon\Parameters\MaximumPasswordAge", "days")
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\CachedLogonsCount", "logons")
                    .Add("MACHINE\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\PasswordExpiryWarning", "days")
                    .Add("MACHINE\System\CurrentControlSet\Services\LanManServer\Parameters\AutoDisconnect", "minutes")
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\MaxDevicePasswordFailedAttempts", "invalid logon attempts")
                    .Add("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\InactivityTimeoutSecs", "seconds")

                End With
            End If
            Return PolicyValuesDisplayUnits
        End Get
    End Property
#End Region

#Region " Get PDC,trusted Domain members and local (workgroup) computers"

    ''' <summary>
    ''' Returns True and sets strForestName to the domain or workgroup name from level 100. On
    ''' access denied it always opens a \\server\IPC$ session with the given credentials through
    ''' EstablishSessionForWorkGroup and asks again; other failures are logged with the Win32
    ''' message and return False. UserName and PassWord are ByRef but only read.
    ''' </summary>
    Public Shared Function GetWorkGroupInfo(ByVal ServerName As String, ByRef UserName As String, ByRef PassWord As String, ByRef strForestName As String) As Boolean

        Dim blnIsSuccessful As Boolean = False
        Dim strErrorMessage As String = String.Empty
        Dim wkstaInfo As WKSTA_INFO_100
        Dim lErrorCode As Integer

        Try
            Dim Nameptr As IntPtr = IntPtr.Zero
            Dim ReturnValue As Integer
            ReturnValue = NetWkstaGetInfo(ServerName, 100, Nameptr)
            ' 5 is ERROR_ACCESS_DENIED. The session result in lErrorCode is not tested; the
            ' repeated NetWkstaGetInfo alone decides whether the lookup succeeded.
            If ReturnValue = 5 Then
                EstablishSessionForWorkGroup(ServerName, UserName, PassWord, lErrorCode)
                ReturnValue = NetWkstaGetInfo(ServerName, 100, Nameptr)
            End If

            If ReturnValue <> 0 Then
                Dim oErrorInfo As New System.ComponentModel.Win32Exception(ReturnValue)
                strErrorMessage = oErrorInfo.Message
                WriteToLog(Err.Number, "Error occurred while binding to the computer: " & ServerName & "-" & oErrorInfo.Message, pc, "GetNetBiosName")
                oErrorInfo = Nothing
                blnIsSuccessful = False
            ElseIf ReturnValue = 0 Then
                ' PtrToStructure copies both strings out of the API buffer, so freeing Nameptr
                ' further down leaves strForestName intact.
                wkstaInfo = Marshal.PtrToStructure(Nameptr, GetType(WKSTA_INFO_100))
                strForestName = wkstaInfo.wki100_langroup
                Dim strComputerName As String = wkstaInfo.wki100_computername

                blnIsSuccessful = True
            End If

            wkstaInfo = Nothing
            '------------------------------------------------------------------
            ' If we established a session to the remote computer, then
            '  let's close it.
            '------------------------------------------------------------------
            If ReturnValue = 0 Then
                ' This runs after every success, also when the first call needed no session. The
                ' cancel result only lands in lErrorCode.
                RemoveSession(ServerName, lErrorCode)
            End If

            ' Released only after the structure was copied; a call that never allocated leaves the
            ' pointer at zero, and nothing is freed.
            If Nameptr <> IntPtr.Zero Then
                NetApiBufferFree(Nameptr)
                Nameptr = IntPtr.Zero
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "GetWorkGroupInfo")
            blnIsSuccessful = False
        End Try

        Return blnIsSuccessful
    End Function

    ''' <summary>
    ''' Reconnects to \\server\IPC$: any existing connection to that name is cancelled first, with
    ''' its result overwritten, then a new one is added with the given credentials and
    ''' CONNECT_UPDATE_PROFILE. lErrorCode gets the WNet result, 0 on success, or -1 if an exception
    ''' was thrown.
    ''' </summary>
    Public Shared Sub EstablishSessionForWorkGroup(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByRef lErrorCode As Integer, Optional ByVal WindowHandle As Long = 0)
        Dim lWNetResult As Integer
        Try
            Dim NW As New NETRESOURCE
            Dim ID$ = ""
            ID = "\\" & ServerName & "\" & "IPC$"
            ' Dropping the old connection first lets the add use the new credentials; Windows
            ' refuses a second connection to the same server under different credentials while one
            ' is open.
            lWNetResult = WNetCancelConnection2(ID, 0, False)
            NW.dwType = 0 'ResourceType.RESOURCETYPE_ANY
            NW.lpRemoteName = ID
            lWNetResult = WNetAddConnection2(NW, Password, UserName, CONNECT_UPDATE_PROFILE)
        Catch ex As Exception
            lWNetResult = -1
        End Try
        lErrorCode = lWNetResult
    End Sub


    ''' <summary>
    ''' Managed copy of a LOCALGROUP_MEMBERS_INFO_2 entry, with the SID as text and the
    ''' domain-qualified name as a string, so it stays valid after the API buffer is freed.
    ''' </summary>
    Public Structure ManagedMemberInfo
        Dim Sid As String
        Dim SidUsage As SidNameUse
        Dim DomainAndName As String
    End Structure

#End Region

    ''' <summary>
    ''' Instance variant that returns domain and computer name. A session is tried on access denied
    ''' only when blnEstablishSession is True, using EstablishSession; after success the session is
    ''' cancelled only when blnIsQuickSessionEstablish is True. Failure sets ErrorMessage from the
    ''' Win32 code, logs it and returns False.
    ''' </summary>
    Public Function GetNetBiosName(ByVal ServerName As String, ByRef UserName As String, ByRef Password As String, ByRef NetBiosDomainName As String, ByRef NetBiosComputerName As String, ByRef ErrorMessage As String, ByVal blnEstablishSession As Boolean, ByVal blnIsQuickSessionEstablish As Boolean) As Boolean

        Dim lngRtn As Boolean = False
        Dim wkstaInfo As WKSTA_INFO_100
        Dim lErrorCode As Integer

        Dim Nameptr As IntPtr = IntPtr.Zero
        Dim ReturnValue As Integer
        ReturnValue = NetWkstaGetInfo(ServerName, 100, Nameptr)
        If ReturnValue = 5 Then
            If blnEstablishSession Then
                ' EstablishSession's own result is not examined here; the second NetWkstaGetInfo
                ' decides success.
                EstablishSession(ServerName, UserName, Password, lErrorCode)
                ReturnValue = NetWkstaGetInfo(ServerName, 100, Nameptr)
            End If
        End If

        If ReturnValue <> 0 Then
            Dim oErrorInfo As New System.ComponentModel.Win32Exception(ReturnValue)
            ErrorMessage = oErrorInfo.Message
            WriteToLog(Err.Number, "Error occurred while binding to the computer: " & ServerName & "-" & oErrorInfo.Message, pc, "GetNetBiosName")
            oErrorInfo = Nothing
            lngRtn = False
        ElseIf ReturnValue = 0 Then
            wkstaInfo = Marshal.PtrToStructure(Nameptr, GetType(WKSTA_INFO_100))
            NetBiosDomainName = wkstaInfo.wki100_langroup
            NetBiosComputerName = wkstaInfo.wki100_computername
            lngRtn = True
        End If

        wkstaInfo = Nothing
        '------------------------------------------------------------------
        ' If we established a NULL session to the remote computer, then
        '  let's close it.
        '------------------------------------------------------------------
        If ReturnValue = 0 Then
            ' With blnIsQuickSessionEstablish False the \\server\IPC$ connection stays open for
            ' the caller, who must call RemoveSession later to drop it.
            If blnIsQuickSessionEstablish Then
                RemoveSession(ServerName, lErrorCode)
            End If
        End If

        If Nameptr <> IntPtr.Zero Then
            NetApiBufferFree(Nameptr)
            Nameptr = IntPtr.Zero
        End If

        Return lngRtn
    End Function

    ''' <summary>
    ''' Returns 0 on success, otherwise a Win32 error code. On access denied with
    ''' blnShowConnectAsDlg True it shows the system connect prompt owned by handle; if that
    ''' connects, the query is repeated, otherwise the prompt's error code replaces the result. With
    ''' blnShowConnectAsDlg False an access-denied host returns 5.
    ''' </summary>
    Public Shared Function GetNetBiosNameEX(ByVal handle As Integer, ByVal ServerName As String, ByRef UserName As String, ByRef Password As String, ByVal blnShowConnectAsDlg As Boolean, ByRef NetBiosDomainName As String, ByRef NetBiosComputerName As String, ByRef ErrorMessage As String) As Integer

        Dim lngRtn As Integer = 0
        Dim wkstaInfo As WKSTA_INFO_100

        Dim Nameptr As IntPtr = IntPtr.Zero
        Dim ReturnValue As Integer
        ReturnValue = NetWkstaGetInfo(ServerName, 100, Nameptr)
        If ReturnValue = 5 Then
            If blnShowConnectAsDlg Then
                If ShowWindowsConnectionDialog(handle, ServerName, lngRtn) Then
                    ReturnValue = NetWkstaGetInfo(ServerName, 100, Nameptr)
                Else
                    ' sessionStatus from the prompt becomes the reported code, so ErrorMessage
                    ' describes why the connection failed instead of the first access denied.
                    ReturnValue = lngRtn
                End If

            End If
        End If

        If ReturnValue <> 0 Then
            Dim oErrorInfo As New System.ComponentModel.Win32Exception(ReturnValue)
            ErrorMessage = oErrorInfo.Message
            WriteToLog(Err.Number, "Error occurred while binding to the computer: " & ServerName & "-" & oErrorInfo.Message, pc, "GetNetBiosNameEX")
            oErrorInfo = Nothing
            lngRtn = ReturnValue
        ElseIf ReturnValue = 0 Then
            wkstaInfo = Marshal.PtrToStructure(Nameptr, GetType(WKSTA_INFO_100))
            NetBiosDomainName = wkstaInfo.wki100_langroup
            NetBiosComputerName = wkstaInfo.wki100_computername
            lngRtn = ReturnValue
        End If

        wkstaInfo = Nothing

        If ReturnValue = 0 Then
        End If

        If Nameptr <> IntPtr.Zero Then
            NetApiBufferFree(Nameptr)
            Nameptr = IntPtr.Zero
        End If

        Return lngRtn

    End Function

    ''' <summary>
    ''' Same cancel-then-add sequence as EstablishSessionForWorkGroup, but with a fully described
    ''' resource (global scope, server display type, connectable) and WNetAddConnection3 with flags
    ''' 9, CONNECT_INTERACTIVE Or CONNECT_UPDATE_PROFILE. lErrorCode is 0 on success, a WNet error
    ''' code on failure, or -1 after an exception.
    ''' </summary>
    Public Shared Sub EstablishSession(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByRef lErrorCode As Integer, Optional ByVal WindowHandle As Long = 0)

        Dim lWNetResult As Integer
        Try

            Dim NW As New NETRESOURCE
            NW = New NETRESOURCE
            Dim ID$ = ""
            ID = "\\" & ServerName & "\" & "IPC$"
            lWNetResult = WNetCancelConnection2(ID, 0, False)
            NW.dwScope = 2 'ResourceScope.RESOURCE_GLOBALNET
            NW.dwType = 0 'ResourceType.RESOURCETYPE_ANY
            NW.dwDisplayType = 2 'ResourceDisplayType.RESOURCEDISPLAYTYPE_SERVER
            NW.dwUsage = 1  'ResourceUsage.RESOURCEUSAGE_CONNECTABLE
            NW.lpLocalName = Nothing

            NW.lpRemoteName = ID
            NW.lpProvider = Nothing

            ' Owner handle 0 gives no parent window to any prompt that CONNECT_INTERACTIVE allows.
            lWNetResult = WNetAddConnection3(0, NW, Password, UserName, &H8 Or &H1)

        Catch ex As Exception
            lWNetResult = -1
        End Try
        lErrorCode = lWNetResult
    End Sub

    ''' <summary>
    ''' Cancels \\server\IPC$ without forcing. lErrorCode receives the cancel result, non-zero when
    ''' no such connection exists or it is still in use, or -1 after an exception. Callers run it
    ''' after successful lookups whether or not they opened the session, so an IPC$ connection the
    ''' process already had to that server is removed as well.
    ''' </summary>
    Public Shared Sub RemoveSession(ByVal ServerName As String, ByRef lErrorCode As Integer)
        Dim lWNetResult As Integer
        Try
            Dim ID$ = ""
            ID = "\\" & ServerName & "\" & "IPC$"
            lWNetResult = WNetCancelConnection2(ID, 0, False)
        Catch ex As Exception
            lWNetResult = -1
        End Try
        lErrorCode = lWNetResult
    End Sub

#Region "WindowAPI for Connecting to remote compute which show Dialog Box"

    ''' <summary>
    ''' Adds a disk-type connection to \\server itself, not to a share, with CONNECT_INTERACTIVE so
    ''' the system may ask for credentials in a window owned by handle. Returns True when the result
    ''' is 0; otherwise stores the WNet code in sessionStatus and returns False. An exception
    ''' instead forces a cancel of \\server and returns False with sessionStatus unchanged.
    ''' </summary>
    Public Shared Function ShowWindowsConnectionDialog(ByVal handle As Integer, ByVal Servername As String, Optional ByRef sessionStatus As Integer = 0) As Boolean
        Dim dwResult As Integer
        Dim strBuddy As String
        Dim udtResource As New NETRESOURCE
        ShowWindowsConnectionDialog = False
        strBuddy = String.Empty

        'Construct server string
        Try
            strBuddy = "\\" & Servername
            udtResource.dwType = ResourceType.RESOURCETYPE_DISK
            udtResource.lpRemoteName = strBuddy

            dwResult = WNetAddConnection3(handle, udtResource, Nothing, Nothing, CONNECT_INTERACTIVE Or CONNECT_UPDATE_PROFILE)
            If dwResult = 0 Then
                ShowWindowsConnectionDialog = True
            Else
                sessionStatus = dwResult
                ShowWindowsConnectionDialog = False

            End If


        Catch ex As Exception
            ' Only a thrown exception reaches this forced cancel; a non-zero dwResult returns
            ' through the Else branch above without cancelling anything.
            dwResult = WNetCancelConnection2(strBuddy, 0, True)
            ShowWindowsConnectionDialog = False
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Same resource and flags as EstablishSession, but passes Nothing for user name and password
    ''' to WNetAddConnection3, which makes the system connect with the current logon's credentials.
    ''' lErrorCode is 0 on success, the WNet error code, or -1 after an exception.
    ''' </summary>
    Public Shared Sub EstablishSessionEX(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByRef lErrorCode As Integer, Optional ByVal WindowHandle As Long = 0)
        Dim lWNetResult As Integer
        Try
            Dim NW As New NETRESOURCE
            NW = New NETRESOURCE
            Dim ID$ = ""
            ID = "\\" & ServerName & "\" & "IPC$"
            lWNetResult = WNetCancelConnection2(ID, 0, False)
            NW.dwScope = 2 'ResourceScope.RESOURCE_GLOBALNET
            NW.dwType = 0 'ResourceType.RESOURCETYPE_ANY
            NW.dwDisplayType = 2 'ResourceDisplayType.RESOURCEDISPLAYTYPE_SERVER
            NW.dwUsage = 1  'ResourceUsage.RESOURCEUSAGE_CONNECTABLE
            NW.lpLocalName = Nothing
            NW.lpRemoteName = ID
            NW.lpProvider = Nothing
            Dim handle As Integer = 0
            lWNetResult = WNetAddConnection3(handle, NW, Nothing, Nothing, &H8 Or &H1)
            ' Logged with error number 0 and an empty source after every attempt that did not
            ' throw, whatever lWNetResult holds.
            WriteToLog(0, "WNetAddConnection3 Executed", "", "EstablishSessionEx")
        Catch ex As Exception
            lWNetResult = -1
        End Try
        lErrorCode = lWNetResult
    End Sub


#Region "GetDCName"
    ''' <summary>
    ''' Calls NetGetDCName with a null server, so the local computer performs the lookup, for the
    ''' primary controller of strDomainname; a "\\HOSTA" result comes back as "HOSTA". Returns an
    ''' empty string on any failure; DCNotFound and exceptions are logged, other statuses are not.
    ''' </summary>
    Public Shared Function GetDCName(ByVal strServername As String, ByVal strDomainname As String) As String
        Dim strDcName As String = String.Empty
        Dim dcNameptr As IntPtr = IntPtr.Zero
        Try
            Dim status As NetApiStatus = NetGetDCName(Nothing, strDomainname, dcNameptr)
            If status = NetApiStatus.Success Then
                strDcName = Marshal.PtrToStringAuto(dcNameptr)
                If strDcName.StartsWith("\\") Then
                    ' Replace removes every "\\" pair, not only the leading one, then Trim drops
                    ' surrounding spaces; an ordinary host name contains no backslashes beyond the
                    ' prefix.
                    strDcName = strDcName.Replace("\\", "").Trim
                End If

            ElseIf status = NetApiStatus.DCNotFound Then
                WriteToLog(Err.Number, Err.Description, pc, "GetDCName1")

            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, pc, "GetDCName2")
        Finally
            ' Runs on every path, including when the call failed and dcNameptr is still zero.
            NetApiBufferFree(dcNameptr)
        End Try

        Return strDcName
    End Function
#End Region
    ''' <summary>
    ''' Fills the caller's ShareCollection, passed ByRef because it is a structure. Level 2 gives
    ''' paths; if it is refused with access denied the call is repeated at level 1 and each path is
    ''' recorded as "Access Denied". Only a success result with at least one entry is read,
    ''' otherwise Collection stays as it was; the buffer is freed in Finally and exceptions reach
    ''' the caller.
    ''' </summary>
    Protected Shared Sub LookUpShares(ByVal Computer As String, ByRef Collection As ShareCollection)

        Dim level As Integer = 2
        ' Share types for NetShareEnum by byref of SHARE_INFO_1 type
        '  STYPE_DISKTREE    SHARE_INFO_1

        '  STYPE_PRINTQ      SHARE_INFO_2

        Dim bType As Type 'byRef of a type
        Dim count As Integer
        Dim lResult As Integer
        Dim totalentries As Integer
        Dim n As Integer = 0  'counter
        Dim sizeE As Integer 'size of type stucture
        Dim offE As Long  'pointer to current type in NetShareEnum array
        Dim resumeHandle As Integer = 0  'handle
        Dim lMemPtr As IntPtr = IntPtr.Zero 'pointer to memory  allocated by OS for NetShareenum
        Try

            'Get list of shares info_2 (includes network path) locally
            lResult = NetShareEnum(Computer, level, lMemPtr, -1, count, totalentries, resumeHandle)

            'Check for errors - local machine access denied
            If ERROR_ACCESS_DENIED = lResult Then
                ' Level 1 asks for less than level 2, which includes paths; the repeat uses the
                ' same server and buffer pointer, and whatever it returns replaces lResult.
                level = 1
                lResult = NetShareEnum(Computer, level, lMemPtr, -1, count, totalentries, resumeHandle)
            End If

            'no errors and shares are found
            If NERR_Success = lResult AndAlso count > 0 Then
                'set type of byref for share_info level 1 or 2
                bType = IIf(2 = level, GetType(SHARE_INFO_2), GetType(SHARE_INFO_1))
                'Set Type for info array of type byref bType
                sizeE = Marshal.SizeOf(bType)
                ' Entries lie back to back from lMemPtr, each sizeE bytes, and 64-bit arithmetic
                ' keeps the address whole in a 64-bit process. There a SHARE_INFO_2 takes 56
                ' bytes, so the entry at index 3 starts at lMemPtr + 168; in a 32-bit process it
                ' takes 32 bytes.
                n = 0
                offE = lMemPtr.ToInt64()
                'loop through all items and fill byref array
                Do While n < count
                    'Get current location in memory for byref
                    Dim pType As New IntPtr(offE)
                    If 1 = level Then
                        ' Convert the pointer into a usable structure.
                        'Current ptr location stored in info array
                        Dim Info As SHARE_INFO_1
                        'Get current site pointer from memory
                        Info = CType(Marshal.PtrToStructure(pType, bType), SHARE_INFO_1)
                        With Info
                            ' Level 1 has no path field, so the literal "Access Denied" takes its
                            ' place in Path.
                            Collection.Add(.netname, "Access Denied", .ShareType, .Remark)

                        End With
                    Else
                        ' Convert the pointer into a usable structure.
                        'Current ptr location stored in info array
                        Dim Info As SHARE_INFO_2
                        'Get current site pointer from memory
                        Info = CType(Marshal.PtrToStructure(pType, bType), SHARE_INFO_2)

                        With Info

                            Collection.Add(.shi2_netname, .shi2_path, .shi2_type, .shi2_remark)

                        End With

                    End If
                    'Increment n
                    n += 1
                    'Increment pointer ref based on pSize
                    offE += sizeE
                Loop
            End If
        Finally
            'make sure
            If IntPtr.Zero <> lMemPtr Then NetApiBufferFree(lMemPtr)
        End Try
    End Sub

    ''' <summary>
    ''' Same enumeration as LookUpShares, but builds and returns a new ShareCollection instead of
    ''' filling one passed in. When nothing is read the returned collection has Shares Nothing and
    ''' ShareCount 0; the Return inside Try still runs the Finally that frees the API buffer, and
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function GetSharesFromHost(ByVal strServer As String) As ShareCollection
        Dim Collection As New Utilities.ShareCollection
        ' On a freshly created structure Shares is already Nothing, so Clear changes nothing here.
        Collection.Clear()
        Dim level As Integer = 2
        ' Share types for NetShareEnum by byref of SHARE_INFO_1 type
        '  STYPE_DISKTREE    SHARE_INFO_1

        '  STYPE_PRINTQ      SHARE_INFO_2

        Dim sb As New System.Text.StringBuilder(strServer)
        Dim bType As Type 'byRef of a type
        Dim count As Integer
        Dim lResult As Integer
        Dim totalentries As Integer
        Dim n As Integer = 0  'counter
        Dim sizeE As Integer 'size of type stucture
        Dim offE As Long  'pointer to current type in NetShareEnum array
        Dim resumeHandle As Integer = 0  'handle
        Dim lMemPtr As IntPtr = IntPtr.Zero 'pointer to memory  allocated by OS for NetShareenum
        Try

            'Get list of shares info_2 (includes network path) locally
            lResult = NetShareEnum(strServer, level, lMemPtr, -1, count, totalentries, resumeHandle)

            'Check for errors - local machine access denied
            If ERROR_ACCESS_DENIED = lResult Then
                level = 1
                lResult = NetShareEnum(strServer, level, lMemPtr, -1, count, totalentries, resumeHandle)
            End If

            'no errors and shares are found
            If NERR_Success = lResult AndAlso count > 0 Then
                'set type of byref for share_info level 1 or 2
                bType = IIf(2 = level, GetType(SHARE_INFO_2), GetType(SHARE_INFO_1))
                'Set Type for info array of type byref bType
                sizeE = Marshal.SizeOf(bType)
                n = 0
                offE = lMemPtr.ToInt64()
                'loop through all items and fill byref array
                Do While n < count
                    'Get current location in memory for byref
                    Dim pType As New IntPtr(offE)
                    If 1 = level Then
                        ' Convert the pointer into a usable structure.
                        'Current ptr location stored in info array
                        Dim Info As SHARE_INFO_1
                        'Get current site pointer from memory
                        Info = CType(Marshal.PtrToStructure(pType, bType), SHARE_INFO_1)
                        With Info
                            Collection.Add(.netname, "Access Denied", .ShareType, .Remark)

                        End With
                    Else
                        ' Convert the pointer into a usable structure.
                        'Current ptr location stored in info array
                        Dim Info As SHARE_INFO_2
                        'Get current site pointer from memory
                        Info = CType(Marshal.PtrToStructure(pType, bType), SHARE_INFO_2)
                        With Info

                            Collection.Add(.shi2_netname, .shi2_path, .shi2_type, .shi2_remark)

                        End With

                    End If
                    'Increment n
                    n += 1
                    'Increment pointer ref based on pSize
                    offE += sizeE
                Loop
            End If
            Return Collection
        Finally
            'make sure
            If IntPtr.Zero <> lMemPtr Then NetApiBufferFree(lMemPtr)
        End Try

    End Function


#Region "NetServerEnum"

    'perform query to get the list of eligible servers  maxlen is -1 greatest data len
    Public Shared Function GetDomainList(ByVal StrDatabasePath As String) As Integer

        ' Lists the domains visible from this machine and appends one DomainName row per domain to
        ' tblDomains (Access backend) or to the prefixed MainDBtblDomains table (SQL backend).
        ' Returns 0 on success, the NetServerEnum code when enumeration fails, or Err.Number after
        ' an exception. StrDatabasePath is used only for the Access backend.
        Dim res As Integer
        Dim lLast_Error As Integer
        Dim entriesread As Integer
        Dim sname As IntPtr
        Dim pName As IntPtr
        Dim i As Integer
        Dim iName As SERVER_INFO_100
        ' Despite its name, this value fills NetServerEnum's preferred-maximum-length argument,
        ' where -1 lets the API allocate room for every entry; the server-type filter is the
        ' SV_TYPE_DOMAIN_ENUM argument.
        Dim ServerTypeSearch As Integer = -1 'all
        Dim Level As Integer = 100
        Dim EntriesRemaining As Integer
        Dim ResumeHandle As Integer = 0
        Dim objConnection As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnOpenRS As Boolean = False

        Try

            ' Servername and Domain are Nothing, so the local machine is asked; the zero resume
            ' handle means only this one buffer of results is read.
            res = NetServerEnum(Nothing, Level, pName, ServerTypeSearch, entriesread, EntriesRemaining, SV_TYPE_DOMAIN_ENUM, Nothing, IntPtr.Zero)

            Select Case res
                Case 0, ERROR_MORE_DATA
                    Try
                        sname = pName
                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            WriteToLog(Err.Number, "OpenConnection Started, StrDatabasePath - " & StrDatabasePath, pc, "GetDomainList")
                            blnConnection = OpenConnection(objConnection, StrDatabasePath)
                            WriteToLog(Err.Number, "OpenConnection Ended", pc, "GetDomainList")
                            If blnConnection Then
                                ' The condition 1=2 is never true, so the query fetches no rows
                                ' and serves only to open the table for AddNew.
                                blnOpenRS = OpenRecordSet(objRS, "Select * from tblDomains where 1=2", objConnection)
                            End If
                        ElseIf ADConnectionManager.BackEndDatabase = clsConnectionPooling.SQL Then
                            ' For SQL the database comes from ADConnectionManager.GetSQLDBName and
                            ' the table name gets the GetSQLTablesName prefix, so StrDatabasePath
                            ' plays no part on this path.
                            blnConnection = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
                            If blnConnection Then
                                blnOpenRS = OpenRecordsetEx(objConnection, objRS, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2")
                            End If
                        End If


                        ' Every entry is copied out and the pointer advanced, whether or not a row
                        ' can be written; rows are added only when both the connection and the
                        ' recordset opened.
                        For i = 0 To entriesread - 1
                            iName = Marshal.PtrToStructure(sname, GetType(SERVER_INFO_100))
                            If blnConnection Then
                                If blnOpenRS Then
                                    objRS.AddNew()
                                    objRS("DomainName") = iName.sv100_name
                                    objRS.Update()
                                End If

                            End If

                            ' Advances by the record's marshaled size, 8 bytes in a 32-bit process
                            ' and 16 in a 64-bit one, so on 64-bit the entry at index 2 starts 32
                            ' bytes into the buffer.
                            sname = New IntPtr(sname.ToInt64() + Marshal.SizeOf(iName))
                        Next

                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            CloseRecordset(objRS, True)
                        Else
                            CloseRecordsetEx(objRS)
                        End If


                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            CloseConnection(objConnection)
                        Else
                            CloseDBConnectionEx(objConnection)
                        End If

                    Catch ex As Exception
                        ' A failure inside the loop still closes the recordset and connection
                        ' through the same backend helpers as the normal path, and the error
                        ' number becomes the return value.
                        lLast_Error = Err.Number
                        WriteToLog(Err.Number, Err.Description, pc, "GetDomainList1")
                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            CloseRecordset(objRS, True)
                            CloseConnection(objConnection)
                        Else
                            CloseRecordsetEx(objRS)
                            CloseDBConnectionEx(objConnection)
                        End If
                    End Try
                Case Else
                    lLast_Error = res
            End Select

        Catch ex As Exception
            lLast_Error = Err.Number
            WriteToLog(Err.Number, Err.Description, pc, "GetDomainList")
        Finally
            ' Frees the enumeration buffer on every path, including after an exception inside the
            ' loop.
            If pName <> IntPtr.Zero Then
                NetApiBufferFree(pName) ' The NetServerEnum function allocated memory for 
            End If
        End Try
        Return lLast_Error

    End Function

    'perform query to get the list of eligible servers  maxlen is -1 greatest data len
    Public Shared Function GetDomainsCollections(ByRef lstDomaainList As List(Of String)) As Boolean

        ' Adds each domain visible from this machine to lstDomaainList, skipping names already
        ' present, and returns True when the list holds anything afterwards. Enumeration and loop
        ' errors are logged and kept in lLast_Error but do not change the return value; a Nothing
        ' list makes the calls throw, which is logged and gives False.
        Dim res As Integer
        Dim lLast_Error As Integer = 0
        Dim entriesread As Integer
        Dim sname As IntPtr
        Dim pName As IntPtr
        Dim i As Integer
        Dim iName As SERVER_INFO_100
        Dim ServerTypeSearch As Integer = -1 'all
        Dim Level As Integer = 100
        Dim EntriesRemaining As Integer
        Dim ResumeHandle As Integer = 0
        Dim blnItemAdded As Boolean = False

        Try

            res = NetServerEnum(Nothing, Level, pName, ServerTypeSearch, entriesread, EntriesRemaining, SV_TYPE_DOMAIN_ENUM, Nothing, IntPtr.Zero)
            Select Case res
                Case 0, ERROR_MORE_DATA
                    Try

                        sname = pName
                        For i = 0 To entriesread - 1
                            iName = Marshal.PtrToStructure(sname, GetType(SERVER_INFO_100))
                            ' List.Contains uses default, case-sensitive string equality, so two
                            ' names differing only in case are both kept.
                            If Not lstDomaainList.Contains(iName.sv100_name) Then
                                lstDomaainList.Add(iName.sv100_name)
                            End If
                            sname = New IntPtr(sname.ToInt64() + Marshal.SizeOf(iName))
                        Next
                    Catch ex As Exception
                        lLast_Error = Err.Number
                        WriteToLog(Err.Number, Err.Description, pc, "GetDomainsCollections2")
                    End Try
                Case Else
                    lLast_Error = res

            End Select
            ' The count is taken even after a failed enumeration, so a list that already held
            ' names when passed in yields True.
            If lstDomaainList.Count > 0 Then
                blnItemAdded = True
            End If

        Catch ex As Exception
            lLast_Error = Err.Number
            WriteToLog(Err.Number, Err.Description, pc, "GetDomainsCollections1")
        Finally
            If pName <> IntPtr.Zero Then
                NetApiBufferFree(pName) ' The NetServerEnum function allocated memory for 
            End If
        End Try

        Return blnItemAdded

    End Function


#End Region

    ''' <summary>
    ''' Appends one row per host of DomainName to tblServers (Access) or MainDBtblServers (SQL) with
    ''' DomainName, Host Name and Server Type. Returns 1 when no error was recorded and 0 otherwise;
    ''' a failed enumeration returns 0 and writes nothing.
    ''' </summary>
    Public Shared Function GetComputersInDomain(ByVal DomainName As String, ByVal StrDataBasePath As String) As Integer

        Dim res As Integer
        Dim lLast_Error As Integer
        Dim entriesread As Integer
        Dim sname As IntPtr
        Dim pName As IntPtr
        Dim i As Integer
        Dim iName As SERVER_INFO_101
        Dim ServerTypeSearch As Integer = -1 'all
        Dim Level As Integer = 101
        Dim EntriesRemaining As Integer
        Dim lOSType As Integer
        Dim OSType As Integer = 0

        Dim objConnection As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnOpenRS As Boolean = False

        Try

            ' NetServerEnum expects an unmanaged string; StringToHGlobalAuto makes a Unicode copy
            ' on Windows, which is released right after the call.
            Dim pDomain As IntPtr = Marshal.StringToHGlobalAuto(DomainName)
            ' SV_TYPE_SERVER (2) limits the list to hosts that announce the server bit; -1 again
            ' occupies the preferred-length slot.
            res = NetServerEnum(Nothing, Level, pName, ServerTypeSearch, entriesread, EntriesRemaining, SV_TYPE_SERVER, pDomain, IntPtr.Zero)
            Marshal.FreeHGlobal(pDomain)
            Select Case res
                Case 0, ERROR_MORE_DATA
                    Try
                        sname = pName

                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            blnConnection = OpenConnection(objConnection, StrDataBasePath)
                            If blnConnection Then
                                blnOpenRS = OpenRecordSet(objRS, "Select * from tblServers where 1=2", objConnection)
                            End If
                        ElseIf ADConnectionManager.BackEndDatabase = clsConnectionPooling.SQL Then
                            blnConnection = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
                            If blnConnection Then
                                blnOpenRS = OpenRecordsetEx(objConnection, objRS, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where 1=2")
                            End If
                        End If


                        For i = 0 To entriesread - 1
                            iName = Marshal.PtrToStructure(sname, GetType(SERVER_INFO_101))

                            ' &H800 is MACHINETYPE.UnixOrXenix; hosts reporting that bit are
                            ' skipped and get no row.
                            If (iName.sv101_Type And &H800) = 0 Then

                                ' GetOSType returns text, and the assignment converts it back to
                                ' Integer, e.g. "256" becomes 256; an unmatched version gives 0.
                                lOSType = GetOSType(iName.sv101_version_major, iName.sv101_version_minor, iName.sv101_Type)

                                If Not (((OSType And &H0) <> 0 AndAlso OSType <> 0) And lOSType) Then

                                    If blnConnection Then
                                        If blnOpenRS Then

                                            objRS.AddNew()
                                            objRS("DomainName") = DomainName
                                            objRS("Host Name") = iName.sv101_name
                                            ' A host with the primary or backup controller bit is
                                            ' labeled "DC" before any version test, so a domain
                                            ' controller is never labeled Server or Member.
                                            If (iName.sv101_Type And SV_TYPE_DOMAIN_CTRL) Then
                                                objRS("Server Type") = "DC"
                                            ElseIf (iName.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) Then
                                                objRS("Server Type") = "DC"
                                            Else

                                                If ((iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2008_SERVER_R2)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_NT_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2000_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2003_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_SERVER_2012)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2008_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_SERVER_2012_R2))) Then
                                                    objRS("Server Type") = "Server"
                                                Else
                                                    objRS("Server Type") = "Member"
                                                End If

                                            End If
                                            objRS.Update()
                                        End If

                                    End If

                                End If

                            End If

                            ' Advances by SERVER_INFO_101's marshaled size: 24 bytes in a 32-bit
                            ' process, 40 in a 64-bit one, where both pointers are aligned to 8
                            ' bytes.
                            sname = New IntPtr(sname.ToInt64() + Marshal.SizeOf(iName))
                        Next

                    Catch ex As Exception
                        lLast_Error = Err.Number
                        WriteToLog(Err.Number, Err.Description, pc, "GetComputersInDomain 2P1")
                    End Try
                Case Else
                    lLast_Error = res
                    WriteToLog(Err.Number, Err.Description, pc, "GetComputersInDomain 2P2")
            End Select

        Catch ex As Exception
            lLast_Error = Err.Number
            WriteToLog(Err.Number, Err.Description, pc, "GetComputersInDomain 2P")
        Finally
            ' The Finally closes the recordset and connection on every path, including when they
            ' were never opened; any backend other than Access goes through the Ex helpers.
            If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If

            If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If


            If pName <> IntPtr.Zero Then
                NetApiBufferFree(pName) ' The NetServerEnum function allocated memory for 
            End If
        End Try
        Dim intFlag As Integer
        ' Turns the recorded error into 1 for success and 0 for failure; the error code itself is
        ' not returned, only logged where it arose.
        If lLast_Error = 0 Then
            intFlag = 1
        Else
            intFlag = 0
        End If

        Return intFlag
    End Function


    ''' <summary>
    ''' Same host scan as the two-argument overload, but the target table comes from strQuery and
    ''' each host is labeled only "DC" or "Member". Returns 1 when no error was recorded and 0
    ''' otherwise.
    ''' </summary>
    Public Shared Function GetComputersInDomain(ByVal DomainName As String, ByVal StrDataBasePath As String, ByVal strQuery As String) As Integer

        Dim res As Integer
        Dim lLast_Error As Integer
        Dim entriesread As Integer
        Dim sname As IntPtr
        Dim pName As IntPtr
        Dim i As Integer
        Dim iName As SERVER_INFO_101
        Dim ServerTypeSearch As Integer = -1 'all
        Dim Level As Integer = 101
        Dim EntriesRemaining As Integer
        Dim lOSType As Integer
        Dim OSType As Integer = 0

        Dim objConnection As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnOpenRS As Boolean = False

        Try

            Dim pDomain As IntPtr = Marshal.StringToHGlobalAuto(DomainName)
            res = NetServerEnum(Nothing, Level, pName, ServerTypeSearch, entriesread, EntriesRemaining, SV_TYPE_SERVER, pDomain, IntPtr.Zero)
            Marshal.FreeHGlobal(pDomain)
            Select Case res
                Case 0, ERROR_MORE_DATA
                    Try
                        sname = pName

                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            blnConnection = OpenConnection(objConnection, StrDataBasePath)
                            If blnConnection Then
                                ' strQuery must be a SELECT with no WHERE clause of its own: "
                                ' where 1=2" is appended for both backends, so the recordset opens
                                ' empty and only receives new rows. The SQL path uses GetSQLDBName
                                ' instead of StrDataBasePath.
                                blnOpenRS = OpenRecordSet(objRS, strQuery & " where 1=2", objConnection)
                            End If
                        ElseIf ADConnectionManager.BackEndDatabase = clsConnectionPooling.SQL Then
                            blnConnection = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
                            If blnConnection Then
                                blnOpenRS = OpenRecordsetEx(objConnection, objRS, strQuery & " where 1=2")
                            End If
                        End If

                        For i = 0 To entriesread - 1
                            iName = Marshal.PtrToStructure(sname, GetType(SERVER_INFO_101))

                            If (iName.sv101_Type And &H800) = 0 Then

                                lOSType = GetOSType(iName.sv101_version_major, iName.sv101_version_minor, iName.sv101_Type)

                                If Not (((OSType And &H0) <> 0 AndAlso OSType <> 0) And lOSType) Then

                                    If blnConnection Then
                                        If blnOpenRS Then

                                            objRS.AddNew()
                                            objRS("DomainName") = DomainName
                                            objRS("Host Name") = iName.sv101_name
                                            If (iName.sv101_Type And SV_TYPE_DOMAIN_CTRL) Then
                                                objRS("Server Type") = "DC"
                                            ElseIf (iName.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) Then
                                                objRS("Server Type") = "DC"
                                            Else

                                                ' This overload has no Server category: every host
                                                ' without a controller bit is written as "Member".
                                                objRS("Server Type") = "Member"

                                            End If
                                            objRS.Update()
                                        End If

                                    End If

                                End If

                            End If

                            sname = New IntPtr(sname.ToInt64() + Marshal.SizeOf(iName))
                        Next

                    Catch ex As Exception
                        lLast_Error = Err.Number
                        WriteToLog(Err.Number, Err.Description, pc, "GetComputersInDomain 3P1")
                    End Try
                Case Else
                    lLast_Error = res
                    WriteToLog(Err.Number, Err.Description, pc, "GetComputersInDomain 3P2")
            End Select

        Catch ex As Exception
            lLast_Error = Err.Number
            WriteToLog(Err.Number, Err.Description, pc, "GetComputersInDomain 3P")
        Finally
            If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If

            If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If


            If pName <> IntPtr.Zero Then
                NetApiBufferFree(pName) ' The NetServerEnum function allocated memory for 
            End If
        End Try
        Dim intFlag As Integer
        If lLast_Error = 0 Then
            intFlag = 1
        Else
            intFlag = 0
        End If

        Return intFlag
    End Function


    ''' <summary>
    ''' Same scan as the query overload, with three switches: DC admits primary and backup
    ''' controllers as "DC", Server admits hosts passing the server test as "Server", and Computer
    ''' admits the rest as "Member". A host whose category is switched off gets no row; returns 1 or
    ''' 0 like the other overloads.
    ''' </summary>
    Public Shared Function GetSelectedComputersInDomain(ByVal DomainName As String, ByVal StrDataBasePath As String, ByVal strQuery As String, ByVal DC As Boolean, ByVal Server As Boolean, ByVal Computer As Boolean) As Integer

        Dim res As Integer
        Dim lLast_Error As Integer
        Dim entriesread As Integer
        Dim sname As IntPtr
        Dim pName As IntPtr
        Dim i As Integer
        Dim iName As SERVER_INFO_101
        Dim ServerTypeSearch As Integer = -1 'all
        Dim Level As Integer = 101
        Dim EntriesRemaining As Integer
        Dim lOSType As Integer
        Dim OSType As Integer = 0

        Dim objConnection As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnOpenRS As Boolean = False

        Try

            Dim pDomain As IntPtr = Marshal.StringToHGlobalAuto(DomainName)
            res = NetServerEnum(Nothing, Level, pName, ServerTypeSearch, entriesread, EntriesRemaining, SV_TYPE_SERVER, pDomain, IntPtr.Zero)
            Marshal.FreeHGlobal(pDomain)
            Select Case res
                Case 0, ERROR_MORE_DATA
                    Try
                        sname = pName

                        If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                            blnConnection = OpenConnection(objConnection, StrDataBasePath)
                            If blnConnection Then
                                blnOpenRS = OpenRecordSet(objRS, strQuery & " where 1=2", objConnection)
                            End If
                        ElseIf ADConnectionManager.BackEndDatabase = clsConnectionPooling.SQL Then
                            blnConnection = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
                            If blnConnection Then
                                blnOpenRS = OpenRecordsetEx(objConnection, objRS, strQuery & " where 1=2")
                            End If
                        End If

                        For i = 0 To entriesread - 1
                            iName = Marshal.PtrToStructure(sname, GetType(SERVER_INFO_101))

                            If (iName.sv101_Type And &H800) = 0 Then

                                lOSType = GetOSType(iName.sv101_version_major, iName.sv101_version_minor, iName.sv101_Type)

                                If Not (((OSType And &H0) <> 0 AndAlso OSType <> 0) And lOSType) Then

                                    If blnConnection Then
                                        If blnOpenRS Then


                                            If (iName.sv101_Type And SV_TYPE_DOMAIN_CTRL) Then
                                                ' Controllers are matched by bit first; with DC
                                                ' False they get no row and are not reconsidered as
                                                ' servers or members.
                                                If DC = True Then

                                                    objRS.AddNew()
                                                    objRS("DomainName") = DomainName
                                                    objRS("Host Name") = iName.sv101_name
                                                    objRS("Server Type") = "DC"
                                                    objRS.Update()
                                                End If
                                            ElseIf (iName.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) Then
                                                If DC = True Then

                                                    objRS.AddNew()
                                                    objRS("DomainName") = DomainName
                                                    objRS("Host Name") = iName.sv101_name
                                                    objRS("Server Type") = "DC"
                                                    objRS.Update()
                                                End If

                                            Else

                                                If ((iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2008_SERVER_R2)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_NT_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2000_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2003_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_SERVER_2012)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_2008_SERVER)) Or (iName.sv101_Type And (lOSType = OS_TYPE_WINDOWS_SERVER_2012_R2))) Then


                                                    If Server = True Then

                                                        objRS.AddNew()
                                                        objRS("DomainName") = DomainName
                                                        objRS("Host Name") = iName.sv101_name
                                                        objRS("Server Type") = "Server"
                                                        objRS.Update()

                                                    End If


                                                Else 'Window 7,winXP,vista
                                                    If Computer = True Then

                                                        objRS.AddNew()
                                                        objRS("DomainName") = DomainName
                                                        objRS("Host Name") = iName.sv101_name
                                                        objRS("Server Type") = "Member"
                                                        objRS.Update()
                                                    End If
                                                End If


                                            End If
                                        End If

                                    End If

                                End If

                            End If

                            sname = New IntPtr(sname.ToInt64() + Marshal.SizeOf(iName))
                        Next

                    Catch ex As Exception
                        lLast_Error = Err.Number
                        WriteToLog(Err.Number, Err.Description, pc, "GetSelectedComputersInDomain 3P1")
                    End Try
                Case Else
                    lLast_Error = res
                    WriteToLog(Err.Number, Err.Description, pc, "GetSelectedComputersInDomain 3P2")
            End Select

        Catch ex As Exception
            lLast_Error = Err.Number
            WriteToLog(Err.Number, Err.Description, pc, "GetSelectedComputersInDomain 3P")
        Finally
            If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If

            If ADConnectionManager.BackEndDatabase = clsConnectionPooling.Access Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If


            If pName <> IntPtr.Zero Then
                NetApiBufferFree(pName) ' The NetServerEnum function allocated memory for 
            End If
        End Try
        Dim intFlag As Integer
        If lLast_Error = 0 Then
            intFlag = 1
        Else
            intFlag = 0
        End If

        Return intFlag
    End Function


    'perform query to get the list of eligible servers  maxlen is -1 greatest data len
    Public Shared Function GetComputersCollectionsInDomain(ByVal DomainName As String, ByRef ComputerItems As List(Of String), ByVal lngOSType As Integer) As Integer

        ' Adds host names of DomainName to ComputerItems without repeats. lngOSType 0 takes every
        ' host except those with the UnixOrXenix bit; otherwise it is a mask of OS_TYPE bits, and
        ' a host is kept when its GetOSType value shares a bit with the mask. Returns True when no
        ' error was recorded.
        Dim res As Integer
        Dim lLast_Error As Integer = 0
        Dim entriesread As Integer
        Dim sname As IntPtr
        Dim pName As IntPtr
        Dim i As Integer
        Dim iName As SERVER_INFO_101
        Dim ServerTypeSearch As Integer = -1 'all
        Dim Level As Integer = 101
        Dim EntriesRemaining As Integer
        Dim lOSType As Integer = 0
        Dim OSType As Integer = 0
        Dim blnReturn As Boolean
        Try
            ' A Nothing list is replaced by a new one, and since the parameter is ByRef the caller
            ' receives that list.
            If IsNothing(ComputerItems) Then
                ComputerItems = New List(Of String)
            End If
            OSType = lngOSType
            Dim pDomain As IntPtr = Marshal.StringToHGlobalAuto(DomainName)
            res = NetServerEnum(Nothing, Level, pName, ServerTypeSearch, entriesread, EntriesRemaining, SV_TYPE_SERVER, pDomain, IntPtr.Zero)
            Marshal.FreeHGlobal(pDomain)
            Select Case res
                Case 0, ERROR_MORE_DATA
                    Try
                        sname = pName
                        For i = 0 To entriesread - 1
                            iName = Marshal.PtrToStructure(sname, GetType(SERVER_INFO_101))
                            If (iName.sv101_Type And &H800) = 0 Then
                                ' A zero mask skips GetOSType and admits every host that passed
                                ' the UnixOrXenix test.
                                If Not OSType = 0 Then
                                    lOSType = GetOSType(iName.sv101_version_major, iName.sv101_version_minor, iName.sv101_Type)
                                    ' Example: mask 768 (Windows 7 Or 2008 R2) and a version 6.1
                                    ' host with only the server bit gives 256; 768 And 256 is 256,
                                    ' non-zero, so the name is added. A host GetOSType cannot
                                    ' place gives 0 and is dropped.
                                    If OSType And lOSType Then
                                        If Not ComputerItems.Contains(iName.sv101_name) Then
                                            ComputerItems.Add(iName.sv101_name)
                                        End If
                                    End If
                                Else
                                    If Not ComputerItems.Contains(iName.sv101_name) Then
                                        ComputerItems.Add(iName.sv101_name)
                                    End If
                                End If
                            End If
                            sname = New IntPtr(sname.ToInt64() + Marshal.SizeOf(iName))
                        Next
                    Catch ex As Exception
                        lLast_Error = Err.Number
                        WriteToLog(Err.Number, Err.Description, pc, "GetComputersCollectionsInDomain1")
                    End Try
                Case Else
                    lLast_Error = res
                    WriteToLog(Err.Number, Err.Description, pc, "GetComputersCollectionsInDomain2")
            End Select

        Catch ex As Exception
            lLast_Error = Err.Number
            WriteToLog(Err.Number, Err.Description, pc, "GetComputersCollectionsInDomain")
        Finally
            If pName <> IntPtr.Zero Then
                NetApiBufferFree(pName) ' The NetServerEnum function allocated memory for 
            End If
        End Try

        If lLast_Error = 0 Then
            blnReturn = True
        Else
            blnReturn = False
        End If

        Return blnReturn

    End Function


    ''' <summary>
    ''' True only when NetServerGetInfo level 101 succeeds and the type has the primary (8) or
    ''' backup (&amp;H10) controller bit; any failure, including an unreachable host, yields False
    ''' and is logged only if an exception was thrown.
    ''' </summary>
    Public Shared Function CheckIsDC(ByVal hostName As String) As Boolean

        Dim bufptr As IntPtr
        Dim result As Integer = 0
        Dim si101 As New SERVER_INFO_101
        Dim IsDC As Boolean = False
        Try
            bufptr = New IntPtr
            result = NetServerGetInfo(hostName, 101, bufptr)
            If result = 0 Then
                si101 = New SERVER_INFO_101
                si101 = CType(Marshal.PtrToStructure(bufptr, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                ' Or evaluates both bit tests; either bit marks the host as a controller.
                If (si101.sv101_Type And SV_TYPE_DOMAIN_CTRL) <> 0 Or (si101.sv101_Type And SV_TYPE_DOMAIN_BAKCTRL) <> 0 Then
                    IsDC = True
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "CheckIsDC")

        Finally
            ' New IntPtr is zero, so a call that never filled bufptr frees nothing.
            If Not bufptr = IntPtr.Zero Then
                NetApiBufferFree(bufptr)
            End If
        End Try

        Return IsDC
    End Function

#Region "datetime"

    ''' <summary>
    ''' Turns an IADsLargeInteger, the form in which 64-bit attributes such as lastLogon arrive,
    ''' into a local DateTime. Nothing and a zero value both return refFileTime1601, which
    ''' GetUpdatedLastLogonValue recognises by its year.
    ''' </summary>
    Public Shared Function ConvertComObjectToDate(ByVal input As Object) As Date
        Dim ByteOut(7) As Byte
        Dim iads As ActiveDs.IADsLargeInteger
        Dim refFileTime1601 As New Date(1601, 1, 1)
        Try

            If IsNothing(input) Then

                ConvertComObjectToDate = refFileTime1601
            Else
                iads = CType(input, ActiveDs.IADsLargeInteger)
                ' LowPart goes to bytes 0 to 3 and HighPart to bytes 4 to 7, so the Int64 read
                ' back is HighPart × 2^32 plus LowPart taken as unsigned; HighPart 1 and LowPart 0
                ' give 4294967296 ticks of 100 ns, about 429.5 seconds after the reference.
                BitConverter.GetBytes(iads.LowPart).CopyTo(ByteOut, 0)
                BitConverter.GetBytes(iads.HighPart).CopyTo(ByteOut, 4)
                ' Zero is mapped directly so the result stays exactly refFileTime1601;
                ' FromFileTime(0) converted to a local time west of UTC would fall in the year
                ' 1600 and slip past the year test in GetUpdatedLastLogonValue.
                If BitConverter.ToInt64(ByteOut, 0) = 0 Then
                    ConvertComObjectToDate = refFileTime1601
                Else
                    ConvertComObjectToDate = DateTime.FromFileTime(BitConverter.ToInt64(ByteOut, 0))
                End If

            End If


        Catch ex As Exception
            ' On an exception, e.g. an input that is not an IADsLargeInteger, the function result
            ' was never assigned, so it returns Date's default value instead of refFileTime1601.
            WriteToLog(Err.Number, Err.Description, pc, "ConvertComObjectToDate")
        Finally
            ByteOut = Nothing
            iads = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps a major and minor version plus the server-type bits to one OS_TYPE value, returned as
    ''' text. For 5.0 and 6.0 to 6.3 the ServerNT bit (&amp;H8000) or either controller bit selects
    ''' the server edition, otherwise the server bit (2) selects the client. Example: 6.1 with type
    ''' &amp;H1003 has none of &amp;H8000, 8 or &amp;H10 but has 2, so "256".
    ''' </summary>
    Public Shared Function GetOSType(ByVal majorversion As Integer, ByVal minorversion As Integer, ByVal ostype As Integer) As String
        Dim OSTypeMatch As Integer = 0

        Try

            ' Any major version other than 5 or 6, or a minor version not listed, leaves
            ' OSTypeMatch at 0 and returns "0".
            Select Case majorversion
                Case 5
                    Select Case minorversion
                        Case 0

                            Dim intServerNT As Integer = ostype And &H8000
                            Dim intDomainCtrl As Integer = ostype And SV_TYPE_DOMAIN_CTRL
                            Dim intBackupCtrl As Integer = ostype And SV_TYPE_DOMAIN_BAKCTRL
                            Dim intServer As Integer = ostype And SV_TYPE_SERVER

                            If intServerNT > 0 Or intDomainCtrl > 0 Or intBackupCtrl > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_2000_SERVER
                            Else
                                If intServer > 0 Then

                                    OSTypeMatch = OS_TYPE_WINDOWS_2000_PROFESSIONAL

                                End If

                            End If
                        ' Version 5.1 yields only the client value; a 5.1 host without the server
                        ' bit stays at 0.
                        Case 1
                            Dim intServer As Integer = ostype And SV_TYPE_SERVER
                            If intServer > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_XP_PROFESSIONAL
                            End If
                        ' Version 5.2 yields only the server value, and only with the ServerNT or
                        ' a controller bit; other 5.2 hosts stay at 0.
                        Case 2
                            Dim intServerNT As Integer = ostype And &H8000
                            Dim intDomainCtrl As Integer = ostype And SV_TYPE_DOMAIN_CTRL
                            Dim intBackupCtrl As Integer = ostype And SV_TYPE_DOMAIN_BAKCTRL

                            If intServerNT > 0 Or intDomainCtrl > 0 Or intBackupCtrl > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_2003_SERVER
                            End If
                    End Select

                Case 6
                    Select Case minorversion
                        Case 0
                            Dim intServerNT As Integer = ostype And &H8000
                            Dim intDomainCtrl As Integer = ostype And SV_TYPE_DOMAIN_CTRL
                            Dim intBackupCtrl As Integer = ostype And SV_TYPE_DOMAIN_BAKCTRL
                            Dim intServer As Integer = ostype And SV_TYPE_SERVER
                            If intServerNT > 0 Or intDomainCtrl > 0 Or intBackupCtrl > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_2008_SERVER
                            Else

                                If intServer > 0 Then
                                    OSTypeMatch = OS_TYPE_WINDOWS_VISTA

                                End If

                            End If
                        Case 1
                            Dim intServerNT As Integer = ostype And &H8000
                            Dim intDomainCtrl As Integer = ostype And SV_TYPE_DOMAIN_CTRL
                            Dim intBackupCtrl As Integer = ostype And SV_TYPE_DOMAIN_BAKCTRL
                            Dim intServer As Integer = ostype And SV_TYPE_SERVER
                            If intServerNT > 0 Or intDomainCtrl > 0 Or intBackupCtrl > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_2008_SERVER_R2
                            Else

                                If intServer > 0 Then
                                    OSTypeMatch = OS_TYPE_WINDOWS_7

                                End If

                            End If


                        Case 2


                            Dim intServerNT As Integer = ostype And &H8000
                            Dim intDomainCtrl As Integer = ostype And SV_TYPE_DOMAIN_CTRL
                            Dim intBackupCtrl As Integer = ostype And SV_TYPE_DOMAIN_BAKCTRL
                            Dim intServer As Integer = ostype And SV_TYPE_SERVER
                            If intServerNT > 0 Or intDomainCtrl > 0 Or intBackupCtrl > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_SERVER_2012

                            Else

                                If intServer > 0 Then
                                    OSTypeMatch = OS_TYPE_WINDOWS_8

                                End If

                            End If


                        Case 3


                            Dim intServerNT As Integer = ostype And &H8000
                            Dim intDomainCtrl As Integer = ostype And SV_TYPE_DOMAIN_CTRL
                            Dim intBackupCtrl As Integer = ostype And SV_TYPE_DOMAIN_BAKCTRL
                            Dim intServer As Integer = ostype And SV_TYPE_SERVER
                            If intServerNT > 0 Or intDomainCtrl > 0 Or intBackupCtrl > 0 Then
                                OSTypeMatch = OS_TYPE_WINDOWS_SERVER_2012_R2

                            Else

                                ' The client branch of 6.3 reports OS_TYPE_WINDOWS_8, the same
                                ' value as the 6.2 client branch.
                                If intServer > 0 Then
                                    OSTypeMatch = OS_TYPE_WINDOWS_8

                                End If

                            End If

                    End Select


            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "GetOSType")
        End Try
        ' Returned as text; the callers assign it to an Integer or And it with one, relying on
        ' implicit conversion back to a number.
        Return CStr(OSTypeMatch)
    End Function


    ''' <summary>
    ''' Resolves strComputerName through DNS, pings its first address, then asks the computer for
    ''' its NetBIOS domain name through GetNetBiosDomainName. A blank name returns False at once.
    ''' There is no Try here, so a name DNS cannot resolve, or an empty address list, raises to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetComputerDomainName(ByVal strComputerName As String, ByVal blnEstablishSession As Boolean, ByVal strUserName As String, ByVal strPassword As String, ByRef strNetBiosDomainName As String, ByRef varErrorInfo As Object) As Boolean
        Dim lblnIsSuccessful As Boolean
        Dim objIPHostEntry As System.Net.IPHostEntry = Nothing
        Dim strIPAddress As String = Nothing
        Dim strNetBIOSComputerName As String = Nothing

        lblnIsSuccessful = False

        'try resolving the computer name to IP
        If Not String.IsNullOrWhiteSpace(strComputerName) Then

            objIPHostEntry = System.Net.Dns.GetHostEntry(strComputerName)
            If Not (IsNothing(objIPHostEntry)) Then
                ' The ping's result is not tested, so the name lookup below runs whether or not
                ' the host answered.
                PingIPAddress(objIPHostEntry.AddressList(0).ToString())
                lblnIsSuccessful = GetNetBiosDomainName(strComputerName, strUserName, strPassword, strNetBiosDomainName, blnEstablishSession, varErrorInfo)
            End If
        End If

        Return lblnIsSuccessful
    End Function

    ''' <summary>
    ''' Returns True and fills NetBiosDomainName and, when supplied, netBiosComputerName from level
    ''' 100. On access denied with blnEstablishSession it connects through EstablishSessionEX and
    ''' asks again. On failure varErrorInfo becomes a two-element array with the Win32 or Err code
    ''' at 0 and its message at 1; after any success RemoveSession cancels the IPC$ connection.
    ''' </summary>
    Public Shared Function GetNetBiosDomainName(ByVal ServerName As String, ByRef UserName As String, ByRef Password As String, ByRef NetBiosDomainName As String, ByVal blnEstablishSession As Boolean, ByRef varErrorInfo As Object, Optional ByRef netBiosComputerName As String = Nothing) As Boolean

        Dim lblnIsSuccessful As Boolean = False
        Dim strErrorMessage As String = String.Empty
        Dim wkstaInfo As WKSTA_INFO_100
        Dim lErrorCode As Integer
        Dim rtn As Integer
        Dim NameptrComputer As IntPtr

        Try
            NameptrComputer = IntPtr.Zero
            rtn = NetWkstaGetInfo(ServerName, 100, NameptrComputer)

            If rtn = 5 Then
                If blnEstablishSession Then
                    ' The session's lErrorCode is not consulted; the repeated NetWkstaGetInfo
                    ' decides success.
                    EstablishSessionEX(ServerName, UserName, Password, lErrorCode)
                    rtn = NetWkstaGetInfo(ServerName, 100, NameptrComputer)
                End If
            End If

            If rtn <> 0 Then
                Dim oErrorInfo As New System.ComponentModel.Win32Exception(rtn)
                strErrorMessage = oErrorInfo.Message
                ' New Object(1) {} creates two slots, indices 0 and 1, the layout callers of this
                ' function read.
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = rtn
                varErrorInfo(1) = strErrorMessage
                WriteToLog(Err.Number, "Error occurred while binding to the computer: " & ServerName & "-" & oErrorInfo.Message, pc, "GetNetBiosName")
                oErrorInfo = Nothing
                lblnIsSuccessful = False
            ElseIf rtn = 0 Then
                wkstaInfo = Marshal.PtrToStructure(NameptrComputer, GetType(WKSTA_INFO_100))
                NetBiosDomainName = wkstaInfo.wki100_langroup
                netBiosComputerName = wkstaInfo.wki100_computername
                lblnIsSuccessful = True
            End If

            wkstaInfo = Nothing
            '------------------------------------------------------------------
            ' If we established a NULL session to the remote computer, then
            '  let's close it.
            '------------------------------------------------------------------

            If rtn = 0 Then
                ' Runs after every success, whether or not a session was opened by this call.
                RemoveSession(ServerName, lErrorCode)
            End If

            If NameptrComputer <> IntPtr.Zero Then
                NetApiBufferFree(NameptrComputer)
                NameptrComputer = IntPtr.Zero
            End If

        Catch ex As Exception
            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = Err.Number
            varErrorInfo(1) = Err.Description
            WriteToLog(Err.Number, Err.Description, pc, "GetNetBiosDomainName")
            lblnIsSuccessful = False
        End Try

        Return lblnIsSuccessful
    End Function

    ''' <summary>
    ''' Sends one ICMP echo with the 11-byte ASCII payload "Data Buffer", a 120 ms timeout and
    ''' DontFragment set, and returns True only for an IPStatus.Success reply. Exceptions are logged
    ''' and give False; the Ping object is disposed on every path.
    ''' </summary>
    Public Shared Function PingIPAddress(ByVal strIpAddress As String) As Boolean
        Dim ping As New System.Net.NetworkInformation.Ping
        Dim options As New System.Net.NetworkInformation.PingOptions()
        Dim reply As System.Net.NetworkInformation.PingReply
        Dim lblnIsSuccessful As Boolean = False
        Dim buffer() As Byte = System.Text.Encoding.ASCII.GetBytes("Data Buffer")

        Try
            options.DontFragment = True
            ' Send blocks for at most 120 ms; a timeout or any other status leaves the result
            ' False.
            reply = ping.Send(strIpAddress, 120, buffer, options)
            If (reply.Status = System.Net.NetworkInformation.IPStatus.Success) Then
                lblnIsSuccessful = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "PingIPAddress")
        Finally
            ping.Dispose()

        End Try
        Return lblnIsSuccessful
    End Function

    ''' <summary>
    ''' Pings strIPaddress, then runs GetNetBiosDomainName against it with empty user name and
    ''' password, filling both NetBIOS names. Returns that call's result; VarerrInfo is filled by it
    ''' on failure, or here if something throws.
    ''' </summary>
    Public Function LookupIPAddress(ByVal strIPaddress As String, ByVal blnEstablishSession As Boolean, ByRef strNetbiosDomainName As String, ByRef strNETBIOSComputerName As String, ByRef VarerrInfo As Object) As Boolean
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strErrorMessage As String = String.Empty
        Dim lblnLoopUntilIsSuccessful As Boolean = False

        Try

            'ping IP address
            PingIPAddress(strIPaddress)

            'try to get domain information
            If GetNetBiosDomainName(strIPaddress, strUserName, strPassword, strNetbiosDomainName, blnEstablishSession, VarerrInfo, strNETBIOSComputerName) Then
                lblnLoopUntilIsSuccessful = True
            Else
                lblnLoopUntilIsSuccessful = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "LookupIPAddress")
            VarerrInfo = New Object(1) {}
            VarerrInfo(0) = Err.Number
            VarerrInfo(1) = Err.Description
        End Try

        Return lblnLoopUntilIsSuccessful
    End Function

    ''' <summary>
    ''' Finds the PDC role owner of strDomainName through System.DirectoryServices.ActiveDirectory.
    ''' strDCFullname receives the role owner's Name, while the return value is the name attribute
    ''' of its directory entry. Any failure is logged and yields an empty string; the domain and
    ''' controller objects are disposed in Finally.
    ''' </summary>
    Public Shared Function GetPDCName(ByVal strDomainName As String, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing, Optional ByRef strDCFullname As String = Nothing) As String
        Dim strPDCName As String = String.Empty
        Dim context As System.DirectoryServices.ActiveDirectory.DirectoryContext = Nothing
        Dim objADDomain As System.DirectoryServices.ActiveDirectory.Domain = Nothing
        Dim dcInfo As System.DirectoryServices.ActiveDirectory.DomainController = Nothing

        Try
            ' And evaluates both tests; the credentialed context is used only when both user name
            ' and password are non-blank, otherwise the context runs under the current identity.
            If (Not String.IsNullOrWhiteSpace(strUserName)) And (Not String.IsNullOrWhiteSpace(strPassword)) Then
                context = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, strDomainName, strUserName, strPassword)
            Else
                context = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, strDomainName)
            End If

            objADDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(context)
            dcInfo = objADDomain.PdcRoleOwner
            ' PdcRoleOwner is read a second time here for the full name, while the return value
            ' comes from dcInfo's directory entry.
            strDCFullname = objADDomain.PdcRoleOwner.Name
            strPDCName = dcInfo.GetDirectoryEntry().Properties("name").Value
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "GetPDCName")
        Finally
            If Not objADDomain Is Nothing Then
                objADDomain.Dispose()
                objADDomain = Nothing
            End If

            If Not dcInfo Is Nothing Then
                dcInfo.Dispose()
                dcInfo = Nothing
            End If
        End Try

        Return strPDCName
    End Function

    ''' <summary>
    ''' Lists every controller of the domain: all their name attributes go to actualDCList, and only
    ''' those BindDC reaches with the same credentials are returned. After an exception both lists
    ''' hold the controllers processed so far.
    ''' </summary>
    Public Shared Function GetDomainDCNames(ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByRef actualDCList As List(Of String) = Nothing) As List(Of String)
        Dim lstAvailableDCs As New List(Of String)
        Dim lstDirectoryDC As New List(Of String)
        Dim strDCName As String = String.Empty
        Dim dcCollection As System.DirectoryServices.ActiveDirectory.DomainControllerCollection = Nothing
        Dim context As System.DirectoryServices.ActiveDirectory.DirectoryContext = Nothing
        Try
            If (Not String.IsNullOrWhiteSpace(strUserName)) And (Not String.IsNullOrWhiteSpace(strPassword)) Then
                context = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, strDomainName, strUserName, strPassword)
            Else
                context = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, strDomainName)
            End If
            dcCollection = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(context).DomainControllers
            For Each dcController As System.DirectoryServices.ActiveDirectory.DomainController In dcCollection
                strDCName = dcController.GetDirectoryEntry().Properties("name").Value
                lstDirectoryDC.Add(strDCName)
                ' A controller that fails to bind is still recorded in actualDCList, so the two
                ' lists differ exactly by the unreachable controllers.
                If BindDC(strDCName, strUserName, strPassword) Then
                    lstAvailableDCs.Add(strDCName)
                End If
                strDCName = String.Empty
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "GetDomainDCNames")
        End Try

        ' Assigned after the Try, so the caller receives the partial list even when enumeration
        ' failed midway.
        actualDCList = lstDirectoryDC
        Return lstAvailableDCs
    End Function

    ''' <summary>
    ''' Treats a PrincipalContext built without an exception as a reachable controller and disposes
    ''' it immediately. Credentials are used only when both are non-blank, the same rule as
    ''' GetPDCName; any failure is logged and returns False.
    ''' </summary>
    Public Shared Function BindDC(ByVal dcName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean
        Dim isBoundToDC As Boolean = False
        Dim principalContext As System.DirectoryServices.AccountManagement.PrincipalContext = Nothing

        Try
            If String.IsNullOrWhiteSpace(strUserName) Or String.IsNullOrWhiteSpace(strPassword) Then
                principalContext = New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Domain, dcName)
            Else
                principalContext = New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Domain, dcName, strUserName, strPassword)
            End If
            isBoundToDC = True

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "BindDC")
            isBoundToDC = False
        Finally
            If principalContext IsNot Nothing Then principalContext.Dispose()
        End Try
        Return isBoundToDC
    End Function

    ''' <summary>
    ''' lastLogon is kept separately by each controller and not replicated, so this asks every
    ''' controller in dcsList for the principal by Guid and returns the latest value. Values whose
    ''' year is 1601 are dropped; if none remain, refFileTime1601 is returned. A Nothing dcsList
    ''' throws before any Try is reached.
    ''' </summary>
    Public Shared Function GetUpdatedLastLogonValue(ByVal dcsList As List(Of String), ByVal principalObj As System.DirectoryServices.AccountManagement.AuthenticablePrincipal, ByVal userName As String, ByVal password As String) As DateTime
        Dim principalContext As System.DirectoryServices.AccountManagement.PrincipalContext = Nothing
        Dim lastLogonValues As New List(Of DateTime)
        Dim dcPrincipalObj As System.DirectoryServices.AccountManagement.AuthenticablePrincipal = Nothing
        Dim lastLogonObj As Object = Nothing
        Dim refFileTime1601 As New DateTime(1601, 1, 1)

        For Each dcName As String In dcsList
            Try
                If String.IsNullOrWhiteSpace(userName) Or String.IsNullOrWhiteSpace(password) Then
                    principalContext = New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Domain, dcName)
                Else
                    principalContext = New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Domain, dcName, userName, password)
                End If

                ' Searching by Guid finds the same object on every controller; if a controller
                ' does not find it, the next line throws, which the Catch logs before moving on to
                ' the next controller.
                dcPrincipalObj = System.DirectoryServices.AccountManagement.Principal.FindByIdentity(principalContext, System.DirectoryServices.AccountManagement.IdentityType.Guid, principalObj.Guid.ToString())
                lastLogonObj = CType(dcPrincipalObj.GetUnderlyingObject, DirectoryServices.DirectoryEntry).Properties("lastLogon").Value
                Dim lastLogonDateVal As DateTime = ConvertComObjectToDate(lastLogonObj)
                ' Example: controllers returning refFileTime1601, a time T1 and a later T2 add
                ' only T1 and T2, and Max below then picks T2.
                If lastLogonDateVal.Year <> 1601 Then
                    lastLogonValues.Add(lastLogonDateVal)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, pc, "GetUpdatedLastLogonValue")
            Finally
                If principalContext IsNot Nothing Then principalContext.Dispose()
                principalContext = Nothing
            End Try
        Next

        ' With every controller failing or reporting the reference date the list is empty and
        ' refFileTime1601 is returned.
        If lastLogonValues.Count > 0 Then
            GetUpdatedLastLogonValue = lastLogonValues.Max()
        Else
            GetUpdatedLastLogonValue = refFileTime1601
        End If

    End Function

#End Region

#Region "SID to Account Name"

    ''' <summary>
    ''' Looks up a SID's account on ServerName and returns "DOMAIN\name", or just the name when the
    ''' domain part is empty. On a failed lookup strAccountName becomes the SID's string form and
    ''' False is returned; on an exception strAccountName is left as it was and False is returned.
    ''' </summary>
    Public Shared Function ConvertSIDToAccountName(ByVal SID As System.Security.Principal.SecurityIdentifier, ByVal ServerName As String, ByRef strAccountName As String) As Boolean


        Dim cbName As Int64
        Dim bSuccess As Boolean
        ' Sid_Bytes(100) gives 101 bytes, more than the 68 a binary SID can take; GetBinaryForm
        ' writes from offset 0 and the bytes after the SID stay zero.
        Dim Sid_Bytes(100) As Byte

        ' Initializes name and domain name strings.
        Dim strName As String = ""
        Dim strDomainName As String = ""

        Try
            bSuccess = False 'Set Failure Flag - 
            ' SID into a Byte array
            SID.GetBinaryForm(Sid_Bytes, 0)
            ' This first call passes empty strings with length 0; its result is replaced by the
            ' second call, which alone decides success.
            bSuccess = LookupAccountSid(ServerName, _
                 Sid_Bytes, _
                 strName, _
                 Len(strName), _
                 strDomainName, _
                 Len(strDomainName), _
                 cbName)

            ' StrDup makes 255-character buffers for the API to write into, and Len passes 255 as
            ' the capacity of each.
            strName = StrDup(255, " ")
            strDomainName = StrDup(255, " ")
            ' The second call gets the account name and domain.
            bSuccess = LookupAccountSid(ServerName, _
                 Sid_Bytes, _
                 strName, _
                 Len(strName), _
                 strDomainName, _
                 Len(strDomainName), _
                 cbName)

            If bSuccess Then
                ' The API writes a null-terminated name into the space-filled buffer; InStr finds
                ' the terminator and Left keeps what precedes it, so "abc", a null and 251 spaces
                ' become "abc". With no null present, Left receives -1 and throws, and the Catch
                ' returns False.
                strDomainName = Left(strDomainName, CType(InStr(strDomainName, vbNullChar, CompareMethod.Binary), Integer) - 1)
                strName = Left(strName, CType(InStr(strName, vbNullChar, CompareMethod.Binary), Integer) - 1)

                ' Local accounts can come back with an empty domain, in which case no backslash is
                ' added.
                If Not String.IsNullOrEmpty(strDomainName) Then
                    strAccountName = strDomainName & "\" & strName
                Else
                    strAccountName = strName
                End If

                Return True

            Else
                ' SID.Value is the "S-1-..." text form, so the caller still gets a printable
                ' identifier when the name cannot be found.
                strAccountName = SID.Value
                Return False

            End If


        Catch ex As Exception
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Same two-call lookup as ConvertSIDToAccountName but returns only the account name, without
    ''' the domain. The Boolean API result is stored in an Integer, True as -1, so If iResult tests
    ''' for non-zero.
    ''' </summary>
    Public Shared Function ConvertSIDToAccountNameEX(ByVal SID As System.Security.Principal.SecurityIdentifier, ByVal ServerName As String, ByRef strAccountName As String) As Boolean

        Dim iResult As Integer
        Dim cbName As Short
        Dim Sid_Bytes(100) As Byte
        Dim strName As String = ""
        Dim strDomainName As String = ""

        Try
            SID.GetBinaryForm(Sid_Bytes, 0)
            iResult = LookupAccountSid(ServerName, _
                 Sid_Bytes, _
                 strName, _
                 Len(strName), _
                 strDomainName, _
                 Len(strDomainName), _
                 cbName)
            strName = StrDup(255, " ")

            strDomainName = StrDup(255, " ")
            iResult = LookupAccountSid(ServerName, _
                 Sid_Bytes, _
                 strName, _
                 Len(strName), _
                 strDomainName, _
                 Len(strDomainName), _
                 cbName)
            If iResult Then
                strDomainName = Left(strDomainName, CType(InStr(strDomainName, vbNullChar, CompareMethod.Binary), Integer) - 1)
                strName = Left(strName, CType(InStr(strName, vbNullChar, CompareMethod.Binary), Integer) - 1)
                ' The trimmed domain is computed but not included, so accounts from different
                ' domains with the same name give the same text.
                strAccountName = strName
                Return True

            Else
                strAccountName = SID.Value
                Return False

            End If


        Catch ex As Exception
            Return False

        End Try

    End Function
#End Region

#Region "Local users and groups"
    ''' <summary>
    ''' Writes one row per plain disk share of ServerName (Host Name, Shares Name, Shares Path)
    ''' through DatabaseInfo opened on DatabaseName with Query. A session is opened only when both
    ''' credentials are non-empty, but RemoveSession runs in Finally on every path. Level 502 is
    ''' requested; a non-zero result or zero entries writes nothing.
    ''' </summary>
    Public Shared Sub GetSharesInComputer(ByVal DatabaseName As String, ByVal Query As String, ByVal ServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal WindowHandle As Long)

        Dim lErrorCode As Integer
        Dim level As Integer = 502
        ' Share types for NetShareEnum by byref of SHARE_INFO_1 type
        '  STYPE_DISKTREE    SHARE_INFO_1

        '  STYPE_PRINTQ      SHARE_INFO_2
        Dim nim As IntPtr = IntPtr.Zero

        Dim objDatabaseInfo As New DatabaseInfo
        Dim lResult As Integer
        Dim totalentries As Integer
        Dim count As Integer

        Try
            ' AndAlso: with either credential empty no session is opened and NetShareEnum runs
            ' with whatever access the process already has.
            If Not (String.IsNullOrEmpty(strUserName)) AndAlso Not (String.IsNullOrEmpty(strPassword)) Then
                Utilities.EstablishSession(ServerName, strUserName, strPassword, lErrorCode, WindowHandle)

            End If


            'Get list of shares info_502 (includes network path) remotely
            lResult = NetShareEnum(ServerName, level, nim, -1, count, totalentries, 0)
            'no errors and shares are found
            If 0 = lResult AndAlso count > 0 Then
                ' Rows are added only when OpenDB returns True; the record type and stride below
                ' are fixed by level, which is always 502 here.
                If objDatabaseInfo.OpenDB(DatabaseName, Query) Then
                    'set type of byref for share_info level 2 or 502
                    Dim bType As Type = IIf(2 = level, GetType(Utilities.SHARE_INFO_2), GetType(Utilities.SHARE_INFO_502))
                    'Set Type for info array of type byref bType
                    Dim sizeE As Integer = System.Runtime.InteropServices.Marshal.SizeOf(bType)
                    'loop through all items and fill byref array
                    Dim n As Integer = 0  'counter
                    ' Records are SHARE_INFO_502, 40 bytes each in a 32-bit process and 72 in a
                    ' 64-bit one, so entry n starts at nim + n × sizeE.
                    Dim offE As Long = nim.ToInt64 'pointer to current type in NetShareEnum array
                    Do While n < count
                        'Get current location in memory for byref
                        Dim pType As New IntPtr(offE)
                        ' Convert the pointer into a usable structure.
                        'Current ptr location stored in info array
                        Dim Info As Utilities.SHARE_INFO_502
                        'Get current site pointer from memory
                        Info = CType(Marshal.PtrToStructure(pType, GetType(Utilities.SHARE_INFO_502)), Utilities.SHARE_INFO_502)

                        Dim lngType As Integer = 0
                        ' Only shares whose type equals 0 (STYPE_DISKTREE) are stored; IPC$ (3)
                        ' and administrative disk shares, which carry the STYPE_SPECIAL bit, fail
                        ' the comparison.
                        If lngType = Info.shi502_type Then


                            objDatabaseInfo.AddNewData()


                            objDatabaseInfo.SetData("Host Name", "\\" & ServerName)
                            objDatabaseInfo.SetData("Shares Name", Info.shi502_netname)
                            ' The path is built as a UNC path from server and share name, e.g.
                            ' \\HOSTA\Data, instead of being read from shi502_path.
                            objDatabaseInfo.SetData("Shares Path", "\\" & ServerName & "\" & Info.shi502_netname)

                            objDatabaseInfo.UpDateData()


                        End If
                        'Increment n
                        n += 1
                        'Increment pointer ref based on pSize
                        offE += sizeE
                    Loop
                End If
                ' CloseDB runs whenever shares were found, including when OpenDB returned False.
                objDatabaseInfo.CloseDB()
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, pc, "GetSharesInComputer")
            ' Closing here as well covers a failure after OpenDB; it also runs when the failure
            ' came before the database was opened.
            objDatabaseInfo.CloseDB()

        Finally

            'make sure
            If IntPtr.Zero <> nim Then NetApiBufferFree(nim)
            ' Runs even when no session was opened above, so an existing connection to
            ' \\server\IPC$ is cancelled as well.
            RemoveSession(ServerName, lErrorCode)
        End Try


    End Sub


#End Region

End Class
