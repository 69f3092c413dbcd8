' Wraps Windows account APIs: it declares Netapi32 and advapi32 entry points along with the
' records and flag values they fill, and builds three helpers on them. TranslateAccountSid turns a
' SecurityIdentifier into a "domain\name" string by calling LookupAccountSid twice, first to learn
' the buffer sizes and then to fill them. It hands the returned SID use to GetSidUsage for a text
' label. AccountGetFullName reads a level-1 user record with NetUserGetInfo, copies one field out
' and frees the native buffer. Failures inside these helpers are logged with WriteToLog or shown
' in a message box rather than rethrown, apart from the argument checks.
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Partial Public Class UserInfo

  #Region " Constants "

  ''' <summary>
  ''' Passed as the module argument to WriteToLog, so log entries from the catch blocks below name
  ''' this class.
  ''' </summary>
  Public Const MODULE_NAME As String = "UserInfo"

  'Account Types
  Public Const USER_PRIV_GUEST As UInteger = 0
  ''' <summary>
  ''' These are values for the priv field of the user records below; USER_PRIV_MASK (3) covers the
  ''' bits of all three.
  ''' </summary>
  Public Const USER_PRIV_USER As UInteger = 1
  Public Const USER_PRIV_ADMIN As UInteger = 2

  'Account specific flags
  Public Const UF_DONT_EXPIRE_PASSWD As UInteger = &H10000
  ''' <summary>
  ''' Written in decimal: 131072 equals &amp;H20000, the bit between UF_DONT_EXPIRE_PASSWD
  ''' (&amp;H10000) and UF_SMARTCARD_REQUIRED (&amp;H40000).
  ''' </summary>
  Public Const UF_MNS_LOGON_ACCOUNT As UInteger = 131072
  Public Const UF_SMARTCARD_REQUIRED As UInteger = &H40000
  Public Const UF_TRUSTED_FOR_DELEGATION As UInteger = &H80000
  Public Const UF_NOT_DELEGATED As UInteger = &H100000
  Public Const UF_USE_DES_KEY_ONLY As UInteger = &H200000
  Public Const UF_DONT_REQUIRE_PREAUTH As UInteger = &H400000
  Public Const UF_PASSWORD_EXPIRED As UInteger = &H800000
  Public Const UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION As UInteger = &H1000000
  Public Const UF_NO_AUTH_DATA_REQUIRED As UInteger = &H2000000
  Public Const UF_PARTIAL_SECRETS_ACCOUNT As UInteger = &H4000000
  Public Const UF_USE_AES_KEYS As UInteger = &H8000000

  ''' <summary>
  ''' Account-type bits mixed in the same flags word as the option bits; for example, &amp;H202
  ''' reads as UF_NORMAL_ACCOUNT (&amp;H200) plus UF_ACCOUNTDISABLE (&amp;H2), each tested with And.
  ''' </summary>
  Public Const UF_TEMP_DUPLICATE_ACCOUNT As UInteger = &H100
  Public Const UF_NORMAL_ACCOUNT As UInteger = &H200
  Public Const UF_INTERDOMAIN_TRUST_ACCOUNT As UInteger = &H800
  Public Const UF_WORKSTATION_TRUST_ACCOUNT As UInteger = &H1000
  Public Const UF_SERVER_TRUST_ACCOUNT As UInteger = &H2000
  Public Const USER_PRIV_MASK As UInteger = 3
  Public Const UF_SCRIPT As UInteger = &H1
  Public Const UF_ACCOUNTDISABLE As UInteger = &H2
  Public Const UF_HOMEDIR_REQUIRED As UInteger = &H8
  Public Const UF_LOCKOUT As UInteger = &H10
  Public Const UF_PASSWD_NOTREQD As UInteger = &H20
  Public Const UF_PASSWD_CANT_CHANGE As UInteger = &H40

  ' Account type as returned by LookupAccountSid
  Private Const ACCOUNT_TYPE_USER As Long = &H1 ' indicates a user account

  'Unknown account
  Public Const UNKNOWN_ACCOUNT As String = "Unknown Account"

  #End Region

  #Region " Structures "

    ''' <summary>
    ''' Field order and types mirror the native record that DsGetDcName returns through a pointer,
    ''' so Marshal.PtrToStructure can read it; reordering the fields would misread every later
    ''' member.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure DOMAIN_CONTROLLER_INFO
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerAddress As String
        ''' <summary>
        ''' U4 keeps these enum fields at four bytes to match the native DWORD members.
        ''' </summary>
        <MarshalAs(UnmanagedType.U4)> Public DomainControllerAddressType As DC_ADDRESS_TYPE
        Public DomainGuid As Guid
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DnsForestName As String
        <MarshalAs(UnmanagedType.U4)> Public Flags As DSGETDCNAME_FLAGS
        <MarshalAs(UnmanagedType.LPWStr)> Public DcSiteName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public ClientSiteName As String
    End Structure

  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure LOCALGROUP_USERS_INFO_1
    <MarshalAs(UnmanagedType.LPWStr)> Public Name As String
    <MarshalAs(UnmanagedType.LPWStr)> Public Comment As String
  End Structure

  ' GROUP_INFO_0 Structure
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure GROUP_INFO_0
    <MarshalAs(UnmanagedType.LPWStr)> Public grpi0_name As String
  End Structure

    'NET_API_STATUS NET_API_FUNCTION NetGroupEnum(
    '  IN  LPCWSTR   servername,
    '  IN     DWORD     level,
    '  OUT    LPBYTE    *bufptr,
    '  IN     DWORD     prefmaxlen,
    '  OUT    LPDWORD   entriesread,
    '  OUT    LPDWORD   totalentries,
    '  IN OUT PDWORD_PTR resume_handle OPTIONAL  );

    <DllImport("Netapi32.dll", EntryPoint:="NetGroupEnum")>
    Public Shared Function NetGroupEnum(
 <MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String,
 ByVal level As Integer,
 <Out> ByRef bufptr As IntPtr,
 ByVal prefmaxlen As Integer,
 <Out> ByRef entriesread As UInt32,
 <Out> ByRef totalentries As UInt32,
 ByRef resume_handle As Integer) As Integer

    End Function
    ' GROUP_INFO_1 Structure
    <StructLayout(LayoutKind.Sequential)>
  Public Structure GROUP_INFO_1
    <MarshalAs(UnmanagedType.LPWStr)> Public grpi1_name As String
    <MarshalAs(UnmanagedType.LPWStr)> Public grpi1_comment As String
  End Structure

    ''' <summary>
    ''' On success bufptr points to entriesread records of the requested level, allocated by the
    ''' library and released with NetApiBufferFree; resume_handle starts at 0 and carries the
    ''' position between repeated calls.
    ''' </summary>
    <DllImport("Netapi32.dll", EntryPoint:="NetLocalGroupEnum")>
    Public Shared Function NetLocalGroupEnum(
    <MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String,
    ByVal level As Integer,
    <Out> ByRef bufptr As IntPtr,
    ByVal prefmaxlen As Integer,
    <Out> ByRef entriesread As Integer,
    <Out> ByRef totalentries As Integer,
    ByRef resume_handle As Integer) As Integer

    End Function

  ''' <summary>
  ''' VBByRefStr passes the names as writable string buffers by reference, and SetLastError lets
  ''' Marshal.GetLastWin32Error be read after the call.
  ''' </summary>
  <DllImport("Netapi32.dll", EntryPoint:="NetUserGetLocalGroups", CharSet:=CharSet.Auto, SetLastError:=True)>
  Public Shared Function NetUserGetLocalGroups(
 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ServerName As String,
 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef UserName As String,
 ByVal Level As Integer,
 ByVal Flags As Integer,
 ByRef BufPtr As IntPtr,
 ByVal PrefMaxLen As Integer,
 ByRef EntriesRead As Integer,
 ByRef TotalEntries As Integer) As Integer

  End Function

  ''' <summary>
  ''' filter selects which account kinds are listed, prefmaxlen bounds how much the call may
  ''' allocate, and totalentries reports how many entries exist in all.
  ''' </summary>
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode,
ExactSpelling:=False, SetLastError:=True,
CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function NetUserEnum(
 <MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String,
 ByVal level As Integer,
 ByVal filter As Integer,
 ByRef bufptr As IntPtr,
 ByVal prefmaxlen As Integer,
 ByRef entriesread As Integer,
 ByRef totalentries As Integer,
 ByRef resume_handle As Integer) As Integer

  End Function


  ''' <summary>
  ''' Three pointer-sized fields read as raw IntPtr values; the name pointer refers into the native
  ''' buffer, so the string must be read with Marshal before that buffer is freed.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure LOCALGROUP_MEMBERS_INFO_1
    Public lgrmi2_sid As IntPtr
    Public lgrmi2_sidusage As IntPtr
    Public lgrmi2_domainandname As IntPtr

  End Structure

  ''' <summary>
  ''' Dim inside a structure declares a Public field; with CharSet.Unicode the String marshals as a
  ''' pointer to a wide string.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure LOCALGROUP_MEMBERS_INFO_3
    Dim strname As String
  End Structure

    ''' <summary>
    ''' resume_handle goes by value as a pointer, so IntPtr.Zero asks for one pass with no resume
    ''' state.
    ''' </summary>
    <DllImport("Netapi32.dll", EntryPoint:="NetLocalGroupGetMembers", CharSet:=CharSet.Unicode)>
    Public Shared Function NetLocalGroupGetMembers(
    <MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String,
    <MarshalAs(UnmanagedType.LPWStr)> ByVal localgroupname As String,
    ByVal level As Integer,
    <Out> ByRef bufptr As IntPtr,
    ByVal prefmaxlen As Integer,
    <Out> ByRef entriesread As Integer,
    <Out> ByRef totalentries As Integer,
    ByVal resume_handle As IntPtr) As Integer

    End Function

    #End Region

  #Region " Enums "

  ''' <summary>
  ''' Values start at 1 and count up, so SidTypeComputer is 9, matching _SID_NAME_USE member for
  ''' member; GetSidUsage selects on this enum.
  ''' </summary>
  Public Enum SID_USE
    SidTypeUser = 1
    SidTypeGroup
    SidTypeDomain
    SidTypeAlias
    SidTypeWellKnownGroup
    SidTypeDeletedAccount
    SidTypeInvalid
    SidTypeUnknown
    SidTypeComputer
  End Enum

    Public Enum _SID_NAME_USE As Integer
        SidTypeUser = 1
        SidTypeGroup = 2
        SidTypeDomain = 3
        SidTypeAlias = 4
        SidTypeWellKnownGroup = 5
        SidTypeDeletedAccount = 6
        SidTypeInvalid = 7
        SidTypeUnknown = 8
        SidTypeComputer = 9
    End Enum

