' Builds the share report and looks up group membership for the built-in reports.
' ProcessShareInfoInputs takes a list of computers, or of domains whose computers it enumerates
' through NetServerEnum or ADConnectionManager. It calls EnumerateSharesInCompuer once per
' computer; that method lists shares with NetShareEnum and writes one database row per share. When
' permissions are requested, each share then goes to GetSecurity, which writes one row per ACE of
' the share's DACL. The group helpers bind with the stored current-user credentials, read a
' group's primary group token and search for objects whose primarygroupid matches it. The shared
' g_blnCancel flag is checked inside the enumeration loops so a cancel stops work between items,
' and errors are logged rather than thrown.
#Region "Imports Directives"
Imports System.IO
Imports System.Runtime.InteropServices
Imports ARKWECommon
Imports System.Xml
Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.OleDb
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.Data.Common
Imports System.Threading.Thread
#End Region

Partial Public Class BuiltinReports

#Region "Variables declaration"

    ''' <summary>
    ''' Domain name handed to ADConnectionManager.EnumerateADComputersForDomain in the non-zero
    ''' enumeration-mode branch of ProcessShareInfoInputs.
    ''' </summary>
    Dim strADDomainName As String

    'Global variables

#End Region

#Region "Constants"
    '   Constants
    ' <summary>
    ' Text placed before the permissions in the Security column, as in "Deny - ...".
    ' </summary>
#End Region

#Region "Collect groups and getting there members"

    ''' <summary>
    ''' Binds to the group with mstrCurrentUserName and mstrCurrentUsersPassword and reads its token. Every exception is logged
    ''' here and none is rethrown to the caller.
    ''' </summary>
    Public Function GetGroupMembers(ByVal FormattedServerName As String, ByVal strGrouppath As String, ByVal GroupName As String, ByVal GroupDescription As String) As Boolean
        Dim ldapEntryGroup As DirectoryEntry = Nothing
        Dim lngGroupToken As Integer

        Try
            ' A DirectoryEntry constructor does not contact the server, so a bad path or bad
            ' credentials only surfaces when properties are first read, and the Catch below
            ' handles that.
            ldapEntryGroup = New DirectoryEntry(strGrouppath, mstrCurrentUserName, mstrCurrentUsersPassword)

            If Not ldapEntryGroup Is Nothing Then

                'Get the Primary Group Token
                GetGroupToken(ldapEntryGroup, lngGroupToken)
                ' lngGroupToken starts at 0 and stays 0 if GetGroupToken failed or found no value,
                ' which sends control to the Else branch.
                If (lngGroupToken = 517 Or lngGroupToken = 515 Or lngGroupToken = 516 Or lngGroupToken = 514 Or lngGroupToken = 513 Or lngGroupToken = 518) Then
                    'Get all the members of current group
                    For Each strMember As Object In ldapEntryGroup.Properties("member")
                    Next
                Else
                    For Each strPrimaryMember As Object In ldapEntryGroup.Properties("member")
                    Next
                End If
            End If


        Catch Ex As Exception
            ' The VB Err object is filled from the caught exception, so its number and description
            ' are what get logged, under the tag GetGroupMembers1.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupMembers1")
        Finally
            ldapEntryGroup = Nothing
        End Try
    End Function

#End Region

