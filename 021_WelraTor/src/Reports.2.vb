' Supplies, for whichever report tab is selected, the option lists and captions for two criteria
' selectors and the column list used in that report's query. Every property takes
' _dataHandler.GStr_Tab, strips "Reports-" and picks a Select Case branch by the remaining report
' key. Each key with a criteria list also has a matching caption, for criteria1 and criteria2
' alike, so a new report key must be added to every relevant Select. Fields builds SQL column
' expressions; for some reports they differ between the Access back end and the other back end,
' and for the permission reports they differ by export mode and include flags. Option Strict Off
' lets the Object returned by Clone be assigned to a String() result without a cast.
Option Strict Off
Option Explicit On
Partial Public Class Reports

    ''' <summary>
    ''' Builds the first criteria list for the current report key. It holds the same kind of value
    ''' that GetCriteria1Caption labels for that key, for example the OS names under "OS Type:" for
    ''' Report3 to Report7.
    ''' </summary>
    Public ReadOnly Property GetCriteria1() As String()
        Get
            ' Stays Nothing unless a Case below matches, so an unlisted key leaves no array to
            ' return.
            Dim strCriteria() As String = Nothing

            ' Removes the tab prefix, so "Reports-Report3" becomes "Report3"; a value without the
            ' prefix is left as is. The match is an exact, case-sensitive string comparison.
            Select Case Replace(_dataHandler.GStr_Tab, "Reports-", "")
                Case "Report1"
                    ' ReDim takes the upper bound, not the count, so ReDim strCriteria(1) gives
                    ' two slots, indexes 0 and 1.
                    ReDim strCriteria(1)
                    strCriteria(0) = "Trusted"
                    strCriteria(1) = "Trusting"

                Case "Report2"
                    ' These four entries are in the same order and number as the four column names
                    ' (OSType, ServerType, SPack, BNumber) that Fields passes to BuildColumnList
                    ' for Report2.
                    ReDim strCriteria(3)
                    strCriteria(0) = "OS type (ex: Windows Server 2008)"
                    strCriteria(1) = "Server type (e.g. Domain Controller, Member Server)"
                    strCriteria(2) = "Service Pack"
                    strCriteria(3) = "Build Number"
                Case "Report3"
                    ' Nine entries, indexes 0 to 8, covering both server and workstation systems.
                    ' Report4 and Report5 below list only the first six, the server systems.
                    ReDim strCriteria(8)
                    strCriteria(0) = "Windows Server 2019"
                    strCriteria(1) = "Windows Server 2016"
                    strCriteria(2) = "Windows Server 2012 R2"
                    strCriteria(3) = "Windows Server 2012"
                    strCriteria(4) = "Windows Server 2008 R2"
                    strCriteria(5) = "Windows Server 2008"
                    strCriteria(6) = "Windows 8"
                    strCriteria(7) = "Windows 8.1"
                    strCriteria(8) = "Windows 10"

                Case "Report4"
                    ' Six entries, indexes 0 to 5. Report4 pairs this OS list with the
                    ' domain-controller kinds in GetCriteria2.
                    ReDim strCriteria(5)
                    strCriteria(0) = "Windows Server 2019"
                    strCriteria(1) = "Windows Server 2016"
                    strCriteria(2) = "Windows Server 2012 R2"
                    strCriteria(3) = "Windows Server 2012"
                    strCriteria(4) = "Windows Server 2008 R2"
                    strCriteria(5) = "Windows Server 2008"
                Case "Report5"
                    ' Same six server systems as Report4. For this report, GetCriteria2 supplies
                    ' the application-server kinds.
                    ReDim strCriteria(5)
                    strCriteria(0) = "Windows Server 2019"
                    strCriteria(1) = "Windows Server 2016"
                    strCriteria(2) = "Windows Server 2012 R2"
                    strCriteria(3) = "Windows Server 2012"
                    strCriteria(4) = "Windows Server 2008 R2"
                    strCriteria(5) = "Windows Server 2008"

                Case "Report6"
                    ' Report6 and Report7 reuse the full nine-entry OS list of Report3. Their
                    ' second criteria are services and audit state.
                    ReDim strCriteria(8)
                    strCriteria(0) = "Windows Server 2019"
                    strCriteria(1) = "Windows Server 2016"
                    strCriteria(2) = "Windows Server 2012 R2"
                    strCriteria(3) = "Windows Server 2012"
                    strCriteria(4) = "Windows Server 2008 R2"
                    strCriteria(5) = "Windows Server 2008"
                    strCriteria(6) = "Windows 8"
                    strCriteria(7) = "Windows 8.1"
                    strCriteria(8) = "Windows 10"
                Case "Report7"
                    ReDim strCriteria(8)
                    strCriteria(0) = "Windows Server 2019"
                    strCriteria(1) = "Windows Server 2016"
                    strCriteria(2) = "Windows Server 2012 R2"
                    strCriteria(3) = "Windows Server 2012"
                    strCriteria(4) = "Windows Server 2008 R2"
                    strCriteria(5) = "Windows Server 2008"
                    strCriteria(6) = "Windows 8"
                    strCriteria(7) = "Windows 8.1"
                    strCriteria(8) = "Windows 10"
                Case "Report8"
                    ' Report8 offers user and group kinds together. Report9 and Report10 below
                    ' split them into users only and groups only.
                    ReDim strCriteria(3)
                    strCriteria(0) = "Built-in User"
                    strCriteria(1) = "Custom User"
                    strCriteria(2) = "Local Group"
                    strCriteria(3) = "Global Group"

                Case "Report9"
                    ReDim strCriteria(1)
                    strCriteria(0) = "Built-in User"
                    strCriteria(1) = "Custom User"
                Case "Report10"
                    ReDim strCriteria(1)
                    strCriteria(0) = "Local Group"
                    strCriteria(1) = "Global Group"

                Case "Report11"
                    ReDim strCriteria(1)
                    ' Report11, Report12 and Report13 share this two-entry user list. They differ
                    ' only in their criteria2 lists: account status, lockout and password
                    ' settings.
                    strCriteria(0) = "Built-in User"
                    strCriteria(1) = "Custom User"

                Case "Report12"
                    ReDim strCriteria(1)
                    strCriteria(0) = "Built-in User"
                    strCriteria(1) = "Custom User"

                Case "Report13"
                    ReDim strCriteria(1)
                    strCriteria(0) = "Built-in User"
                    strCriteria(1) = "Custom User"

                Case "Report15"
                    ReDim strCriteria(1)
                    ' Report15 lets the choice be user or group, and GetCriteria2 adds the logon
                    ' rights to filter on.
                    strCriteria(0) = "User"
                    strCriteria(1) = "Group"

                ' One branch serves two keys, so Report16 and Report17 always get the same two
                ' share kinds.
                Case "Report16", "Report17"
                    ReDim strCriteria(1)
                    strCriteria(0) = "Folder Share"
                    strCriteria(1) = "Admin Share"

                Case "Report18"
                    ReDim strCriteria(1)
                    ' Report18 has no criteria2 list or caption, so this is its only selector.
                    strCriteria(0) = "Administrators"
                    strCriteria(1) = "All Groups"

                Case "Report114"
                    ReDim strCriteria(1)
                    ' Same User/Group choice as Report15, paired in GetCriteria2 with a list of
                    ' seventeen named groups.
                    strCriteria(0) = "User"
                    strCriteria(1) = "Group"

            End Select
            ' Clone returns Object, and it reaches the String() result only through the implicit
            ' conversion allowed by Option Strict Off. The caller gets a separate array object
            ' from the local one.
            GetCriteria1 = strCriteria.Clone
        End Get
    End Property
    'This property will return members for criteria2
    Public ReadOnly Property GetCriteria2() As String()
        Get
            ' Nothing here is the value returned for any key that has no second criteria list.
            Dim strCriteria() As String = Nothing

            ' Uses the same key derivation as GetCriteria1. The keys handled here are exactly
            ' those that GetCriteria2Caption gives a caption to.
            Select Case Replace(_dataHandler.GStr_Tab, "Reports-", "")
                Case "Report4"
                    ReDim strCriteria(1)
                    ' Report4's second list; its caption is "Domain Controller type:".
                    strCriteria(0) = "Primary Domain Controller"
                    strCriteria(1) = "Backup Domain Controller"

                Case "Report5"
                    ' Three entries in the same order as the IIS, EXCH and SQLServer columns that
                    ' Fields passes to BuildColumnList for Report5.
                    ReDim strCriteria(2)
                    strCriteria(0) = "IIS Server"
                    strCriteria(1) = "Exchange Server"
                    strCriteria(2) = "SQL Server"

                Case "Report6"
                    ' Three entries in the same order as the TCPService, TelnetService and
                    ' FTPService columns that Fields passes to BuildColumnList for Report6.
                    ReDim strCriteria(2)
                    strCriteria(0) = "TCP/IP Services"
                    strCriteria(1) = "Telnet Services"
                    strCriteria(2) = "FTP Servcies"

                Case "Report7"
                    ReDim strCriteria(1)
                    ' Report7's audit state choice, shown under "Audit Setting:". Fields for this
                    ' report includes the AuditStatus column.
                    strCriteria(0) = "Enabled"
                    strCriteria(1) = "Disabled"

                Case "Report11"
                    ReDim strCriteria(1)
                    ' Report11's status choice, shown under "Account Status:". Fields for this
                    ' report includes the Status column.
                    strCriteria(0) = "Disabled"
                    strCriteria(1) = "Active"

                Case "Report12"
                    ReDim strCriteria(1)
                    ' Report12 also uses the "Account Status:" caption, but its values describe
                    ' lockout. Fields for this report uses the AccountStatus column.
                    strCriteria(0) = "Locked Out"
                    strCriteria(1) = "Not Locked Out"

                Case "Report13"
                    ReDim strCriteria(2)
                    ' Report13's three password flags. Fields for this report exposes them through
                    ' the PwdStatus column.
                    strCriteria(0) = "Password never expires"
                    strCriteria(1) = "User must change password at next logon"
                    strCriteria(2) = "User cannot change password"

                Case "Report114"
                    ' Upper bound 16 gives seventeen group names, indexes 0 to 16. Adding a name
                    ' means raising this bound by one as well.
                    ReDim strCriteria(16)
                    strCriteria(0) = "Administrators"
                    strCriteria(1) = "Account Operators"
                    strCriteria(2) = "Backup Operators"
                    strCriteria(3) = "Domain Admins"
                    strCriteria(4) = "Domain Computers"
                    strCriteria(5) = "Domain Controllers"
                    strCriteria(6) = "Domain Guests"
                    strCriteria(7) = "Domain Users"
                    strCriteria(8) = "Enterprise Admins"
                    strCriteria(9) = "Guests"
                    strCriteria(10) = "Power Users"
                    strCriteria(11) = "Pre-Windows 2000 Compatible Access"
                    strCriteria(12) = "Print Operators"
                    strCriteria(13) = "Replicator"
                    strCriteria(14) = "Schema Admins"
                    strCriteria(15) = "Server Operators"
                    strCriteria(16) = "Users"

                Case "Report15"
                    ReDim strCriteria(2)
                    ' Report15's three logon rights. Fields for this report includes the Privilege
                    ' column.
                    strCriteria(0) = "Log on locally"
                    strCriteria(1) = "Log on as a service"
                    strCriteria(2) = "Log on as a batch job"


            End Select
            ' The guard skips the assignment when no case matched, so the property then returns
            ' its default, Nothing, rather than calling Clone.
            If Not (IsNothing(strCriteria)) Then
                GetCriteria2 = strCriteria.Clone
            End If
        End Get
    End Property
    'This property will return caption for criteria1
    Public ReadOnly Property GetCriteria1Caption() As String

        Get
            ' Every key that has a GetCriteria1 list gets a caption here. Any other key falls to
            ' Case Else.
            Select Case Replace(_dataHandler.GStr_Tab, "Reports-", "")
                Case "Report1"
                    GetCriteria1Caption = "Trusted/Trusting Domains:"

                Case "Report2"
                    GetCriteria1Caption = "Properties:"
                Case "Report3"
                    ' Report3 to Report7 all carry OS lists in GetCriteria1, so they share the
                    ' same caption.
                    GetCriteria1Caption = "OS Type:"
                Case "Report4"
                    GetCriteria1Caption = "OS Type:"
                Case "Report5"
                    GetCriteria1Caption = "OS Type:"
                Case "Report6"
                    GetCriteria1Caption = "OS Type:"
                Case "Report7"
                    GetCriteria1Caption = "OS Type:"

                Case "Report8"
                    GetCriteria1Caption = "Account Type:"

                Case "Report9"
                    GetCriteria1Caption = "User Type:"

                Case "Report10"
                    GetCriteria1Caption = "Group Type:"

                Case "Report11"
                    GetCriteria1Caption = "User Type:"

                Case "Report12"
                    GetCriteria1Caption = "User Type:"

                Case "Report13"
                    GetCriteria1Caption = "User Type:"

                Case "Report114"
                    ' Report114 and Report15 both offer User/Group in GetCriteria1, hence the
                    ' shared "Account Type:" label.
                    GetCriteria1Caption = "Account Type:"

                Case "Report15"
                    GetCriteria1Caption = "Account Type:"

                ' Shares the two-key branch used in GetCriteria1, so the two reports keep the same
                ' caption.
                Case "Report16", "Report17"
                    GetCriteria1Caption = "Share Type:"

                Case "Report18"
                    GetCriteria1Caption = "Group options:"

                ' An unlisted key yields an empty caption instead of Nothing.
                Case Else
                    GetCriteria1Caption = ""
            End Select

        End Get
    End Property
    'This property will return caption for criteria2
    Public ReadOnly Property GetCriteria2Caption() As String


        Get
            ' Set before the Select, so any key with no GetCriteria2 list returns an empty
            ' caption, the same default GetCriteria1Caption gets from its Case Else.
            GetCriteria2Caption = ""
            Select Case Replace(_dataHandler.GStr_Tab, "Reports-", "")
                Case "Report4"
                    GetCriteria2Caption = "Domain Controller type:"

                Case "Report5"
                    GetCriteria2Caption = "Application Server Type:"

                Case "Report6"
                    GetCriteria2Caption = "Running Service:"

                Case "Report7"
                    GetCriteria2Caption = "Audit Setting:"

                Case "Report11"
                    GetCriteria2Caption = "Account Status:"

                Case "Report12"
                    GetCriteria2Caption = "Account Status:"

                Case "Report13"
                    GetCriteria2Caption = "Password Settings:"

                Case "Report114"
                    ' Labels the seventeen group names that GetCriteria2 returns for Report114.
                    GetCriteria2Caption = "Groups:"

                Case "Report15"
                    GetCriteria2Caption = "Rights:"

            End Select
        End Get
    End Property
    'This property will return fields for the report
    Public ReadOnly Property Fields() As String

        Get
            ' Returns the SELECT column text for the current report key. There is no Case Else, so
            ' a key not listed here leaves the property at its default, Nothing.
            Select Case Replace(_dataHandler.GStr_Tab, "Reports-", "")
                Case "Report1"
                    ' Report1 passes Nothing instead of a column array, so BuildColumnList
                    ' receives only the base column text.
                    Fields = BuildColumnList("DomainName, [DomainNames]", Nothing)

                Case "Report2"
                    ' Dim strArr(3) declares four elements, indexes 0 to 3. They are in the same
                    ' order as the four Report2 entries of GetCriteria1.
                    Dim strArr(3) As String
                    strArr(0) = "OSType"
                    strArr(1) = "ServerType"
                    strArr(2) = "SPack"
                    strArr(3) = "BNumber"
                    ' The base columns are qualified with tblOSDetails, while the array names are
                    ' passed bare for BuildColumnList to handle.
                    Fields = BuildColumnList("tblOSDetails.DomainName, tblOSDetails.[ServerName]", strArr)

                Case "Report3"
                    Fields = "DomainName, [ServerName], [OSType]"

                Case "Report4"
                    Fields = "DomainName, [ServerName], [ServerType], [OSType]"

                Case "Report5"
                    Dim strArr(2) As String
                    strArr(0) = "IIS"
                    strArr(1) = "EXCH"
                    strArr(2) = "SQLServer"
                    ' The base text is joined with ", [OSType]" before the call, so OSType always
                    ' appears after the qualified domain and server columns.
                    Fields = BuildColumnList("tblAppServers.DomainName, tblAppServers.[ServerName]" & ", [OSType]", strArr)

                Case "Report6"
                    Dim strArr(2) As String
                    strArr(0) = "TCPService"
                    strArr(1) = "TelnetService"
                    strArr(2) = "FTPService"
                    ' DomainName and ServerName are qualified with tblService, and OSType is left
                    ' unqualified.
                    Fields = BuildColumnList("tblService.[DomainName], tblService.[ServerName]" & ", [OSType]", strArr)
                Case "Report7"
                    ' Columns come from two tables, tblAudit and tblDomainMaster, so each one is
                    ' prefixed with its table name.
                    Fields = "tblAudit.DomainName, tblAudit.[ServerName], tblDomainMaster.[OSType], tblAudit.[AuditStatus]"
                Case "Report8"
                    ' Access-style iif: a DomainName of a single space shows the server name
                    ' alone; otherwise both are joined, so "CORP" and "SRV1" become "CORP\SRV1".
                    ' Each row shows USERNAME, or GROUPNAME when USERNAME is null.
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server]," & _
                            "iif(USERNAME is null, GROUPNAME,USERNAME) as [Account Name], [TYPE] as [Description]"


                Case "Report9"
                    ' Same Domain or Server expression as Report8, but the account column is
                    ' UserName only, matching the user-only choice in GetCriteria1.
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [UserName], [Type] as [Description]"

                Case "Report10"
                    ' Group-only counterpart of Report9; it takes GroupName and the same Type
                    ' alias.
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [GroupName], [Type] as [Description]"

                Case "Report11"
                    ' Reports 11 to 13 share the prefix of Report9 and add one status column each,
                    ' to match their criteria2 lists.
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [UserName], [Type] as [Description], [Status]"

                Case "Report12"
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [UserName], [Type] as [Description], [AccountStatus]"

                Case "Report13"
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [UserName], [Type] as [Description], [PwdStatus]"

                Case "Report114"
                    ' The group and user columns appear side by side, matching the Report114
                    ' criteria: account type plus a named group.
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [GroupName], [UserName], [Type]"

                Case "Report15"
                    ' Adds the Privilege column for the logon rights offered in GetCriteria2 for
                    ' Report15.
                    Fields = "iif(DomainName =' ', [ServerName]  , DomainName & '\' & [ServerName])as [Domain or Server], [UserName], [Type], [Privilege]"

                Case "Report16"
                    ' The column text depends on the back end: Access uses iif and & for joining,
                    ' while the other back end uses CASE WHEN and +.
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDatabase.Access Then
                        ' This Access form tests DomainName against an empty string, where the
                        ' reports above test against a single space. Only a value that matches the
                        ' chosen literal shows the server name alone.
                        Fields = "iif(DomainName ='', [Server Name] , DomainName & '\' & [Server Name])as [Domain or Server], [ShareName],[Path], [MaximumUses], [Comment]"
                    Else
                        ' The CASE is wrapped in a parenthesised Select and produces the same
                        ' "Domain\Server" value as the Access branch.
                        Fields = "(Select Case when (DomainName='') THEN [Server Name] else DomainName + '\'+ [Server Name] END )as [Domain or Server], [ShareName],[Path], [MaximumUses], [Comment]"
                    End If

                Case "Report17"
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDatabase.Access Then
                        ' Qualifies the share columns with tblShare, which keeps the domain and
                        ' server names tied to that table when other tables are in the query.
                        Fields = "iif(tblShare.DomainName =' ', tblShare.[Server Name] , tblShare.DomainName & '\' & tblShare.[Server Name])as" & _
                                " [Domain or Server], [ShareName],[Path], [UserName], [Security], [MaximumUses], [Comment]"
                    Else
                        ' Fully names the share table as [database].dbo.[tables name + table
                        ' timestamp + tblShare]. With "Db1", "P_" and "S1" from these calls, the
                        ' domain column becomes [Db1].dbo.[P_S1tblShare].DomainName. All four
                        ' references must build the same name.
                        Fields = " (Select Case when ([" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "].dbo." & _
                            "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].DomainName='') " & _
                            "THEN [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[Server Name] " & _
                            "else [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].DomainName + '\'+ [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[Server Name] END )" & _
                            "as [Domain or Server], [ShareName],[Path], [UserName], [Security], [MaximumUses], [Comment]"
                    End If

                Case "Report18"
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDatabase.Access Then
                        ' Report18 reads Host Name instead of Server Name and aliases the result
                        ' as Domain or Host. The other back end below produces the same alias.
                        Fields = "iif(DomainName ='', [Host Name] , DomainName & '\' & [Host Name]) as [Domain or Host], [Group Name], [Group SID], [Members], [Member SID], [Member Type], [Sub-group members]"
                    Else
                        Fields = "(Select Case when (DomainName='') THEN [Host Name] else DomainName + '\'+ [Host Name] END )as [Domain or Host], [Group Name], [Group SID], [Members], [Member SID], [Member Type], [Sub-group members]"
                    End If
                Case "Report222"
                    ' In the SQL export mode, the full column set including SID and Member of is
                    ' always used and both include flags are ignored.
                    If IsSQLExport = False Then
                        ' Both flags true adds SID and Member of. One flag adds only its own
                        ' column. Neither flag drops both, leaving nine columns.
                        If IncludeMembership = True And IncludeSID = True Then
                            Fields = "[User Name], [Folder Path], [Sub-Folders], [Owner],[SID],[Account Type],[Member of],[Access Type], [Inherited], [Security], [Apply To]"
                        ElseIf IncludeMembership = True Then
                            Fields = "[User Name], [Folder Path], [Sub-Folders], [Owner],[Account Type],[Member of],[Access Type], [Inherited], [Security], [Apply To]"
                        ElseIf IncludeSID = True Then
                            Fields = "[User Name], [Folder Path], [Sub-Folders], [Owner],[SID],[Account Type],[Access Type], [Inherited], [Security], [Apply To]"
                        Else
                            Fields = "[User Name], [Folder Path], [Sub-Folders], [Owner],[Account Type],[Access Type], [Inherited], [Security], [Apply To]"
                        End If
                    Else
                        ' Identical to the text used when both include flags are true.
                        Fields = "[User Name], [Folder Path], [Sub-Folders], [Owner],[SID],[Account Type],[Member of],[Access Type], [Inherited], [Security], [Apply To]"
                    End If
                Case "Report211"
                    ' Same columns and flag rules as Report222, but starting with Folder Path
                    ' instead of User Name.
                    If IsSQLExport = False Then
                        If IncludeMembership = True And IncludeSID = True Then
                            Fields = "[Folder Path], [Sub-Folders], [Owner], [User Name],[SID],[Account Type],[Member of],[Access Type],[Inherited], [Security], [Apply To]"
                        ElseIf IncludeMembership = True Then
                            Fields = "[Folder Path], [Sub-Folders], [Owner], [User Name],[Account Type],[Member of],[Access Type],[Inherited], [Security], [Apply To]"
                        ElseIf IncludeSID = True Then
                            Fields = "[Folder Path], [Sub-Folders], [Owner], [User Name],[SID],[Account Type],[Access Type],[Inherited], [Security], [Apply To]"
                        Else
                            Fields = "[Folder Path], [Sub-Folders], [Owner], [User Name],[Account Type],[Access Type],[Inherited], [Security], [Apply To]"
                        End If
                    Else
                        Fields = "[Folder Path], [Sub-Folders], [Owner], [User Name],[SID],[Account Type],[Member of],[Access Type],[Inherited], [Security], [Apply To]"
                    End If
                Case "Report223"
                    ' For these file-level reports, Member of comes after Access Type, whereas
                    ' Report222 and Report211 put it before. Keep each report's order when
                    ' editing.
                    If IsSQLExport = False Then
                        If IncludeMembership = True And IncludeSID = True Then
                            Fields = "[User Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [SID],[Account Type],[Access Type],[Member of], [Inherited],[Security], [Apply To]"
                        ElseIf IncludeMembership = True Then
                            Fields = "[User Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[Account Type],[Access Type],[Member of], [Inherited],[Security], [Apply To]"
                        ElseIf IncludeSID = True Then
                            Fields = "[User Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [SID],[Account Type],[Access Type], [Inherited],[Security], [Apply To]"
                        Else
                            Fields = "[User Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[Account Type],[Access Type], [Inherited],[Security], [Apply To]"
                        End If
                    Else
                        Fields = "[User Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [SID],[Account Type],[Access Type],[Member of], [Inherited],[Security], [Apply To]"
                    End If
                Case "Report212"
                    ' Same columns and flag rules as Report223, but starting with the path columns
                    ' instead of User Name.
                    If IsSQLExport = False Then
                        If IncludeMembership = True And IncludeSID = True Then
                            Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[User Name],[SID],[Account Type] ,[Access Type],[Member of],[Inherited], [Security], [Apply To]"
                        ElseIf IncludeMembership = True Then
                            Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[User Name],[Account Type] ,[Access Type],[Member of],[Inherited], [Security], [Apply To]"
                        ElseIf IncludeSID = True Then
                            Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[User Name],[SID],[Account Type] ,[Access Type],[Inherited], [Security], [Apply To]"
                        Else
                            Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[User Name],[Account Type] ,[Access Type],[Inherited], [Security], [Apply To]"
                        End If
                    Else
                        Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner],[User Name],[SID],[Account Type] ,[Access Type],[Member of],[Inherited], [Security], [Apply To]"
                    End If
                Case "Report213"
                    ' These effective-permission reports take fixed column lists with no back-end
                    ' or flag checks. Report214 and Report224, and likewise Report215 and
                    ' Report225, get identical text.
                    Fields = "[Folder Path], [Sub-Folders], [Owner], [User Name], [Security], [Inherited], [Apply To],[Type(Inherited & Explicit)]"
                Case "Report214"
                    Fields = "[Folder Path], [Sub-Folders], [Owner], [User/Group Name],[Type (Inherited & Explicit)],[Effective Permissions]"
                Case "Report224"
                    Fields = "[Folder Path], [Sub-Folders], [Owner], [User/Group Name],[Type (Inherited & Explicit)],[Effective Permissions]"
                Case "Report215"
                    Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [User/Group Name], [Type (Inherited & Explicit)],[Effective Permissions]"
                Case "Report225"
                    Fields = "[Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [User/Group Name], [Type (Inherited & Explicit)],[Effective Permissions]"
                Case "Report301"
                    ' Reports 301 to 305 leave the Domain or Server expression without an AS
                    ' alias, so the database engine names that column. They test DomainName
                    ' against a single space, using the Server Name column.
                    Fields = "iif(DomainName =' ', [Server Name] , DomainName & '\' & [Server Name]), [UserName]"
                Case "Report302"
                    Fields = "iif(DomainName =' ', [Server Name] , DomainName & '\' & [Server Name]), [PrinterName], [ShareName], [PortName], " & _
                             " [DriverName], [Comment]"
                Case "Report303"
                    Fields = "iif(DomainName =' ', [Server Name] , DomainName & '\' & [Server Name]), [Drive], [Capacity], [UsedSpace], [FreeSpace]"
                Case "Report304"
                    ' Uses & with implicit line continuation rather than " & _". The result is
                    ' still a single string: the task columns followed by the six scheduling
                    ' flags.
                    Fields = "iif(DomainName =' ', [Server Name] , DomainName & '\' & [Server Name]), [TaskName], [Application], [RunAs], [ScheduleDescription], [Status]," &
                             "[Delete If Not Scheduled Again],[Start If Idle] ,[Stop If Ceases To Idle],[Dont Start If On Batteries],[Stop If Going On Batteries]," &
                             "[Wake Computer To Run Task]"
                Case "Report305"
                    Fields = "iif(DomainName =' ', [Server Name] , DomainName & '\' & [Server Name]), [ApplicationName], [Version], [Path]," &
                             " [InstalledDate]"
                Case "Report318"
                    ' Same Domain or Server alias as Reports 8 to 15, followed by the account and
                    ' its Privilege.
                    Fields = "iif(DomainName =' ', [ServerName] , DomainName & '\' & [ServerName])as [Domain or Server], [AccountName], [Privilege]"
            End Select
        End Get

    End Property

End Class