#End Region

    <StructLayout(LayoutKind.Sequential)> Public Structure USER_INFO_0

        <MarshalAs(UnmanagedType.LPWStr)>
    Public sUsername As String

    End Structure

  ''' <summary>
  ''' Level-1 layout that AccountGetFullName reads with PtrToStructure; the field order must match
  ''' the native record.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)> Public Structure USER_INFO_1

    <MarshalAs(UnmanagedType.LPWStr)>
    Public sUsername As String

    <MarshalAs(UnmanagedType.LPWStr)>
    Public sPassword As String

    Public uiPasswordAge As UInteger

    Public uiPriv As UInteger

    <MarshalAs(UnmanagedType.LPWStr)>
    Public sHome_Dir As String

    <MarshalAs(UnmanagedType.LPWStr)>
    Public sComment As String

    Public uiFlags As UInteger

    <MarshalAs(UnmanagedType.LPWStr)>
    Public sScript_Path As String
  End Structure

  ''' <summary>
  ''' Level-3 layout; usri3_logon_hours stays a raw pointer into the native buffer, so it is only
  ''' valid until NetApiBufferFree runs.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)>
  Public Structure USER_INFO_3
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_name As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_password As String
    Public usri3_password_age As UInteger
    Public usri3_priv As UInteger
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_home_dir As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_comment As String
    Public usri3_flags As UInteger
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_script_path As String
    Public usri3_auth_flags As UInteger
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_full_name As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_usr_comment As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_parms As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_workstations As String
    Public usri3_last_logon As UInteger
    Public usri3_last_logoff As UInteger
    Public usri3_acct_expires As UInteger
    Public usri3_max_storage As UInteger
    Public usri3_units_per_week As UInteger
    Public usri3_logon_hours As IntPtr
    Public usri3_bad_pw_count As UInteger
    Public usri3_num_logons As UInteger
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_logon_server As String
    Public usri3_country_code As UInteger
    Public usri3_code_page As UInteger
    Public usri3_user_id As UInteger
    Public usri3_primary_group_id As UInteger
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_profile As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public usri3_home_dir_drive As String
    Public usri3_password_expired As UInteger
  End Structure


  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure LOCALGROUP_USERS_INFO_0
      <MarshalAs(UnmanagedType.LPWStr)>
      Public Name As String
  End Structure

  ''' <summary>
  ''' The UInteger base matches the U4 marshaling of DomainControllerAddressType.
  ''' </summary>
  Private Enum DC_ADDRESS_TYPE As UInteger
        DS_INET_ADDRESS = 1
        DS_NETBIOS_ADDRESS = 2
    End Enum

    Private Enum DSGETDCNAME_FLAGS
        DS_FLAGS_NONE = 0
        DS_FORCE_REDISCOVERY = &H1
        DS_DIRECTORY_SERVICE_REQUIRED = &H10
        DS_DIRECTORY_SERVICE_PREFERRED = &H20
        DS_GC_SERVER_REQUIRED = &H40
        DS_PDC_REQUIRED = &H80
        DS_BACKGROUND_ONLY = &H100
        DS_IP_REQUIRED = &H200
        DS_KDC_REQUIRED = &H400
        DS_TIMESERV_REQUIRED = &H800
        DS_WRITABLE_REQUIRED = &H1000
        DS_GOOD_TIMESERV_PREFERRED = &H2000
        DS_AVOID_SELF = &H4000
        DS_ONLY_LDAP_NEEDED = &H8000
        DS_IS_FLAT_NAME = &H10000
        DS_IS_DNS_NAME = &H20000
        DS_RETURN_DNS_NAME = &H40000000
        ''' <summary>
        ''' &amp;H80000000 is an Integer literal in VB, so this member is -2147483648; the bit
        ''' pattern is the high bit that the native DWORD expects.
        ''' </summary>
        DS_RETURN_FLAT_NAME = &H80000000
    End Enum

    #Region " API Declarations "

    ''' <summary>
    ''' Returns True only when the body runs without an exception; the catch path leaves the result
    ''' at its default False and username at the empty string set first.
    ''' </summary>
    Public Function TranslateAccountSid(
    ByVal sid As SecurityIdentifier,
    systemname As String,
    ByRef username As String,
    ByRef [Type] As String) As Boolean

        ' Receives the SID use from the second LookupAccountSid call, which GetSidUsage later maps
        ' to text.
        Dim cchName As Int64 = 0
        ' This array holds 101 bytes, more than the 68-byte maximum binary size of a SID, so
        ' GetBinaryForm at offset 0 fits.
        Dim Sidb(100) As Byte
        Dim iRet As Long = 0
        Dim _sNameDomain As String = ""
        Dim _sAccountName As String = String.Empty
        Dim _sDomainName As String = String.Empty
        ' Both counts start at 0, so the first LookupAccountSid call, made with empty buffers,
        ' cannot store the names and instead writes back the sizes it needs.
        Dim cbName As Int32 = 0
        Dim cbReferencedDomainName As Int32 = 0

        Try
            ' Cleared first so that a failure below leaves the ByRef output empty rather than
            ' holding the caller's old value.
            username = ""
            ' Get the size needed for the name buffers.
            sid.GetBinaryForm(Sidb, 0)
            ' Invoke the full account information version of the function.
            ' This returns the UserName, domain name and account SID.
            iRet = LookupAccountSid(systemname, Sidb, _sAccountName, cbName, _sDomainName, cbReferencedDomainName, cchName)

            ' Each string is padded with one extra space for the terminating null and becomes a
            ' buffer that the second call fills; on success the counts are rewritten to the
            ' characters actually stored.
            _sAccountName = StrDup(cbName + 1, " ")
            _sDomainName = StrDup(cbReferencedDomainName + 1, " ")
            iRet = LookupAccountSid(systemname, Sidb, _sAccountName, cbName, _sDomainName, cbReferencedDomainName, cchName)

            ' Substring drops the leftover padding; for example, domain "DOM" and account "svc"
            ' give "DOM\svc".
            _sNameDomain = _sDomainName.Substring(0, cbReferencedDomainName) + "\" + _sAccountName.Substring(0, cbName)

            ' An empty domain yields a leading backslash, as in "\svc"; Replace strips every
            ' backslash, leaving "svc".
            If _sNameDomain.StartsWith("\") Then
                _sNameDomain = Trim(_sNameDomain.Replace("\", ""))
            End If

            ' If both names came back empty, the string was "\", which the step above reduced to
            ' "", so it is reported as UNKNOWN_ACCOUNT.
            If String.IsNullOrEmpty(_sNameDomain) Then
                username = UNKNOWN_ACCOUNT
            Else
                username = _sNameDomain
            End If

            ' [Type] receives the label for the use value that the second lookup wrote into
            ' cchName.
            GetSidUsage(cchName, [Type])
            TranslateAccountSid = True


        Catch ex As Exception
            ' Handle the error.
            WriteToLog(Err.Number, Err.Description,
                    MODULE_NAME, "TranslateAccountSid")
            _sNameDomain = ""

        Finally
            _sAccountName = Nothing
            _sDomainName = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Maps a SID use value to a display label; any value without a matching case, including
    ''' SidTypeInvalid (7), 0 or anything above 9, yields the empty string.
    ''' </summary>
    Public Sub GetSidUsage(ByVal iType As Long, ByRef SidType As String)
        Try
            SidType = ""

            Select Case iType

                Case SID_USE.SidTypeUser
                    SidType = "User"

                Case SID_USE.SidTypeGroup
                    SidType = "Group"

                Case SID_USE.SidTypeDomain
                    SidType = "Domain Sid"

                Case SID_USE.SidTypeAlias
                    SidType = "Alias"

                Case SID_USE.SidTypeWellKnownGroup
                    SidType = "Well Known Sid"

                Case SID_USE.SidTypeDeletedAccount
                    SidType = "Deleted Account"

                Case SID_USE.SidTypeUnknown
                    SidType = "Unknown"

                Case SID_USE.SidTypeComputer
                    SidType = "Computer"

                Case Else
                    SidType = ""
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description,
                    MODULE_NAME, "GetSidUsage")
        End Try

    End Sub

    ''' <summary>
    ''' Unicode entry point, so names keep every character. The string buffers must already be
    ''' allocated to the sizes passed in cbAccount and cbDomainName.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" _
          (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, _
           ByRef cbAccount As Int32, ByVal DomainName As String, ByRef cbDomainName As Int32, ByRef use As Int32) As Boolean

    ''' <summary>
    ''' Sid is a caller-supplied buffer of cbSid bytes; as with LookupAccountSid, the required sizes
    ''' are written back when the buffers are too small.
    ''' </summary>
    Public Declare Auto Function LookupAccountName Lib "advapi32.dll" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Int32, ByVal lpReferenceDomainName As String, ByRef cchReferencedDomainName As Int32, ByRef peUse As Int32) As Boolean


  'DWORD DsGetDcName(
  '   LPCTSTR ComputerName,
  '  LPCTSTR DomainName,
  '    GUID* DomainGuid,
  '    LPCTSTR SiteName,
  '    ULONG Flags,
  '    PDOMAIN_CONTROLLER_INFO *DomainControllerInfo
  '  );
  <DllImport("Netapi32.dll", EntryPoint:="DsGetDcName", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function DsGetDcName(
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ComputerName As String,
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef DomainName As String,
    ByVal DomainGuid As Int32,
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef SiteName As String, ' LPWSTR
    ByVal Flags As DSGETDCNAME_FLAGS,
    ByRef DomainControllerInfo As IntPtr) As Integer

    End Function

    ''' <summary>
    ''' ptrSid receives a pointer to a string allocated by the API, not a managed string.
    ''' </summary>
    Public Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" Alias "ConvertSidToStringSid" (ByVal pSID As IntPtr,
    ByRef ptrSid As IntPtr) As Boolean

  ''' <summary>
  ''' Level selects the record layout placed at BufPtr, and ResumeHandle is passed as a pointer by
  ''' value.
  ''' </summary>
  <DllImport("Netapi32.dll", EntryPoint:="NetGroupGetUsers", CharSet:=CharSet.Auto, SetLastError:=True)>
  Private Shared Function NetGroupGetUsers(
  <MarshalAs(UnmanagedType.LPWStr)> ByVal ServerName As String,
  <MarshalAs(UnmanagedType.LPWStr)> ByVal GroupName As String,
  ByVal Level As Int32,
  ByRef BufPtr As IntPtr,
  ByVal PrefMaxLen As Int32,
  ByRef EntriesRead As Int32,
  ByRef TotalEntries As Int32,
  ByVal ResumeHandle As IntPtr) As Int32

  End Function

  ''' <summary>
  ''' Fills BufPtr with a record of the given level and returns 0 on success; AccountGetFullName
  ''' checks for that 0 before reading the buffer.
  ''' </summary>
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode,
SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function NetUserGetInfo(ByVal ServerName As String,
    ByVal UserName As String, ByVal level As Integer,
    ByRef BufPtr As IntPtr) As Integer

  End Function   ' NetUserGetInfo

  ''' <summary>
  ''' Releases buffers that the Net* calls allocate; anything read through PtrToStructure must be
  ''' copied out before this runs.
  ''' </summary>
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode,
             SetLastError:=True, ExactSpelling:=True)>
  Public Shared Function NetApiBufferFree(ByVal buffer As IntPtr) As Long

  End Function   ' NetApiBufferFree

  ''' <summary>
  ''' Returns a status as UInteger, 0 on success, with BufPtr receiving a level-specific record that
  ''' is freed with NetApiBufferFree.
  ''' </summary>
  <DllImport("netapi32.dll", CharSet:=CharSet.Unicode,
             SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
  Public Shared Function NetUserModalsGet(ByVal server As String, ByVal level As Integer,
                <Out> ByRef BufPtr As IntPtr) As UInteger

  End Function      ' NetUserModalsGet

  #End Region

  ''' <summary>
  ''' Returns True when NetUserGetInfo returns 0 and FullName has been set; otherwise FullName keeps
  ''' whatever the caller passed in.
  ''' </summary>
  Public Shared Function AccountGetFullName(
  ByVal MachineName As String,
  ByVal AccountName As String,
  ByRef FullName As String) As Boolean

    ' These checks run before the Try, so their exceptions reach the caller instead of the message
    ' box; a Nothing argument fails here at .Length with a NullReferenceException.
    If MachineName.Length = 0 Then
      Throw New ArgumentException("MachineName is Required")
    End If
    If AccountName.Length = 0 Then
      Throw New ArgumentException("AccountName is Required")
    End If

    Dim iRet As Integer
    Dim lpBuffer As IntPtr
    Dim objType As Object
    Dim objUserInfo As USER_INFO_1

    Try
      objUserInfo = New USER_INFO_1
      ' Level 1 requests a USER_INFO_1 record, matching the type passed to PtrToStructure below.
      iRet = NetUserGetInfo(MachineName, AccountName, 1, lpBuffer)

      If iRet = 0 Then

        ' PtrToStructure copies the native strings into managed ones, so the values survive the
        ' NetApiBufferFree call that follows.
        objType = System.Runtime.InteropServices.Marshal.PtrToStructure(lpBuffer, GetType(USER_INFO_1))
        objUserInfo = CType(objType, USER_INFO_1)
        ' The value assigned is the sUsername field, the first member of the level-1 record.
        FullName = objUserInfo.sUsername

      End If

      ' Runs on both the success and failure paths, after any copy out of the buffer is done.
      NetApiBufferFree(lpBuffer)

      lpBuffer = Nothing

      Return iRet = 0

    Catch ex As Exception
      ' Any exception is shown to the user and turned into False; unlike the other helpers,
      ' nothing is written to the log here.
      MsgBox("AccountGetFullName: " + ex.Message)
      Return False
    End Try
  End Function

End Class