#Region " Function to get primary group token "

    ''' <summary>
    ''' Returns the token through the ByRef parameter. If the entry is Nothing, the attribute is
    ''' absent or conversion fails, the caller's value is left unchanged and any error is only
    ''' logged.
    ''' </summary>
    Public Sub GetGroupToken(ByVal BindedGroupEntry As DirectoryEntry, ByRef lngGroupToken As Integer)

        '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
        ' 
        ' Routine Parameters     :  BindedGroupEntry (Directory Entry for a Group)
        ' Routine Returns        :  lngGroupToken (Group Token)
        '
        ' Description            :  Get the Primary Group Token
        '
        '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&

        Dim strGroupToken As String

        Try
            If Not BindedGroupEntry Is Nothing Then
                ' primarygrouptoken is a constructed Active Directory attribute, so it must be
                ' requested explicitly through RefreshCache before Properties contains it.
                BindedGroupEntry.RefreshCache(New String() {"primarygrouptoken"})
                For Each strGroupToken In BindedGroupEntry.Properties("primarygrouptoken")
                    ' If more than one value came back, the last one wins. CInt throws on
                    ' non-numeric text, which lands in the Catch.
                    lngGroupToken = CInt(strGroupToken)
                Next
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupToken")
        End Try
    End Sub

#End Region

#Region "Function to enumerate the entire directory to get the users having primarygroupid of user groups"

    ''' <summary>
    ''' Finds every directory object whose primarygroupid equals the given token. In Active
    ''' Directory these are members of that group through their primary group, and they are not
    ''' listed in the group's member attribute. Each one found is stored as a row in the folder
    ''' security table, together with the share, path and permission values passed in.
    ''' </summary>
    Public Function EnumerateEntireDirectory(ByVal lngPrimaryGroupToken As Integer, ByVal MainGroupName As String, ByVal strServerName As String, _
                               ByVal ShareName As String, ByVal ShareFolderName As String, ByVal ShareFolderPath As String, ByVal Permissions As String, _
                               ByVal Inherited As String, ByVal ApplyTo As String, ByVal TraversalOrder As String) As Boolean

        '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
        ' 
        ' Routine Parameters     :  lngPrimaryGroupToken (Group Token)
        ' Routine Returns        :  None 
        '
        ' Description            :  Iterates the directory and gets the objects based on specified primarygroupid
        '
        '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&

        Dim strFilter As String
        Dim ldapPath As String = String.Empty
        Dim dseObj As DirectoryEntry = Nothing
        Dim srch As DirectorySearcher = Nothing
        Dim resultObj As SearchResult
        Dim results As SearchResultCollection = Nothing
        Dim strProperties() As String
        Dim blnCanceled As Boolean = False

        Try
            ' Example: a token of 1105 yields the filter
            ' "(&(primarygroupid=1105)(objectclass=*))".
            strFilter = String.Empty

            'Criteria to search for all objects
            strFilter = "(&(primarygroupid=" & lngPrimaryGroupToken & ")(objectclass=*))"

            'Respective property to be retrieved
            strProperties = {"name", "displayname"}

            ' An LDAP path with only a server name binds to that controller's default naming
            ' context, so the search covers that whole domain partition.
            ldapPath = "LDAP://" & AssignedDomainController
            ' When HasRights is false, the bind uses mstrCurrentUserName and mstrCurrentUsersPassword as credentials. Otherwise
            ' it uses the identity of the running process.
            If Not HasRights() Then
                dseObj = New DirectoryEntry(ldapPath, mstrCurrentUserName, mstrCurrentUsersPassword)
            Else
                dseObj = New DirectoryEntry(ldapPath)
            End If

            If Not dseObj Is Nothing Then

                'Add a FOLDER_RESULT node
                ShowStatus(mstrCurrentFolderPath, MainGroupName, String.Empty, True)

                'Initialize DirectorySearcher for finding users
                srch = New DirectorySearcher(dseObj, strFilter, strProperties)
                ' A SizeLimit of 0 leaves the server's default limit in force. Setting PageSize
                ' turns on paged searching, so matches beyond the server's per-query maximum still
                ' arrive across several pages.
                srch.SizeLimit = 0
                srch.Filter = strFilter
                srch.PageSize = 999
                ' The collection is enumerated only once, so there is no need to cache results for
                ' a second pass.
                srch.CacheResults = False
                ' Tombstone is off, so deleted objects that still match the filter are left out.
                srch.Tombstone = False

                results = srch.FindAll
                ' Only the first value of the name property is passed on as the user name for the
                ' stored row.
                For Each resultObj In results
                    'Add the users data to database
                    StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, strServerName, ShareName, ShareFolderName, _
                                           ShareFolderPath, resultObj.Properties("name")(0), Permissions, Inherited, _
                                           ApplyTo, String.Empty, String.Empty, String.Empty, TraversalOrder)

                    ' Cancel is checked after the current row has been stored, so the object being
                    ' processed is always written before the loop stops.
                    If g_blnCancel = True Then
                        Exit For
                    End If
                Next

            End If
        Catch Ex As Exception
            'Log any error occured to the text file
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "EnumerateEntireDirectoryForCriticalGroups")
        Finally
            ' Disposing the result collection releases the unmanaged search handle. The objects
            ' are disposed in the reverse order of their creation.
            If results IsNot Nothing Then results.Dispose()
            If srch IsNot Nothing Then srch.Dispose()
            If dseObj IsNot Nothing Then dseObj.Dispose()
            srch = Nothing
            dseObj = Nothing
            ldapPath = Nothing
            resultObj = Nothing
            strFilter = Nothing
        End Try
    End Function

#End Region

#Region "Share Report"

    Public Sub GetShareDetails()
    End Sub

    'Connects to various computers and gets the share and security details
    Public Sub ProcessShareInfoInputs(ByVal VarServerNames() As Object, ByVal VarUserNames() As Object, _
                                      ByVal varPasswords() As Object, ByVal blnCollectPerm As Boolean, _
                                      ByVal blnIsDomain As Boolean, ByVal DatabaseName As String, ByVal ReportID As String)
        ' Buffer returned by NetServerEnum. It is freed before each new call and again in Finally,
        ' so only the latest buffer is held at any time.
        Dim ptrInfo As IntPtr
        Dim lngReadEntries As Integer
        Dim lngTotalEntries As Integer
        Dim lngResumeHandle As Integer
        Dim prmThreadNumber As IntPtr
        Dim objServerInfo As ComputerStatus.SERVER_INFO_101
        Dim lngComputersProcessed As Integer = 0
        Dim lngServerType As Integer
        Dim i As Integer
        Dim lngCounter As Integer = 0
        Dim lngPostponedcounter As Integer = 0
        Dim blnIsDomainReport As Boolean = True

        Dim strServerName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim strCurrComputer As String = String.Empty
        Dim strSrvName As String = String.Empty
        Dim lngAlreadyProcessedCount As Integer = 0
        Dim lngPostponedList As Integer = 0
        Dim lngListCount As Integer = 0
        ' Level 101 matches the SERVER_INFO_101 structures read below. A preferred maximum length
        ' of -1 lets the API allocate as much as it needs in a single call.
        Dim lnglevel As Integer = 101
        Dim lngPrefmaxlen As Integer = -1
        Dim lngEnumerationMode As Integer = 1
        Dim mServerName As String = String.Empty
        Dim lngRowCount As Integer = 0
        Dim lngCredentialsforMachine As Integer = 0
        Dim lngPostponedListCount As Integer = 0
        Dim LngProgressBarCount As Integer = 0
        Dim readcomputers As Integer = 0

        Dim strQuery As String = String.Empty
        Dim strFormat As String = String.Empty
        Dim strSearch As String = String.Empty

        Try

            If Not VarServerNames Is Nothing Then

                ' Progress reporting and cancellation are switched on only for interactive runs.
                ' In schedule mode the background worker settings are left unchanged.
                If Not objProcessingDlg.IsScheduleMode Then
                    'Report will reflect on progressbar
                    ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
                    'User can cancel running report
                    ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

                End If


                'Iterate for each computer
                For iCount As Integer = 0 To VarServerNames.Length - 1

                    lngCounter = lngCounter + 1

                    ' Copies the dialog's cancel request into the shared g_blnCancel that inner
                    ' loops and EnumerateSharesInCompuer test. It is refreshed here once per input
                    ' entry.
                    g_blnCancel = objProcessingDlg.mblnCollectionCanceled


                    'Added line to exit the loop is user presses cancel
                    If g_blnCancel = True Then
                        Exit For
                    End If

                    ' When blnIsDomain is True this entry is a domain: it becomes the DomainName
                    ' column and the NetServerEnum domain argument. Otherwise it is the computer
                    ' to scan.
                    strCurrComputer = CStr(VarServerNames(iCount))


                    ' Credentials are taken by the same index only when IsInteractive is "Y", so
                    ' VarUserNames and varPasswords must then be at least as long as
                    ' VarServerNames. Otherwise both stay empty, and EnumerateSharesInCompuer
                    ' opens no session and uses the process identity.
                    If (Me.IsInteractive = "Y") Then
                        strUserName = CStr(VarUserNames(iCount))
                        strPassword = CStr(varPasswords(iCount))
                    End If

                    readcomputers = readcomputers + 1

                    If Not strCurrComputer Is Nothing Then

                        If blnIsDomain Then
                            'Enumerate the servers 
                            If ADConnectionManager.EnumerationMode = 0 Then

                                ' Frees the previous domain's buffer before the next call
                                ' overwrites ptrInfo.
                                If IntPtr.Zero <> ptrInfo Then
                                    NetApiBufferFree(ptrInfo)
                                End If
                                ptrInfo = Nothing

                                ' The domain string is copied to unmanaged memory only for the
                                ' duration of the call and freed straight afterwards.
                                Dim ptrDomain As IntPtr = Marshal.StringToHGlobalAuto(strCurrComputer)
                                ' lngServerType receives the API's return code, not a server type.
                                ' The two codes accepted below lead to reading lngReadEntries
                                ' structures from ptrInfo.
                                lngServerType = Utilities.NetServerEnum(prmThreadNumber, lnglevel, ptrInfo, lngPrefmaxlen, lngReadEntries, lngTotalEntries, 2, ptrDomain, IntPtr.Zero)
                                Marshal.FreeHGlobal(ptrDomain)

                                'Get the Server Details
                                If lngServerType = 0 OrElse lngServerType = 234 Then

                                    Dim lngPosition As IntPtr
                                    lngPosition = IntPtr.Zero
                                    ' The buffer holds consecutive SERVER_INFO_101 structures,
                                    ' walked by adding the marshalled structure size per entry.
                                    ' For example, with a size of 40 bytes the third entry is read
                                    ' at ptrInfo + 80.
                                    lngPosition = ptrInfo

                                    For i = 0 To lngReadEntries - 1

                                        If g_blnCancel = True Then
                                            Exit For
                                        End If

                                        objServerInfo = CType(Marshal.PtrToStructure(lngPosition, GetType(ComputerStatus.SERVER_INFO_101)), _
                                                               ComputerStatus.SERVER_INFO_101)

                                        'If we enabel further enumeration all the server wil be enumerated here
                                        Me.objProcessingDlg.SetReportDescription("Collecting share details for " & strCurrComputer)
                                        Me.objProcessingDlg.SetReportItemDescription("")
                                        ' The domain goes into the DomainName column and the
                                        ' enumerated sv101_name is the server whose shares are
                                        ' scanned.
                                        Me.EnumerateSharesInCompuer(strCurrComputer, objServerInfo.sv101_name, strUserName, strPassword, blnCollectPerm)


                                        lngPosition = New IntPtr(lngPosition.ToInt64() + Marshal.SizeOf(objServerInfo))

                                    Next
                                End If
                            Else

                                ' Alternative mode: the connection settings file is loaded first,
                                ' then the AD helper fills the dictionary. Its keys are the
                                ' computer names that get scanned.
                                Dim mydictionary As New Dictionary(Of String, String)

                                'Read the specified file and populates the dictionary and return the value
                                mGlob.ReadExistingConnection(Path.Combine(mGlob.RetrieveDataFromConfiguration, "Settings", "ConnectionDetails.xml"))
                                ADConnectionManager.EnumerateADComputersForDomain(strADDomainName, mydictionary)

                                If mydictionary.Count > 0 Then
                                    For Each KeyValue As String In mydictionary.Keys

                                        If g_blnCancel = True Then
                                            Exit For
                                        End If

                                        Me.objProcessingDlg.SetReportDescription("Collecting share details for " & strCurrComputer)
                                        Me.objProcessingDlg.SetReportItemDescription("")
                                        Me.EnumerateSharesInCompuer(strCurrComputer, KeyValue, strUserName, strPassword, blnCollectPerm)
                                    Next
                                Else
                                    ' When no computers come back, a log entry is written and this
                                    ' domain is skipped.
                                    mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ProcessShareInfoInputs")
                                End If

                            End If
                        Else
                            ' Non-domain input: the entry itself is the server and DomainName is
                            ' empty. GetSecurity then records that domain as a single space.
                            Me.EnumerateSharesInCompuer(String.Empty, strCurrComputer, strUserName, strPassword, blnCollectPerm)
                        End If
                    End If

                Next
            End If

        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ProcessShareInfoInputs")
        Finally
            ' This final free covers the last NetServerEnum buffer, including when an exception
            ' left the loop early.
            If IntPtr.Zero <> ptrInfo Then
                NetApiBufferFree(ptrInfo)
            End If
        End Try
    End Sub

    'Enumerate the shares in specified server
    Private Sub EnumerateSharesInCompuer(ByVal mDomname As String, ByVal ServerName As String, ByVal UserName As String, _
                                         ByVal password As String, ByVal blnCollectPerm As Boolean)

        '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&
        ' 
        ' Routine Parameters     :  ServerName (Computer Name)
        ' Routine Returns        :  None
        '
        ' Description            :  Enumerate the shares in a given computer
        '
        '&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&&

        Dim ptrInfo As IntPtr = IntPtr.Zero
        Dim TotalEntries As Integer
        Dim iCount As Integer
        Dim lngItems As Long
        Dim returnEntries As Integer
        Dim resumeHandle As Integer
        Dim rc As Integer
        Dim netResource As Utilities.SHARE_INFO_502
        Dim ncsObj As Type
        Dim sizeOfObject As Integer
        Dim lngResult As Integer
        Dim strType As String = String.Empty
        Dim DBCon As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Const PBufferLevel As Integer = 502
        Dim lngRetErrorCode As Long = 0
        Dim lngSession As Integer = 0

        Try

            ' Replace removes every "\\" pair, so "\\SRV01 " becomes "SRV01" after Trim.
            If ServerName.StartsWith("\\") Then
                ServerName = ServerName.Replace("\\", "").Trim
            End If

            ' Unreachable hosts are skipped, and the error code returned through lngRetErrorCode
            ' is logged.
            If ComputerStatus.IsHostPinging(ServerName, lngRetErrorCode) = True Then

                'Set the progress
                Me.objProcessingDlg.SetReportDescription("Collecting share details for :" & ServerName)

                ' A session is opened only when both user name and password are non-empty.
                ' Otherwise lngSession stays 0 and is what RemoveSession later receives.
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(password) Then
                    'Establish connection to the specified computer
                    SELLETOCommon.Utilities.EstablishSession(ServerName, UserName, password, lngSession, 0)
                End If

                ' As an Integer literal, &HFFFFFFFF is -1, the preferred-maximum-length value that
                ' makes the API return all shares in one buffer, so resumeHandle is not used for
                ' further calls.
                lngResult = Utilities.NetShareEnum(ServerName, PBufferLevel, ptrInfo, &HFFFFFFFF, returnEntries, TotalEntries, resumeHandle)

                ' A successful call that returns zero shares writes nothing, but still reaches
                ' RemoveSession.
                If lngResult = 0 AndAlso returnEntries > 0 Then

                    ' Exiting here skips opening the database. Finally still frees the buffer and
                    ' removes the session.
                    If g_blnCancel = True Then
                        Exit Sub
                    End If

                    ' PBufferLevel is the constant 502, so IIf always picks SHARE_INFO_502. The
                    ' stride therefore matches the structure read at each step.
                    ncsObj = IIf(2 = PBufferLevel, GetType(Utilities.SHARE_INFO_2), GetType(Utilities.SHARE_INFO_502))
                    sizeOfObject = SizeOf(ncsObj)
                    iCount = 0
                    lngItems = ptrInfo.ToInt64()

                    ' One recordset serves every share on this server. It is closed in Finally
                    ' only when DBCon was set.
                    If mGlob.OpenDatabaseConnectionForInsert(mstrDBServer, Me.ShareDiskquery, objRecordSet, DBCon) Then

                        ' Stops when all returned entries are read or when g_blnCancel becomes
                        ' True, whichever comes first.
                        While iCount < returnEntries And g_blnCancel = False

                            Dim netResourcePointer As New IntPtr(lngItems)
                            netResource = CType(Marshal.PtrToStructure(netResourcePointer, GetType(Utilities.SHARE_INFO_502)), _
                                                Utilities.SHARE_INFO_502)

                            'Set the Item description
                            Me.objProcessingDlg.SetReportItemDescription("Processing item: \\" & ServerName & "\" & netResource.shi502_netname)

                            'Write items to DB
                            objRecordSet.AddNew()
                            objRecordSet("DomainName") = mDomname
                            objRecordSet("Server Name") = ServerName
                            objRecordSet("Path") = netResource.shi502_path
                            objRecordSet("ShareName") = netResource.shi502_netname

                            ' The Comment column is left unset when the share has no remark.
                            If netResource.shi502_remark IsNot Nothing Then
                                objRecordSet("Comment") = netResource.shi502_remark
                            End If

                            strType = String.Empty

                            ' Only exact values are matched: 0 gives "Folder Share" and the
                            ' &H80000000 value gives "Admin Share". Any other type, including one
                            ' combining that value with other bits, gets an empty ShareType.
                            If netResource.shi502_type = 0 Then
                                strType = "Folder Share"
                            ElseIf netResource.shi502_type = &H80000000 Then
                                strType = "Admin Share"
                            Else
                                strType = ""
                            End If

                            objRecordSet("ShareType") = strType

                            ' A value of -1 is stored as the text "Unlimited", so the MaximumUses
                            ' column holds both numbers and text.
                            If netResource.shi502_max_uses <> -1 Then
                                objRecordSet("MaximumUses") = netResource.shi502_max_uses
                            Else
                                objRecordSet("MaximumUses") = "Unlimited"
                            End If

                            ' The share row is committed before any security rows, so it stays
                            ' even if GetSecurity fails and only logs.
                            objRecordSet.UpDate()

                            If blnCollectPerm Then
                                'Set the Item description
                                Me.objProcessingDlg.SetReportItemDescription("Processing security details for: " & netResource.shi502_netname)

                                Dim blnDomainReport As Boolean = False

                                ' An empty domain (non-domain mode) is sent to GetSecurity as a
                                ' single space with IsDomainReport False. GetSecurity opens its
                                ' own recordset for each share.
                                If String.IsNullOrEmpty(mDomname) Then
                                    blnDomainReport = False
                                    GetSecurity(" ", ServerName, netResource, blnDomainReport)

                                Else
                                    blnDomainReport = True
                                    GetSecurity(mDomname, ServerName, netResource, blnDomainReport)
                                End If

                            End If

                            iCount += 1
                            ' Advances to the next SHARE_INFO_502 in the buffer by the marshalled
                            ' structure size.
                            lngItems = lngItems + sizeOfObject

                        End While


                    End If

                    'Remove the established session
                    SELLETOCommon.Utilities.RemoveSession(ServerName, lngSession)

                ElseIf lngResult <> 0 Then

                    ' Win32Exception is created only to turn the API code into system message text
                    ' for the log.
                    Dim ex As New Win32Exception(lngResult)
                    mGlob.WriteToLog(lngResult, (ServerName & Space(3) & ex.Message), "Built-in Reports", "EnumerateSharesInCompuer")
                    ex = Nothing

                End If

            Else
                'Compuetr name cannot be resolvable
                mGlob.WriteToLog(lngRetErrorCode, (ServerName & Space(3) & "Unable to Bind to computer"), "Built-in Reports", "EnumerateSharesInCompuer")

            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "EnumerateSharesInCompuer")
        Finally
            If DBCon IsNot Nothing Then
                mGlob.CloseDatabaseConnectionForInsert(objRecordSet, DBCon)
            End If

            If IntPtr.Zero <> ptrInfo Then
                Utilities.NetApiBufferFree(ptrInfo)
            End If

            ' This runs on every path, including unreachable hosts, and passes lngSession as 0
            ' when no session was opened.
            SELLETOCommon.Utilities.RemoveSession(ServerName, lngSession)
        End Try
    End Sub

    'Iterate through ACEs of the specified share and write it in database
    Public Sub GetSecurity(ByVal DomainName As String, ByVal ServerName As String, ByRef ShareInfo As Utilities.SHARE_INFO_502, ByVal IsDomainReport As Boolean)

        ' Reads the security descriptor pointer inside ShareInfo, which points into the
        ' NetShareEnum buffer. The method must therefore be called before EnumerateSharesInCompuer
        ' frees that buffer.
        Dim daclPresent As Boolean = False
        Dim daclDefaulted As Boolean = False
        Dim pACL As IntPtr = IntPtr.Zero
        Dim rsObject As Object = Nothing
        Dim DBCon As Object = Nothing
        Dim boolDACL As Boolean = False
        Dim aclSizeInfo As New Utilities.ACL_SIZE_INFORMATION
        Dim aceCount As Integer
        Dim sizeOfACLInfo As UInteger = Marshal.SizeOf(GetType(Utilities.ACL_SIZE_INFORMATION))
        Dim rc As Integer = 0
        Dim currentAceStructure As String = String.Empty
        Dim aceHeader As IntPtr
        Dim currentAce As SupportInfo.ACCESS_ACE
        Dim permissions As String = String.Empty
        Dim account As String = String.Empty
        Dim ace As Utilities.ACE_HEADER
        Dim Index As Integer = 0
        Dim rid As Integer = 0
        Dim domain As String = String.Empty
        Dim secpercentage As Integer = 0
        Dim strSID As String = String.Empty
        Dim lngResult As Integer = 0
        Dim acctData As String = String.Empty
        Dim sidPtr As IntPtr
        Dim SidInBinary, DomainName1 As String
        Dim sid As SecurityIdentifier

        Try

            ' Opens a separate recordset for ShareSecurityQuery on each call. Finally closes it.
            If mGlob.OpenDatabaseConnectionForInsert(mstrDBServer, Me.ShareSecurityQuery, rsObject, DBCon) Then

                ' A zero descriptor writes a row only for admin shares, marked "Admin Share".
                ' Other shares without a descriptor get no security row.
                If (ShareInfo.shi502_security_descriptor <> 0) Then

                    ' daclPresent and pACL are returned by reference from the descriptor.
                    boolDACL = SupportInfo.GetSecurityDescriptorDacl(ShareInfo.shi502_security_descriptor, daclPresent, pACL, daclDefaulted)

                    ' If the DACL cannot be read, one row marked "Not Available" is written for
                    ' the share.
                    If boolDACL = False Then

                        'Write items to DB
                        rsObject.AddNew()
                        rsObject("DomainName") = DomainName
                        rsObject("Server Name") = ServerName
                        rsObject("SecShareName") = ShareInfo.shi502_netname
                        rsObject("Security") = "Not Available"
                        rsObject.UpDate()

                    ElseIf pACL = IntPtr.Zero Then
                        'Write items to DB
                        rsObject.AddNew()
                        rsObject("DomainName") = DomainName
                        rsObject("Server Name") = ServerName
                        rsObject("SecShareName") = ShareInfo.shi502_netname
                        rsObject("UserName") = "Everyone"
                        rsObject("Security") = "Allow - Full Control"
                        rsObject.UpDate()
                    Else
                        ' When daclPresent is False but pACL is non-zero, no rows are written.
                        If daclPresent Then
                            aclSizeInfo = Nothing
                            rc = Utilities.GetAclInformation(pACL, aclSizeInfo, sizeOfACLInfo, 2)
                            aceCount = 0
                            currentAceStructure = String.Empty
                            currentAce = Nothing

                            account = String.Empty
                            rid = 0
                            domain = String.Empty
                            secpercentage = 0
                            strSID = String.Empty
                            acctData = String.Empty

                            ' aceCount indexes ACEs from 0, and GetAce returns False once the
                            ' index passes the last ACE, which ends the loop. Each ACE yields
                            ' exactly one row.
                            While (SupportInfo.GetAce(pACL, aceCount, aceHeader))
                                ' The header is read first to learn the ACE type before the full
                                ' structure is read.
                                ace = Marshal.PtrToStructure(aceHeader, GetType(Utilities.ACE_HEADER))

                                'Write items to DB
                                rsObject.AddNew()
                                rsObject("DomainName") = DomainName
                                rsObject("Server Name") = ServerName
                                rsObject("SecShareName") = ShareInfo.shi502_netname

                                ' Reset for each ACE, so an ACE of a type other than 0 or 1 is
                                ' written with an empty UserName.
                                account = String.Empty
                                rid = 0
                                domain = String.Empty
                                secpercentage = 0

                                If ace.AceType = 0 Or ace.AceType = 1 Then

                                    currentAce = Marshal.PtrToStructure(aceHeader, GetType(SupportInfo.ACCESS_ACE))

                                    ' In an access-allowed or access-denied ACE, the SID begins 8
                                    ' bytes in: after the 4-byte header and the 4-byte access
                                    ' mask.
                                    sidPtr = New IntPtr(aceHeader.ToInt64() + 8)
                                    SidInBinary = String.Empty
                                    sid = New SecurityIdentifier(sidPtr)
                                    DomainName1 = String.Empty
                                    ' Resolves the SID to an account name against ServerName, and
                                    ' the result lands in account.
                                    TranslateAccountSid(sid, ServerName, account, DomainName1)

                                End If

                                'Get the Directory mask
                                permissions = SupportInfo.DirectoryMaskToString(currentAce.AccessMask)

                                'Get the Approval Type
                                currentAceStructure = String.Empty

                                ' Type 0 gets the ALLOW_ONLY text and every other type gets
                                ' DENY_ONLY. The Security column becomes, for example, ALLOW_ONLY
                                ' & " - " & the mask text.
                                If currentAce.AceHeader.AceType = 0 Then
                                    currentAceStructure = ALLOW_ONLY
                                Else
                                    currentAceStructure = DENY_ONLY
                                End If

                                'Write items to DB

                                rsObject("UserName") = account
                                rsObject("Security") = currentAceStructure & " - " & permissions
                                rsObject.UpDate()

                                ' Moves to the next ACE index for the following GetAce call.
                                aceCount += 1
                            End While
                        End If
                    End If
                ElseIf ShareInfo.shi502_type = &H80000000 Then
                    'Write items to DB
                    rsObject.AddNew()
                    rsObject("DomainName") = DomainName
                    rsObject("Server Name") = ServerName
                    rsObject("SecShareName") = ShareInfo.shi502_netname
                    rsObject("Security") = "Admin Share"
                    rsObject.UpDate()
                End If

            End If

        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSecurity")
        Finally
            ' The recordset is closed only when a connection was actually opened.
            If DBCon IsNot Nothing Then
                mGlob.CloseDatabaseConnectionForInsert(rsObject, DBCon)
            End If
        End Try

    End Sub

#End Region

End Class
