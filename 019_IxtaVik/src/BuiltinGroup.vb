' Collects the membership of built-in groups from the selected domains and servers, stores rows of
' member details in the tblGroupMembers table, then records a done or canceled status for each
' selected item. CollectData stores the selections and shows the progress dialog. PrepareReport
' then walks domains before servers, either on a BackgroundWorker or inline in schedule mode.
' NetworkHelper.CheckIsDC sorts each server: domain controllers are read over LDAP through
' GetGroupMembersInDC and GetAllMembersInGroup, and other machines over WinNT through
' GetLocalGroupMembers and GetAllMembersInGroupForMemberServer, which hands domain groups to
' GetAllMembersInGroupEX against the PDC. All of these share the per-node fields (server, domain,
' PDC, credentials), the cmemberdetailslist row buffer flushed after each group, the visited-SID
' list that stops a group being expanded twice, and a cancel flag refreshed from the dialog.
Imports System.Management
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports ARKWECommon
Imports CollectionAgent

Public Class BuiltinGroup
    Const mstrModuleName As String = "BuiltinGroup"
    ''' <summary>
    ''' Created in CollectData and used by every later step for progress text, the cancel flag and
    ''' closing; WithEvents is what lets objProcessingDlg_onReportCollectionCanceled receive the
    ''' cancel event, so PrepareReport and the collectors must not run before CollectData has
    ''' assigned it.
    ''' </summary>
    WithEvents objProcessingDlg As ProcessingDialog

    Private mstrDatabaseName As String = Nothing
    Private mstrReportId As String = Nothing
    ''' <summary>
    ''' "N" switches the dialog into schedule mode, which makes PrepareReport collect inline instead
    ''' of on the background worker; any other value, including Nothing, counts as interactive.
    ''' </summary>
    Private mstrIsInteractive As String = Nothing
    ''' <summary>
    ''' Cancel flag read by every enumeration loop; it is set by the dialog event and also copied
    ''' from objProcessingDlg.mblnCollectionCanceled at loop heads, so either source can stop
    ''' collection.
    ''' </summary>
    Private gblnCollectionCanceled As Boolean = False

    ''' <summary>
    ''' Items are read late-bound: domain items must expose DomainName, UserName and Password, and
    ''' server items also ServerName; UpdateBuiltInStatus reuses the same lists to write one status
    ''' row per item.
    ''' </summary>
    Dim gLstSelectedDomainDetails As List(Of Object) = Nothing
    Dim gLstSelectedServerDetails As List(Of Object) = Nothing

    ''' <summary>
    ''' Set per call of ProcessSelectedNodeDetails; SaveGroupMembersInDB writes the real DomainName
    ''' only when this is True and a single space for server-node rows.
    ''' </summary>
    Private mblnIsDomainNode As Boolean = False
    ''' <summary>
    ''' Per-node context shared by all collectors: ProcessSelectedNodeDetails fills these fields
    ''' before each server is processed and blanks them afterwards, and
    ''' GetAllMembersInGroupForMemberServer briefly swaps the PDC name and credentials while it
    ''' follows a group from another domain.
    ''' </summary>
    Private mstrSrcDomainName As String = Nothing
    Private mstrSrcServerName As String = Nothing
    Private mstrUserName As String = Nothing
    Private mstrPassword As String = Nothing
    ''' <summary>
    ''' Target of every LDAP bind made by FindAllObjectsInDCWithPrimaryGroup(False) and
    ''' GetAllMembersInGroupEX, so it must name a reachable controller of the domain being read.
    ''' </summary>
    Private mstrPDCName As String = Nothing
    ''' <summary>
    ''' SIDs of the groups already expanded under the current top-level group; a SID found here is
    ''' written once as a row instead of being expanded again, which keeps cyclic or repeated
    ''' nesting from recursing forever. It is recreated for each top-level group.
    ''' </summary>
    Private m_sipmlistGroupMemberName As List(Of String) = Nothing
    ''' <summary>
    ''' Row buffer filled by WriteGroupMembersToList for one top-level group, written out by
    ''' SaveGroupMembersInDB and cleared before the next group; it is Nothing between server runs.
    ''' </summary>
    Private cmemberdetailslist As List(Of Object) = Nothing
    ''' <summary>
    ''' Its DoWork and RunWorkerCompleted handlers carry the interactive collection; PrepareReport
    ''' starts it.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker

    Private _IsAdminGroupOnly As Boolean
    ''' <summary>
    ''' Inserted between the SQL table-name prefix and the table name, so each run can write to its
    ''' own set of SQL tables; it is unused for the MSACCESS back end.
    ''' </summary>
    Private _TableTimeStamp As String
    ''' <summary>
    ''' Account-domain SID of the member server being read, found by GetMachineSID; nested groups
    ''' whose SID has this domain part are treated as local groups of that machine.
    ''' </summary>
    Private _MachineSID As System.Security.Principal.SecurityIdentifier

    Public Property IsInteractive() As String
        Get
            Return mstrIsInteractive
        End Get
        Set(ByVal Value As String)
            mstrIsInteractive = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, both collection paths read only the group named Administrators instead of every
    ''' group.
    ''' </summary>
    Public Property IsAdminGroupOnly() As Boolean
        Get
            Return _IsAdminGroupOnly
        End Get
        Set(value As Boolean)
            _IsAdminGroupOnly = value
        End Set
    End Property

    Public Property TableTimeStamp() As String
        Get
            Return _TableTimeStamp
        End Get
        Set(value As String)
            _TableTimeStamp = value
        End Set
    End Property

    ''' <summary>
    ''' Set by GetLocalGroupMembers before any member-server traversal, because
    ''' GetAllMembersInGroupForMemberServer compares against it to tell local from domain groups.
    ''' </summary>
    Private Property MachineSID() As System.Security.Principal.SecurityIdentifier
        Get
            Return _MachineSID
        End Get
        Set(ByVal value As System.Security.Principal.SecurityIdentifier)
            _MachineSID = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point: keeps the report id, database and selections in fields, builds the progress
    ''' dialog with this object as its data collector, and blocks on ShowDialog until the dialog
    ''' closes. The collection itself happens in PrepareReport, which relies on the dialog made
    ''' here.
    ''' </summary>
    Public Sub CollectData(strReportId As String, lstSelectedDomainDetails As List(Of Object), lstSelectedServerDetails As List(Of Object), strDatabaseName As String)
        Try
            mstrDatabaseName = strDatabaseName
            mstrReportId = strReportId
            gLstSelectedDomainDetails = lstSelectedDomainDetails
            gLstSelectedServerDetails = lstSelectedServerDetails
            objProcessingDlg = New ProcessingDialog

            Dim objProgressDlg As New Working

            objProgressDlg.Text = "Working"
            objProcessingDlg.ProgressDialog = objProgressDlg

            objProcessingDlg.ShowProgressBar(False)

            objProcessingDlg.DataCollectorObject = Me

            ' IsInteractive "N" gives True (schedule mode); every other value gives False.
            objProcessingDlg.IsScheduleMode = IIf(Me.IsInteractive = "N", True, False)


            objProcessingDlg.ShowCancelButton(False)

            ' Modal call; objProgressDlg is disposed only after the dialog has closed, so it stays
            ' alive for the whole collection.
            objProcessingDlg.ShowDialog()
            objProgressDlg.Dispose()

        Catch ex As Exception
            ' Failures are logged with the module and method name and not rethrown, so the caller
            ' never sees an exception from here.
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
        End Try
    End Sub

    ''' <summary>
    ''' Runs collection in one of two ways. In interactive mode it starts the background worker and
    ''' returns at once, leaving status writing to mBackGroundWorker_RunWorkerCompleted. In schedule
    ''' mode it collects on the calling thread, closes the dialog and writes the status rows itself.
    ''' </summary>
    Public Sub PrepareReport()
        Dim blnCollectionCompleted As Boolean = False
        Dim strExecutedTime As String
        Dim status As String = Nothing
        strExecutedTime = Nothing

        Try
            objProcessingDlg.SetReportDescription("Preparing to collect report...")

            objProcessingDlg.SetReportItemDescription("Please wait...")

            objProcessingDlg.ShowProgressBar(False)

            ' Interactive mode: the handlers hooked here run the same domain-then-server sequence
            ' on a worker thread, keeping the dialog responsive.
            If objProcessingDlg.IsScheduleMode = False Then
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker

                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted

                ' Starts DoWork asynchronously; the Return below skips the inline collection so
                ' the work is not done twice.
                Me.mBackGroundWorker.RunWorkerAsync()

                Dim objProgressDlg As Working = New Working

                If objProgressDlg.InvokeRequired Then
                    objProgressDlg.Invoke(New System.Windows.Forms.MethodInvoker(Sub() objProgressDlg = New Working))
                Else
                    objProgressDlg = New Working
                End If

                Return
            End If

            ' Domains are processed before servers; the server pass is skipped once a cancel has
            ' been seen during the domain pass.
            If gLstSelectedDomainDetails IsNot Nothing Then
                If gLstSelectedDomainDetails.Count > 0 Then
                    ProcessSelectedNodeDetails(gLstSelectedDomainDetails, True)
                End If
            End If

            If gLstSelectedServerDetails IsNot Nothing Then
                If gLstSelectedServerDetails.Count > 0 Then
                    If gblnCollectionCanceled = False Then
                        ProcessSelectedNodeDetails(gLstSelectedServerDetails, False)
                    End If
                End If
            End If

            ' The dialog is closed before the status rows are written, whether or not collection
            ' was canceled.
            objProcessingDlg.CloseDialog()

            If gblnCollectionCanceled = False Then
                blnCollectionCompleted = True
            End If

            ' "D" marks a completed run and "C" a canceled one; every selected domain and server
            ' receives the same status and timestamp.
            status = "D"
            If blnCollectionCompleted = False Then status = "C"
            ' Timestamp text is built with the "dd MMM, yyyy, hh:mm:ss tt" pattern, a 12-hour
            ' clock with an AM/PM marker, and stored as a string.
            strExecutedTime = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            UpdateBuiltInStatus(status, strExecutedTime)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "PrepareReport")
        End Try
    End Sub

    ''' <summary>
    ''' Processes a list of selected nodes. A domain node has its servers enumerated through
    ''' NetServerEnum (API mode only), and each server is read; a server node is read directly. Each
    ''' server goes to the DC or the local-group collector depending on CheckIsDC. The per-node
    ''' fields are set before and blanked after each node, so the collectors always see the current
    ''' node only.
    ''' </summary>
    Private Sub ProcessSelectedNodeDetails(ByVal objTreeView As List(Of Object), ByVal blnIsDomainNode As Boolean)
        Dim dwEntriesRead As Integer
        Dim dwTotalEntries As Integer
        Dim ptrServerName As IntPtr
        Dim blnIsDomainController As Boolean
        Dim objHashDCNameTable As Dictionary(Of String, String)
        Dim ptrBuffer As IntPtr
        ' Level 101 matches the SERVER_INFO_101 layout used to read the returned buffer below.
        Dim intLevel As Integer = 101
        Dim intTempCount As Integer
        Dim intPrefMaxLen As Integer = -1
        Dim intReturnVal As Integer
        Dim pInfo As SERVER_INFO_101
        Dim p_ptrInfo As IntPtr
        Dim oNode As Object

        blnIsDomainController = False
        objHashDCNameTable = Nothing
        Try
            objProcessingDlg.SetTitle("Collecting data...")
            ' Caches PDC names per domain within this call, so several selected servers in one
            ' domain look up their PDC only once.
            objHashDCNameTable = New Dictionary(Of String, String)

            mblnIsDomainNode = blnIsDomainNode

            For Each oNode In objTreeView
                ' Copies the dialog's cancel state at the start of each node, so a cancel takes
                ' effect between nodes even without the event.
                Me.gblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                If gblnCollectionCanceled = True Then
                    Exit For
                End If

                If blnIsDomainNode = True Then
                    mstrSrcDomainName = oNode.DomainName
                    mstrUserName = oNode.UserName
                    mstrPassword = oNode.Password

                    objProcessingDlg.SetReportDescription("Collecting details of " & mstrSrcDomainName)
                    objProcessingDlg.SetReportItemDescription("Please wait...")

                    ' The PDC is resolved first because the member-server path binds to it for
                    ' domain groups and opens a session with it.
                    mstrPDCName = Utilities.GetPDCName(mstrSrcDomainName, mstrUserName, mstrPassword, Nothing)

                    ' Outside API enumeration mode a domain node only has its PDC looked up and
                    ' its fields cleared; no servers are read for it here.
                    If ADConnectionManager.EnumerationMode = ADConnectionManager.enumBy.API Then
                        'Search the domain controllers of the domain
                        ptrBuffer = Nothing
                        ' The domain name is marshalled to unmanaged memory only for the
                        ' enumeration call and freed straight after it.
                        Dim ptrDomainName As IntPtr = System.Runtime.InteropServices.Marshal.StringToHGlobalAuto(mstrSrcDomainName)
                        ' ptrServerName is never assigned, so IntPtr.Zero goes in as the server
                        ' name; the 2 is the server-type filter, and the results land in ptrBuffer
                        ' with the entry count in dwEntriesRead.
                        intReturnVal = Utilities.NetServerEnum(ptrServerName, intLevel, ptrBuffer, intPrefMaxLen, dwEntriesRead, dwTotalEntries, 2, ptrDomainName, IntPtr.Zero)
                        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrDomainName)

                        ' Only return codes 0 and 234 lead to reading the buffer; any other code
                        ' skips the domain's servers without logging.
                        If intReturnVal = 0 OrElse intReturnVal = 234 Then
                            p_ptrInfo = ptrBuffer

                            ' Walks exactly dwEntriesRead entries; an empty result (0 entries)
                            ' runs no iteration but still frees the buffer.
                            For intTempCount = 0 To dwEntriesRead - 1
                                Me.gblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                If gblnCollectionCanceled = True Then
                                    Exit For
                                End If

                                ' Copies the current unmanaged entry into a managed
                                ' SERVER_INFO_101 so its sv101_name can be read.
                                Dim objCol As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(p_ptrInfo, GetType(SERVER_INFO_101))
                                pInfo = CType(objCol, SERVER_INFO_101)

                                mstrSrcServerName = pInfo.sv101_name
                                objProcessingDlg.SetReportDescription("Collecting details of " & mstrSrcServerName)
                                objProcessingDlg.SetReportItemDescription("Please wait...")

                                ' CheckIsDC returns whether the server could be contacted and sets
                                ' blnIsDomainController by reference; only reachable servers are
                                ' collected, and the rest get a log line.
                                If NetworkHelper.CheckIsDC(mstrSrcServerName, mstrUserName, mstrPassword, blnIsDomainController) = True Then

                                    If blnIsDomainController = True Then
                                        GetGroupMembersInDC()
                                    Else
                                        GetLocalGroupMembers()
                                    End If
                                Else
                                    WriteToLog(0, mstrSrcServerName & Space(3) & "Binding failed for gathering information", mstrModuleName, "ProcessSelectedNodeDetails1")
                                End If

                                ' Steps to the next entry: entry n sits at ptrBuffer + n ×
                                ' SizeOf(SERVER_INFO_101), so with n = 2 the pointer has advanced
                                ' by two structure sizes.
                                p_ptrInfo = CType(CType(p_ptrInfo, Long) + System.Runtime.InteropServices.Marshal.SizeOf(pInfo), IntPtr)

                                mstrSrcServerName = ""
                            Next

                            ' The buffer comes from the network API and is released with its own
                            ' free call, not the marshal heap.
                            If IntPtr.Zero <> ptrBuffer Then
                                ' Release the buffer memory.
                                Utilities.NetApiBufferFree(ptrBuffer)
                            End If
                        End If
                    End If

                    ' Clears the domain context so the next node cannot inherit this domain's PDC
                    ' or credentials.
                    mstrPDCName = ""
                    mstrSrcDomainName = ""
                    mstrUserName = ""
                    mstrPassword = ""

                Else
                    ' Server node: the domain, server and credentials come straight from the
                    ' selected item.
                    mstrSrcDomainName = oNode.DomainName
                    mstrSrcServerName = oNode.ServerName
                    mstrUserName = oNode.UserName
                    mstrPassword = oNode.Password

                    If gblnCollectionCanceled = True Then Exit For

                    ' Only a non-empty PDC name is cached, so a failed lookup is tried again for
                    ' the next server of the same domain.
                    If objHashDCNameTable.ContainsKey(mstrSrcDomainName) = False Then
                        mstrPDCName = Utilities.GetPDCName(mstrSrcDomainName, mstrUserName, mstrPassword, Nothing)

                        If String.IsNullOrEmpty(mstrPDCName) = False Then
                            objHashDCNameTable.Add(mstrSrcDomainName, mstrPDCName)
                        End If
                    Else
                        ' A cache hit sets mstrPDCName by reference from the dictionary.
                        objHashDCNameTable.TryGetValue(mstrSrcDomainName, mstrPDCName)
                    End If

                    objProcessingDlg.SetReportDescription("Collecting details of " & mstrSrcServerName)
                    objProcessingDlg.SetReportItemDescription("Please wait...")

                    ' Same dispatch as for domain nodes: a domain controller is read over LDAP,
                    ' any other server through its local WinNT groups.
                    If NetworkHelper.CheckIsDC(mstrSrcServerName, mstrUserName, mstrPassword, blnIsDomainController) = True Then

                        If blnIsDomainController = True Then
                            GetGroupMembersInDC()
                        Else
                            GetLocalGroupMembers()
                        End If
                    Else
                        WriteToLog(0, mstrSrcServerName & Space(3) & "Binding failed for gathering information while processing selected nodes", mstrModuleName, "ProcessSelectedNodeDetails2")
                    End If

                    ' Blanks all per-node fields so an error on the next node cannot leave stale
                    ' credentials in use.
                    mstrSrcDomainName = ""
                    mstrPDCName = ""
                    mstrSrcServerName = ""
                    mstrUserName = ""
                    mstrPassword = ""
                End If
            Next
        Catch ex As Exception
            ' Any unexpected error ends processing of the remaining nodes of this list; the error
            ' is logged and not rethrown.
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "ProcessSelectedNodeDetails")
        Finally
            objHashDCNameTable = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Reads groups from a domain controller over LDAP. It opens an empty insert set, searches for
    ''' groups (Administrators only or all), and for each group fills cmemberdetailslist through
    ''' GetGroupMembers and writes it through SaveGroupMembersInDB. The network session is removed
    ''' in Finally whatever happens.
    ''' </summary>
    Private Sub GetGroupMembersInDC()
        Dim intReturnVal As Integer
        Dim objResult As SearchResult
        Dim strADsPath As String = String.Format("LDAP://{0}", mstrSrcServerName)
        Dim strFilter As String = Nothing
        Dim strInsertSqlQuery As String = Nothing
        Dim objDatabaseCon As Object
        Dim rs As Object

        objDatabaseCon = Nothing
        rs = Nothing

        Try

            cmemberdetailslist = New List(Of Object)

            objProcessingDlg.SetReportDescription("Collecting group details of " & mstrSrcServerName)
            objProcessingDlg.SetReportItemDescription("Please wait...")

            ' The admin-only filter matches group objects named Administrators; the other filter
            ' returns every group on the controller.
            If IsAdminGroupOnly = True Then
                strFilter = "(&(objectCategory=group)(name=Administrators))"
            Else
                strFilter = "objectcategory=group"
            End If

            ' The WHERE 1=2 query returns no rows, so it only opens the table's column layout for
            ' adding new rows; the SQL table name carries the prefix and TableTimeStamp.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackEndDatabase.MSACCESS Then
                strInsertSqlQuery = "Select * from [tblGroupMembers] where 1=2"
            Else
                strInsertSqlQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & TableTimeStamp & "tblGroupMembers] Where 1=2"
            End If

            Using objDirEntry As DirectoryEntry = New DirectoryEntry(strADsPath)

                ' Explicit credentials are applied, and a session opened, only when both user name
                ' and password are non-empty; otherwise the bind uses the running identity.
                If String.IsNullOrEmpty(mstrPassword) = False And String.IsNullOrEmpty(mstrUserName) = False Then
                    With objDirEntry
                        .Username = mstrUserName
                        .Password = mstrPassword
                    End With
                    ' intReturnVal is passed by reference and reused by RemoveSession in Finally.
                    Utilities.EstablishSession(mstrSrcServerName, mstrUserName, mstrPassword, intReturnVal, 0)
                End If

                Using objSearcher As DirectorySearcher = New DirectorySearcher(objDirEntry)

                    With objSearcher
                        .Filter = strFilter
                        ' A non-zero PageSize turns on paged searching, so FindAll returns every
                        ' matching group rather than stopping at the server's size limit.
                        .PageSize = 999
                    End With

                    Using objResultCol As SearchResultCollection = objSearcher.FindAll()

                        ' When the insert set cannot be opened no group is read, but
                        ' cmemberdetailslist is still reset below.
                        If OpenDatabaseConnectionForInsert(mstrDatabaseName, strInsertSqlQuery, rs, objDatabaseCon) = True Then
                            objProcessingDlg.EnableCancelButton(True)

                            ' Each group is handled end to end (collect, save, clear) before the
                            ' next one, so the buffer only ever holds one group's rows.
                            For Each objResult In objResultCol
                                ' Stop gathering info if user has canceled
                                If Me.gblnCollectionCanceled = True Then
                                    ' A cancel jumps past the remaining groups to the close step,
                                    ' so rows already saved stay saved and the connection is still
                                    ' closed.
                                    GoTo closeDatabaseConn
                                End If

                                GetGroupMembers(objResult.GetDirectoryEntry)
                                'Write Group member in database
                                SaveGroupMembersInDB(rs)

                                ' Clearing here keeps the rows of one group from being written
                                ' again with the next group.
                                cmemberdetailslist.Clear()
                            Next
closeDatabaseConn:
                            CloseDatabaseConnectionForInsert(rs, objDatabaseCon)
                        End If

                        ' Returning from inside the Using blocks still disposes the search
                        ' results, searcher and entry.
                        cmemberdetailslist = Nothing
                        Return
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The server name is prefixed to the error text so failures can be matched to a
            ' machine in the log.
            WriteToLog(Err.Number, mstrSrcServerName & Space(3) & Err.Description, mstrModuleName, "GetGroupMembersInDC")
        Finally
            'Release session
            Utilities.RemoveSession(mstrSrcServerName, intReturnVal)
            'release Database object

            If rs IsNot Nothing Then
                rs = Nothing
            End If

            If objDatabaseCon IsNot Nothing Then
                objDatabaseCon = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Appends every buffered row to the insert set opened by the caller, one AddNew/Update pair
    ''' per row; an empty buffer writes nothing and just clears the status text. An error stops the
    ''' remaining rows of this group only.
    ''' </summary>
    Private Sub SaveGroupMembersInDB(ByRef rs As Object)
        Dim lobjmemberdetails As Object
        Try


            If cmemberdetailslist.Count > 0 Then
                objProcessingDlg.SetReportItemDescription("Updating...")

                For Each lobjmemberdetails In cmemberdetailslist
                    rs.AddNew()

                    ' Rows from server nodes get a single space as DomainName, because
                    ' mblnIsDomainNode is False for them.
                    rs("DomainName") = IIf(mblnIsDomainNode = True, lobjmemberdetails.DomainName, " ")
                    rs("Host Name") = lobjmemberdetails.ServerName
                    rs("Group Name") = lobjmemberdetails.GroupName
                    rs("Group SID") = lobjmemberdetails.GroupSID
                    rs("Members") = lobjmemberdetails.Members
                    rs("Member SID") = lobjmemberdetails.MemberSID
                    rs("Member Type") = lobjmemberdetails.MemberType
                    rs("Sub-group members") = lobjmemberdetails.SubGroupMembers

                    ' Each row is committed individually, so rows written before a failing one are
                    ' kept.
                    rs.Update()
                Next
            End If

            objProcessingDlg.SetReportItemDescription("")
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "SaveGroupMembersInDB")
        End Try
    End Sub

    ''' <summary>
    ''' Expands one top-level group read from a domain controller: takes its SID from ObjectSid,
    ''' starts a fresh visited-SID list and runs GetAllMembersInGroup at level 0 with the group as
    ''' root, parent and current group.
    ''' </summary>
    Private Sub GetGroupMembers(ByVal objGroupEntry As DirectoryEntry)
        Dim objMachineSID As System.Security.Principal.SecurityIdentifier = Nothing

        Try
            ' ObjectSid is a binary SID, read from offset 0 into a SecurityIdentifier whose Value
            ' is the S-1-… text form stored in Group SID.
            objMachineSID = New System.Security.Principal.SecurityIdentifier(CType(objGroupEntry.Properties("ObjectSid").Value, Byte()), 0)
            ' A new list per top-level group means a nested group reached from two different
            ' top-level groups is expanded under both.
            m_sipmlistGroupMemberName = New List(Of String)()
            GetAllMembersInGroup(objGroupEntry.Properties("name").Value, objMachineSID.Value, objGroupEntry, objGroupEntry, objGroupEntry, 0)
            m_sipmlistGroupMemberName.Clear()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetAllMembersInGroup")
        Finally
            objMachineSID = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Recursive LDAP expansion of objTopGroup under a top-level group. It writes rows for members
    ''' whose primary group is this group, then for the values of its member attribute, recursing
    ''' into nested groups with intLevel + 1 and objTopGroup as the new parent. Example:
    ''' Administrators holds group G1, which holds user U, so G1's pass at level 1 writes Members =
    ''' G1, Member SID = G1's SID, Sub-group members = U.
    ''' </summary>
    Private Function GetAllMembersInGroup(ByVal strGroupName As String, ByVal strGroupSID As String, ByVal rootDC As DirectoryEntry, ByVal objDirectoryEntry As DirectoryEntry, ByVal objTopGroup As DirectoryEntry, ByVal intLevel As Integer)
        Dim strMembers As String = Nothing
        Dim bMoreElements As Boolean
        Dim integerPrimaryGroupID As Integer
        Dim objUserList As Object = Nothing
        Dim objSearchResultCollection As SearchResultCollection
        Dim strMemberSID, strAccountName, strMemberType As String
        Dim strSubGroupMembers As String = Nothing

        strMemberType = Nothing
        strMemberSID = Nothing
        strAccountName = Nothing
        bMoreElements = False
        objSearchResultCollection = Nothing

        Try
            objProcessingDlg.SetReportDescription(String.Format("Collecting members in {0} group of {1}", NetworkHelper.Quotes(strGroupName), mstrSrcServerName))

            ' The SID of the group being expanded, not of the top-level group, is what the visited
            ' list tracks.
            Dim objGroupSID As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(CType(objTopGroup.Properties("ObjectSid").Value, Byte()), 0)

            ' First visit: the group is recorded and expanded. A repeat visit writes a single row
            ' describing the group itself and stops, which ends cycles such as G1 containing G2
            ' containing G1.
            If m_sipmlistGroupMemberName.Contains(objGroupSID.Value) = False Then
                m_sipmlistGroupMemberName.Add(objGroupSID.Value)
            Else
                GetMemberDetailsForDC(objDirectoryEntry, objTopGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers)
                WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                strMembers = Nothing
                strMemberSID = Nothing
                strMemberType = Nothing
                strSubGroupMembers = Nothing
                Exit Function
            End If


            'First find out primary group of Group
            objTopGroup.RefreshCache(New String() {"primaryGroupToken"})
            ' primaryGroupToken is a constructed attribute that must be fetched with RefreshCache
            ' before it can be read; it is the value that members' primaryGroupID points at.
            integerPrimaryGroupID = objTopGroup.Properties("primaryGroupToken").Value

            ' Accounts whose primary group is this group are not listed in its member attribute,
            ' so they are found by a separate directory search.
            If FindAllObjectsInDCWithPrimaryGroup(integerPrimaryGroupID, objSearchResultCollection, True) = True Then
                bMoreElements = True
                ' The collection returned by reference is owned here and disposed at the end of
                ' this Using.
                Using objSRCollection As SearchResultCollection = objSearchResultCollection

                    For Each objSR As SearchResult In objSearchResultCollection
                        ' Stop gathering info if user has canceled
                        Me.gblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                        Try

                            If Me.gblnCollectionCanceled = True Then
                                ' A cancel skips the rest of the primary-group members; the member
                                ' phase below then sees the flag on its first value and stops as
                                ' well.
                                GoTo enumerateMembers
                            End If

                            Using objPrimaryGroupMember As DirectoryEntry = objSR.GetDirectoryEntry()
                                GetMemberDetailsForDC(objDirectoryEntry, objTopGroup, objPrimaryGroupMember, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers)
                                ' At level 0 the progress text shows the member itself; deeper
                                ' down it shows the nested account held in strSubGroupMembers.
                                objProcessingDlg.SetReportItemDescription("Processing member: " & IIf(intLevel = 0, strMembers, strSubGroupMembers))
                                WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                                strMembers = Nothing
                                strMemberSID = Nothing
                                strMemberType = Nothing
                                strSubGroupMembers = Nothing
                            End Using

                        Catch ex As Exception
                            WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateGroupMembers1")
                        End Try
                    Next
                End Using
            End If
enumerateMembers:
            'Enumerate members of group
            objUserList = objTopGroup.Properties("member")
            ' The member attribute holds distinguished names; each one is bound on the same server
            ' to decide between an account row and recursion into a nested group.
            If objUserList IsNot Nothing Then
                For Each objResult As Object In objUserList
                    Me.gblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                    bMoreElements = True
                    If Me.gblnCollectionCanceled = True Then
                        Exit For
                    End If

                    Try
                        ' Doubles as a bind test: it succeeds only when the member's name property
                        ' can be read, and also yields the name shown in the progress text.
                        If FindDomainNameFromAccount(String.Format("LDAP://{0}/{1}", mstrSrcServerName, objResult), mstrUserName, mstrPassword, strAccountName) = True Then

                            Using objPrimaryGroupMember As DirectoryEntry = New DirectoryEntry(String.Format("LDAP://{0}/{1}", mstrSrcServerName, objResult))

                                ' The credential rule matches the rest of the class: both values
                                ' must be present or the running identity is used.
                                If String.IsNullOrEmpty(mstrPassword) = False AndAlso String.IsNullOrEmpty(mstrUserName) = False Then
                                    With objPrimaryGroupMember
                                        .Username = mstrUserName
                                        .Password = mstrPassword
                                    End With
                                End If

                                ' A nested group is expanded instead of being written as a member;
                                ' the current group becomes the parent (objDirectoryEntry) of the
                                ' next level, and the row's Group Name and SID stay those of the
                                ' top-level group.
                                If String.Compare(objPrimaryGroupMember.SchemaClassName, "Group", True) = 0 Then
                                    objProcessingDlg.SetReportItemDescription("Processing group: " & strAccountName)
                                    GetAllMembersInGroup(strGroupName, strGroupSID, rootDC, objTopGroup, objPrimaryGroupMember, intLevel + 1)
                                    'proceed with next member
                                    Continue For
                                End If
                                objProcessingDlg.SetReportItemDescription("Processing member: " & strAccountName)

                                ' GetMemberDetailsForDC fills the four ByRef strings, which are
                                ' reset after writing so values cannot leak into the next member's
                                ' row.
                                GetMemberDetailsForDC(objDirectoryEntry, objTopGroup, objPrimaryGroupMember, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers)

                                WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)

                                strMembers = Nothing
                                strMemberSID = Nothing
                                strMemberType = Nothing
                                strSubGroupMembers = Nothing
                            End Using

                        Else
                            ' The member's path could not be bound, so the raw member value is
                            ' recorded as is instead of a resolved name and SID.
                            objProcessingDlg.SetReportItemDescription("Processing member: " & objResult)
                            ' At level 0 the raw value becomes the Members column with empty SID
                            ' and type; at deeper levels the current group goes in Members and the
                            ' raw value in Sub-group members.
                            If intLevel = 0 Then
                                WriteGroupMembersToList(strGroupName, strGroupSID, objResult, "", "", "")
                            Else
                                'get details of toplevel
                                GetMemberDetailsForDC(objDirectoryEntry, objTopGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers)
                                strSubGroupMembers = objResult
                                WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                                strMembers = Nothing
                                strMemberSID = Nothing
                                strMemberType = Nothing
                                strSubGroupMembers = Nothing
                            End If
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateGroupMembers2")
                    End Try
                Next
            End If


            objUserList = Nothing


            ' A group with no primary-group members and no member values still gets one row: an
            ' empty member row at level 0, or a row naming the empty nested group at deeper
            ' levels.
            If bMoreElements = False Then
                If intLevel = 0 Then
                    WriteGroupMembersToList(strGroupName, strGroupSID, "", "", "", "")

                Else
                    GetMemberDetailsForDC(objDirectoryEntry, objTopGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers)
                    WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, "", strMemberType)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateGroupMembers")
        End Try

    End Function

    ''' <summary>
    ''' Searches for every object whose primaryGroupID equals pgID, on the current server when
    ''' blnIsDC is True or on mstrPDCName otherwise. It returns True only when at least one result
    ''' exists, and the caller then owns and must dispose the collection. On no results or an error
    ''' it returns False.
    ''' </summary>
    Private Function FindAllObjectsInDCWithPrimaryGroup(pgID As Integer, ByRef objSearchResultCollection As SearchResultCollection, Optional ByVal blnIsDC As Boolean = False) As Boolean

        Dim blnRetVal As Boolean = False
        Dim strActiveDSPath As String
        ' The filter for pgID = N is (&(primarygroupid=N)(objectclass=*)), which matches objects
        ' of any class with that primary group.
        Dim primaryGroupFilter As String = String.Format("(&(primarygroupid={0})(objectclass=*))", pgID)
        strActiveDSPath = Nothing

        Try


            ' The DC path searches the controller being read; the member-server path has no domain
            ' server of its own and so searches the PDC.
            If blnIsDC = True Then
                strActiveDSPath = String.Format("LDAP://{0}", mstrSrcServerName)
            Else
                strActiveDSPath = String.Format("LDAP://{0}", mstrPDCName)
            End If

            Using objEntry As DirectoryEntry = New DirectoryEntry(strActiveDSPath)

                If String.IsNullOrEmpty(mstrPassword) = False AndAlso String.IsNullOrEmpty(mstrUserName) = False Then
                    With objEntry
                        .Username = mstrUserName
                        .Password = mstrPassword
                    End With
                End If

                If Not objEntry Is Nothing Then

                    Using objSearcher As New DirectorySearcher(objEntry, primaryGroupFilter)

                        With objSearcher
                            .PageSize = 999
                        End With

                        ' FindAll runs the search now; PageSize 999 lets more results than the
                        ' server's single-page limit come back.
                        objSearchResultCollection = objSearcher.FindAll()

                        ' An empty result is disposed and set to Nothing here, so a False return
                        ' never hands back a live collection.
                        If objSearchResultCollection IsNot Nothing AndAlso objSearchResultCollection.Count > 0 Then
                            blnRetVal = True
                        ElseIf objSearchResultCollection IsNot Nothing Then
                            objSearchResultCollection.Dispose()
                            objSearchResultCollection = Nothing
                        End If

                    End Using

                End If
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateEntireDirectoryWithPrimaryGroupId")
        End Try

        Return blnRetVal
    End Function

    ''' <summary>
    ''' Binds to strADsPath and reads its name property into strAccountName. True means the bind and
    ''' read worked; any failure gives False and leaves strAccountName unchanged.
    ''' </summary>
    Private Function FindDomainNameFromAccount(strADsPath As String, strUserName As String, strPassword As String, ByRef strAccountName As String) As Boolean
        Dim blnRetValue As Boolean = False
        Dim ex As Exception

        Try
            Using objEntry As DirectoryEntry = New DirectoryEntry(strADsPath)

                If String.IsNullOrEmpty(strPassword) = False AndAlso String.IsNullOrEmpty(strUserName) = False Then
                    With objEntry
                        .Username = strUserName
                        .Password = strPassword
                    End With
                End If

                ' Reading a property forces the actual bind; creating the DirectoryEntry alone
                ' does not contact the server.
                strAccountName = CType(objEntry.Properties("name").Value, String)
                blnRetValue = True

            End Using
        Catch ex
            ' Every exception maps to False, so callers cannot tell an unreachable path from a
            ' missing name.
            blnRetValue = False
        End Try

        Return blnRetValue
    End Function

    ''' <summary>
    ''' Fills the four row strings from the entries' name properties without SID-to-name lookup. At
    ''' level 1 or deeper the current group supplies Member SID and type, and the member's name goes
    ''' into Sub-group members. At level 0 the member supplies them all.
    ''' </summary>
    Private Function GetMemberDetailsForDCEX(ByVal objOldRootGroup As DirectoryEntry, ByVal objGroupDirectoryeEntry As DirectoryEntry, ByVal objMemberDirectryEntry As DirectoryEntry, ByVal intLevel As Integer, ByRef strMembers As String, ByRef strMemberSID As String, ByRef strMemberType As String, ByRef strSubGroupMembers As String)
        Try

            ' Levels 1 and up describe a member found inside a nested group, so the nested group
            ' is what the row treats as the member.
            If intLevel >= 1 Then

                strMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objGroupDirectoryeEntry.Properties("ObjectSid").Value, Byte()), 0).Value

                If objMemberDirectryEntry IsNot Nothing Then
                    strSubGroupMembers = CType(objMemberDirectryEntry.Properties("name").Value, String)
                End If

                strMemberType = objGroupDirectoryeEntry.SchemaClassName

                If intLevel > 1 Then
                    ' Below level 1 the parent and group names are joined with a backslash, for
                    ' example G1\G2.
                    strMembers = objOldRootGroup.Properties("name").Value & "\" & objGroupDirectoryeEntry.Properties("name").Value
                Else
                    strMembers = CType(objGroupDirectoryeEntry.Properties("name").Value, String)
                End If
            Else
                'member level one
                strMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objMemberDirectryEntry.Properties("ObjectSid").Value, Byte()), 0).Value
                strSubGroupMembers = String.Empty
                strMembers = CType(objMemberDirectryEntry.Properties("name").Value, String)
                strMemberType = objMemberDirectryEntry.SchemaClassName

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetMemberDetailsForDCEX")
        End Try
    End Function

    ''' <summary>
    ''' Fills the row strings for the DC path, resolving names through ConvertSIDToAccountName on
    ''' the current server. Example: parent Administrators, group G1, member U. At level 0 the row
    ''' is U with U's SID and class; at level 1 it is G1 with G1's SID and class and U as
    ''' sub-member; at level 2, with G1 as parent and G2 as group, Members becomes "G1 -&gt; G2".
    ''' </summary>
    Private Function GetMemberDetailsForDC(ByVal objOldRootGroup As DirectoryEntry, ByVal objGroupDirectoryeEntry As DirectoryEntry, ByVal objMemberDirectryEntry As DirectoryEntry, ByVal intLevel As Integer, ByRef strMembers As String, ByRef strMemberSID As String, ByRef strMemberType As String, ByRef strSubGroupMembers As String)
        Dim memberSID As System.Security.Principal.SecurityIdentifier = Nothing
        Dim oldRootGroupSID As System.Security.Principal.SecurityIdentifier = Nothing
        Dim strMemberAccountName, strOldRootGroupAccountName, strGroupAccountName As String
        Dim groupSID As System.Security.Principal.SecurityIdentifier = Nothing

        strMemberAccountName = Nothing
        strGroupAccountName = Nothing
        strOldRootGroupAccountName = Nothing

        Try
            If objMemberDirectryEntry IsNot Nothing Then
                memberSID = New System.Security.Principal.SecurityIdentifier(CType(objMemberDirectryEntry.Properties("ObjectSid").Value, Byte()), 0)
                ' The member SID is only converted when a member entry is given; group-only rows
                ' pass Nothing.
                Utilities.ConvertSIDToAccountName(memberSID, mstrSrcServerName, strMemberAccountName)
            End If

            ' Both the current group and its parent are always resolved, even at level 0 where
            ' only the member's values are used.
            groupSID = New System.Security.Principal.SecurityIdentifier(CType(objGroupDirectoryeEntry.Properties("ObjectSid").Value, Byte()), 0)
            oldRootGroupSID = New System.Security.Principal.SecurityIdentifier(CType(objOldRootGroup.Properties("ObjectSid").Value, Byte()), 0)

            Utilities.ConvertSIDToAccountName(groupSID, mstrSrcServerName, strGroupAccountName)
            Utilities.ConvertSIDToAccountName(oldRootGroupSID, mstrSrcServerName, strOldRootGroupAccountName)

            ' From level 1 on, the member SID and type describe the nested group and the actual
            ' account moves into Sub-group members.
            If intLevel >= 1 Then

                strMemberSID = groupSID.Value

                If objMemberDirectryEntry IsNot Nothing Then
                    strSubGroupMembers = strMemberAccountName
                End If

                strMemberType = objGroupDirectoryeEntry.SchemaClassName

                If intLevel > 1 Then
                    ' The arrow form names the parent group first, so "G1 -> G2" reads as G2
                    ' inside G1.
                    strMembers = strOldRootGroupAccountName & " -> " & strGroupAccountName
                Else
                    strMembers = strGroupAccountName
                End If

            Else
                'top level
                strMemberSID = memberSID.Value
                ' Top-level rows leave Sub-group members empty, since the member sits directly in
                ' the group being reported.
                strSubGroupMembers = String.Empty
                strMembers = strMemberAccountName
                strMemberType = objMemberDirectryEntry.SchemaClassName
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetMemberDetailsForDC")
        End Try
    End Function

    ''' <summary>
    ''' Adds one row to cmemberdetailslist as an anonymous object whose properties
    ''' SaveGroupMembersInDB reads by name. Domain and server come from the current per-node fields.
    ''' Note the parameter order: members, member SID, sub-group members, then an optional member
    ''' type defaulting to "".
    ''' </summary>
    Private Sub WriteGroupMembersToList(strSrcGrpName As String, strSrcGrpSID As String, strSrcMembers As String, strSrcMemberSID As String, strSrcSubGroupMembers As String, Optional strSrcMemberType As String = "")
        Try
            With cmemberdetailslist
                ' The property names here must match those read in SaveGroupMembersInDB, because
                ' the rows are read late-bound.
                .Add(New With {.DomainName = mstrSrcDomainName, .ServerName = mstrSrcServerName, .GroupName = strSrcGrpName, .GroupSID = strSrcGrpSID, .Members = strSrcMembers, .MemberSID = strSrcMemberSID, .MemberType = strSrcMemberType, .SubGroupMembers = strSrcSubGroupMembers})
            End With
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "WriteGroupMembersToList")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the local groups of a member server over WinNT. It opens sessions to the server and
    ''' the PDC and finds the machine's SID, which must happen before any traversal. It then opens
    ''' the insert set and, for the Administrators group or every group, collects through
    ''' GetGroupMembersforMemberServer and saves the rows. Sessions are removed in Finally.
    ''' </summary>
    Private Sub GetLocalGroupMembers()
        Dim intReturnVal As Integer
        Dim objAdminsGroup As DirectoryEntry
        Dim objDirectoryContainer As DirectoryEntries
        Dim objRootEntry As DirectoryEntry
        Dim objDatabaseCon, rs As Object
        Dim strFilter As String = Nothing
        Dim strInsertSqlQuery As String = Nothing

        objDatabaseCon = Nothing
        rs = Nothing
        objRootEntry = Nothing
        Dim objMachineDirectoryEnty As DirectoryEntry = Nothing
        objAdminsGroup = Nothing
        objDirectoryContainer = Nothing


        Try
            cmemberdetailslist = New List(Of Object)

            ' Sessions to both server and PDC are opened with the node's credentials so that later
            ' WinNT and LDAP binds without explicit credentials can reach either machine.
            If String.IsNullOrEmpty(mstrPassword) = False AndAlso String.IsNullOrEmpty(mstrUserName) = False Then
                Utilities.EstablishSession(mstrSrcServerName, mstrUserName, mstrPassword, intReturnVal, 0)
                Utilities.EstablishSession(mstrPDCName, mstrUserName, mstrPassword, intReturnVal, 0)
            End If

            objProcessingDlg.SetReportItemDescription("Processing machine details...")
            objMachineDirectoryEnty = New DirectoryEntry(String.Format("WinNT://{0}", mstrSrcServerName))

            ' If no SID is found MachineSID stays Nothing, and then no nested group matches it, so
            ' every nested group takes the domain-group path.
            MachineSID = GetMachineSID(objMachineDirectoryEnty)

            objMachineDirectoryEnty = Nothing

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackEndDatabase.MSACCESS Then
                strInsertSqlQuery = "Select * from [tblGroupMembers] where 1=2"
            Else
                strInsertSqlQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & TableTimeStamp & "tblGroupMembers] Where 1=2"
            End If

            ' Without an insert set nothing is collected for this server.
            If OpenDatabaseConnectionForInsert(mstrDatabaseName, strInsertSqlQuery, rs, objDatabaseCon) = True Then

                objProcessingDlg.SetReportDescription("Collecting group details of " & mstrSrcServerName)
                objProcessingDlg.SetReportItemDescription("Please wait...")

                If IsAdminGroupOnly = True Then
                    objProcessingDlg.EnableCancelButton(True)

                    strFilter = "Administrators,Group"
                    ' The ",Group" suffix in the WinNT path restricts the bind to an object of
                    ' class Group named Administrators.
                    objAdminsGroup = New DirectoryEntry(String.Format("WinNT://{0}/{1}", mstrSrcServerName, strFilter))
                    GetGroupMembersforMemberServer(objAdminsGroup)
                    SaveGroupMembersInDB(rs)
                    cmemberdetailslist.Clear()
                Else
                    objRootEntry = New DirectoryEntry(String.Format("WinNT://{0}", mstrSrcServerName))
                    objDirectoryContainer = objRootEntry.Children
                    strFilter = "Group"
                    ' The schema filter limits enumeration of the machine's children to group
                    ' objects.
                    objDirectoryContainer.SchemaFilter.Add(strFilter)
                    objProcessingDlg.EnableCancelButton(True)


                    ' As in the DC path, each group is collected, saved and cleared before the
                    ' next one is read.
                    For Each srchRes As DirectoryEntry In objDirectoryContainer
                        ' This loop reads the cancel field directly; it changes through the dialog
                        ' event or through the refreshes done inside the recursive calls.
                        If gblnCollectionCanceled = True Then
                            GoTo closeDatabaseConn
                        End If

                        'Write Group member in database
                        GetGroupMembersforMemberServer(srchRes)
                        SaveGroupMembersInDB(rs)
                        cmemberdetailslist.Clear()
                    Next
                End If

closeDatabaseConn:
                CloseDatabaseConnectionForInsert(rs, objDatabaseCon)
            End If

            ' The buffer is dropped so no rows carry over to the next server.
            cmemberdetailslist = Nothing
            Return

        Catch ex As Exception
            WriteToLog(Err.Number, mstrSrcServerName & Space(3) & Err.Description, mstrModuleName, "GetLocalGroupMembers")
        Finally

            ' Removal happens on every exit path, including the early GoTo and errors, so sessions
            ' opened above do not outlive this server.
            objRootEntry = Nothing
            objAdminsGroup = Nothing

            ' Release session
            Utilities.RemoveSession(Me.mstrPDCName, intReturnVal)
            Utilities.RemoveSession(Me.mstrSrcServerName, intReturnVal)

        End Try
    End Sub

    ''' <summary>
    ''' Finds the machine's account-domain SID by walking its local users and taking the
    ''' AccountDomainSid of the first one that has it; SIDs without an account-domain part give
    ''' Nothing and the search moves on. It returns Nothing when the machine has no such user or an
    ''' error occurs.
    ''' </summary>
    Private Function GetMachineSID(ByVal objMachineDir As DirectoryEntry) As System.Security.Principal.SecurityIdentifier
        Dim sid As System.Security.Principal.SecurityIdentifier = Nothing
        Dim objDirectoryEntries As DirectoryEntries = Nothing

        Try
            objDirectoryEntries = objMachineDir.Children
            ' Only user objects are enumerated, because any local account's SID holds the
            ' machine's domain part.
            objDirectoryEntries.SchemaFilter.Add("user")

            For Each objUserDirectoryEntry As DirectoryEntry In objDirectoryEntries
                Dim objMineSID As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(CType(objUserDirectoryEntry.Properties("objectSID").Value, Byte()), 0)
                ' AccountDomainSid drops the final RID, leaving the part that every local account
                ' and group on that machine shares.
                sid = objMineSID.AccountDomainSid

                If sid IsNot Nothing Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetMachineSID")
        Finally
            objDirectoryEntries = Nothing
        End Try

        Return sid
    End Function

    ''' <summary>
    ''' Expands one local group of a member server: takes its SID, starts a fresh visited list and
    ''' runs GetAllMembersInGroupForMemberServer at level 0, using the WinNT entry name as the group
    ''' name.
    ''' </summary>
    Private Sub GetGroupMembersforMemberServer(ByVal objGroupEntry As DirectoryEntry)
        Dim objMachineSID As System.Security.Principal.SecurityIdentifier = Nothing

        Try
            objMachineSID = New System.Security.Principal.SecurityIdentifier(CType(objGroupEntry.Properties("ObjectSid").Value, Byte()), 0)
            m_sipmlistGroupMemberName = New List(Of String)()
            ' The group is passed as root, parent and current group, since at level 0 it plays all
            ' three roles.
            GetAllMembersInGroupForMemberServer(objGroupEntry.Name, objMachineSID.Value, objGroupEntry, objGroupEntry, objGroupEntry, 0)
            m_sipmlistGroupMemberName.Clear()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetGroupMembers")
        Finally
            objMachineSID = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Recursive WinNT expansion of a member server's local group. Members with non-account SIDs
    ''' become "Well known" rows, other accounts become rows, local nested groups recurse, and
    ''' domain groups go to GetAllMembersInGroupEX. A domain group from another domain is followed
    ''' with that domain's stored credentials and PDC. Example: local Administrators holding local
    ''' group LG with user U writes Members = LG, Sub-group members = U at level 1.
    ''' </summary>
    Private Function GetAllMembersInGroupForMemberServer(ByVal strGroupName As String, ByVal strGroupSID As String, ByVal rootDC As DirectoryEntry, ByVal objDirectoryEntry As DirectoryEntry, ByVal objTopGroup As DirectoryEntry, ByVal intLevel As Integer)
        Dim intReturnVal As Integer
        Dim strMembers As String = Nothing
        Dim blnIsConnected, bMoreElements As Boolean
        Dim tmpRootDC As DirectoryEntry
        Dim strMemberSID, tmpMasterPDCName, strMemberType, tmpDomainPassword As String
        Dim strSubGroupMembers As String = Nothing
        strMemberType = Nothing
        strMemberSID = Nothing
        bMoreElements = False
        Dim strDCName As String
        Dim strNetBiosName As String = String.Empty
        strDCName = String.Empty
        tmpMasterPDCName = String.Empty
        Dim strAdminsGroupName, strPass As String
        Dim strUser As String = String.Empty
        strPass = String.Empty
        Dim tmpDomainUserName As String = String.Empty
        tmpDomainPassword = String.Empty
        Dim tmpObjectEntry As DirectoryEntry = Nothing
        tmpRootDC = Nothing
        strAdminsGroupName = String.Empty
        Dim tmpGroupName As String
        Dim localAdminsSID As System.Security.Principal.SecurityIdentifier = Nothing
        Dim tmpGroupSID As String = String.Empty
        tmpGroupName = String.Empty
        blnIsConnected = False

        Try
            objProcessingDlg.SetReportDescription(String.Format("Collecting members in {0} group of {1}", NetworkHelper.Quotes(strGroupName), mstrSrcServerName))

            ' Stop gathering info if user has canceled
            If gblnCollectionCanceled = True Then
                ' Returns before any row is written, so a canceled group leaves no placeholder
                ' row.
                Exit Function
            End If


            ' Inputs and shared fields are saved because the domain-group branch below may replace
            ' them; they are restored after each such member.
            tmpGroupName = strGroupName
            tmpMasterPDCName = mstrPDCName
            tmpDomainUserName = mstrUserName
            tmpDomainPassword = mstrPassword
            tmpRootDC = rootDC
            tmpGroupSID = strGroupSID
            tmpObjectEntry = objTopGroup
            Dim tmpParentEntry As DirectoryEntry = objDirectoryEntry

            Dim objGroupSID As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(CType(objTopGroup.Properties("ObjectSid").Value, Byte()), 0)


            ' Same cycle guard as the DC path; a repeated group is written once with an empty
            ' Sub-group members value.
            If m_sipmlistGroupMemberName.Contains(objGroupSID.Value) = False Then
                m_sipmlistGroupMemberName.Add(objGroupSID.Value)
            Else
                GetMemberDetails(objDirectoryEntry, objTopGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, False)
                WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, "", strMemberType)
                strMembers = Nothing
                strMemberSID = Nothing
                strMemberType = Nothing
                strSubGroupMembers = Nothing
                Exit Function
            End If


            Dim objUserList As Object = Nothing
            ' The WinNT members method returns the member objects; each is wrapped in a
            ' DirectoryEntry below so its SID and class can be read.
            objUserList = objTopGroup.Invoke("members", Nothing)

            ' Any member, even one that later fails, marks the group as non-empty, so no
            ' placeholder row is added at the end.
            For Each objGroupMemberDirectoryEntry As Object In objUserList
                bMoreElements = True
                If Me.gblnCollectionCanceled = True Then
                    Exit Function
                End If

                Try

                    Dim objMemberSID As System.Security.Principal.SecurityIdentifier = Nothing

                    ' The wrapper is disposed after each member.
                    Using objGroupMemberDirectoryEnty As New DirectoryEntry(objGroupMemberDirectoryEntry)

                        objMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objGroupMemberDirectoryEnty.Properties("ObjectSid").Value, Byte()), 0)
                        objProcessingDlg.SetReportItemDescription("Processing member: " & objGroupMemberDirectoryEnty.Name)

                        ' Non-account SIDs, such as built-in principals, are labelled "Well known"
                        ' whatever their schema class.
                        If objMemberSID.IsAccountSid = False Then
                            GetMemberDetails(objDirectoryEntry, objTopGroup, objGroupMemberDirectoryEnty, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, False)
                            WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, "Well known")
                        ElseIf objMemberSID.IsAccountSid And String.Compare(objGroupMemberDirectoryEnty.SchemaClassName, "Group", True) <> 0 Then
                            GetMemberDetails(objDirectoryEntry, objTopGroup, objGroupMemberDirectoryEnty, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, False)
                            WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                        ElseIf String.Compare(objGroupMemberDirectoryEnty.SchemaClassName, "Group", True) = 0 Then
                            ' Groups are split by their SID's account-domain part: a match with
                            ' MachineSID means a group of this machine, anything else a group of a
                            ' domain.
                            objProcessingDlg.SetReportItemDescription("Processing group: " & objGroupMemberDirectoryEnty.Name)

                            ' A local group of this machine is enumerated here; a group of another domain is resolved through its domain controller
                            If objMemberSID.AccountDomainSid.Equals(MachineSID) Then
                                ' A local nested group is read through WinNT again, one level
                                ' deeper, with the current group as its parent.
                                GetAllMembersInGroupForMemberServer(strGroupName, strGroupSID, rootDC, objTopGroup, objGroupMemberDirectoryEnty, intLevel + 1)
                            Else
                                Try

                                    ' Resolves the domain group's SID to a name of the form
                                    ' DOMAIN\name, whose prefix selects the domain to query.
                                    Utilities.ConvertSIDToAccountName(objMemberSID, mstrSrcServerName, strMembers)

                                    If Not String.IsNullOrWhiteSpace(strMembers) Then

                                        ' An empty result (BUILTIN, NT AUTHORITY, this machine, or
                                        ' no backslash) never equals a real domain name, so it
                                        ' goes through the cross-domain lookup below with an empty
                                        ' name.
                                        strNetBiosName = GetDomainnamefromAccount(strMembers)

                                        ' Groups of the node's own domain keep the current PDC and
                                        ' credentials; only groups of other domains are switched
                                        ' over.
                                        If Not String.Equals(Me.mstrSrcDomainName, strNetBiosName, StringComparison.InvariantCultureIgnoreCase) Then

                                            ' Looks up stored credentials for the other domain and
                                            ' whether a connection to it is recorded; both results
                                            ' come back through ByRef arguments.
                                            ADConnectionManager.GetUserNamePasswordForDomain(strNetBiosName, strUser, strPass)

                                            ADConnectionManager.FindUserNameFromConnectionTable(strNetBiosName, strUser, blnIsConnected)

                                            ' With stored credentials the current PDC and
                                            ' credentials are replaced for the rest of this
                                            ' member's expansion.
                                            If Not String.IsNullOrEmpty(strUser) AndAlso Not String.IsNullOrEmpty(strPass) Then
                                                ' The other domain's PDC is looked up with the
                                                ' node's original credentials, because the swap
                                                ' happens only after a PDC is found.
                                                strDCName = Utilities.GetPDCName(strNetBiosName, Me.mstrUserName, Me.mstrPassword, Nothing)

                                                If Not String.IsNullOrWhiteSpace(strDCName) Then

                                                    ' These fields are read by GetAllMembersInGroupEX
                                                    ' and GetMemberDetails, which is why they are
                                                    ' swapped here and restored after the call.
                                                    Me.mstrPDCName = strDCName
                                                    Me.mstrUserName = strUser
                                                    Me.mstrPassword = strPass
                                                    Utilities.EstablishSession(strNetBiosName, Me.mstrUserName, Me.mstrPassword, intReturnVal, 0)
                                                    Utilities.EstablishSession(strDCName, Me.mstrUserName, Me.mstrPassword, intReturnVal, 0)

                                                    strAdminsGroupName = "Administrators,Group"
                                                    ' The row's group becomes the Administrators group
                                                    ' on the other domain's PDC, so rows written by
                                                    ' GetAllMembersInGroupEX carry that group's name and
                                                    ' SID as Group Name and Group SID.
                                                    rootDC = New DirectoryEntry(String.Format("WinNT://{0}/{1}", strDCName, strAdminsGroupName))

                                                    localAdminsSID = New System.Security.Principal.SecurityIdentifier(CType(rootDC.Properties("ObjectSid").Value, Byte()), 0)
                                                    strGroupSID = localAdminsSID.Value

                                                    strGroupName = rootDC.Name
                                                    objDirectoryEntry = rootDC
                                                    objTopGroup = rootDC
                                                End If
                                            ElseIf blnIsConnected Then
                                                ' For a recorded connection without stored
                                                ' credentials the credentials are blanked, so later
                                                ' binds skip the Username and Password assignment
                                                ' and use the running identity.
                                                strUser = ""
                                                strPass = ""

                                                ' As above, the PDC lookup still uses the node's
                                                ' credentials, which are blanked only after the
                                                ' lookup.
                                                strDCName = Utilities.GetPDCName(strNetBiosName, Me.mstrUserName, Me.mstrPassword, Nothing)

                                                If Not String.IsNullOrWhiteSpace(strDCName) Then

                                                    Me.mstrPDCName = strDCName
                                                    Me.mstrUserName = strUser
                                                    Me.mstrPassword = strPass
                                                    Utilities.EstablishSession(strNetBiosName, Me.mstrUserName, Me.mstrPassword, intReturnVal, 0)
                                                    Utilities.EstablishSession(strDCName, Me.mstrUserName, Me.mstrPassword, intReturnVal, 0)

                                                    strAdminsGroupName = "Administrators,Group"
                                                    rootDC = New DirectoryEntry(String.Format("WinNT://{0}/{1}", strDCName, strAdminsGroupName))

                                                    localAdminsSID = New System.Security.Principal.SecurityIdentifier(CType(rootDC.Properties("ObjectSid").Value, Byte()), 0)
                                                    strGroupSID = localAdminsSID.Value

                                                    strGroupName = rootDC.Name
                                                    objDirectoryEntry = rootDC
                                                    objTopGroup = rootDC
                                                End If
                                            End If
                                        End If
                                    End If

                                Catch ex As Exception
                                    WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateLocalGroupMembers")
                                End Try

                                ' Runs for every domain group whether or not a switch happened;
                                ' without a switch it binds to the node's own PDC, with the local
                                ' group as parent.
                                GetAllMembersInGroupEX(strGroupName, strGroupSID, rootDC, objTopGroup, objMemberSID, intLevel + 1)

                                ' Restores the inputs so the next member of this local group is
                                ' reported under the original group.
                                strGroupName = tmpGroupName
                                strGroupSID = tmpGroupSID
                                rootDC = tmpRootDC
                                objDirectoryEntry = tmpParentEntry
                                objTopGroup = tmpObjectEntry

                                ' Sessions are removed only when a different PDC was used, so the
                                ' sessions that GetLocalGroupMembers opened to the node's own PDC
                                ' stay open.
                                If Not String.Equals(mstrPDCName, tmpMasterPDCName, StringComparison.InvariantCultureIgnoreCase) Then
                                    Utilities.RemoveSession(strNetBiosName, intReturnVal)
                                    Utilities.RemoveSession(mstrPDCName, intReturnVal)
                                End If

                                ' Restores the node's PDC and credentials whether or not they were
                                ' changed.
                                mstrPDCName = tmpMasterPDCName
                                mstrUserName = tmpDomainUserName
                                mstrPassword = tmpDomainPassword
                            End If
                        End If
                    End Using

                    ' Reset after every member so a failed lookup cannot reuse the previous
                    ' member's values.
                    strMembers = Nothing
                    strSubGroupMembers = Nothing
                    strMemberType = Nothing
                    strMemberSID = Nothing
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateLocalGroupMembers1")
                End Try
            Next objGroupMemberDirectoryEntry

            ' fix for membership of empty group
            If bMoreElements = False Then
                ' Empty group: a blank row at level 0, or a row naming the nested group with an
                ' empty sub-member at deeper levels.
                If intLevel = 0 Then
                    WriteGroupMembersToList(strGroupName, strGroupSID, "", "", "", "")

                Else
                    GetMemberDetails(objDirectoryEntry, objTopGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, False)
                    WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, "", strMemberType)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateLocalGroupMembers")
        Finally
            ' Clearing locals in Finally has no effect outside this call, since none of them are
            ' ByRef.
            strMembers = Nothing
            strSubGroupMembers = Nothing
            strMemberType = Nothing
            strMemberSID = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Fills the row strings from entry names without SID lookup: property "name" when
    ''' blnIsConnected is True, else the entry's Name. At level 1 or deeper the nested group
    ''' supplies Member SID and type and the member goes into Sub-group members; at level 0 the
    ''' member supplies everything.
    ''' </summary>
    Private Function GetMemberDetailsEX(ByVal objOldRootGroup As DirectoryEntry, ByVal objGroupDirectoryeEntry As DirectoryEntry, ByVal objMemberDirectryEntry As DirectoryEntry, ByVal intLevel As Integer, ByRef strMembers As String, ByRef strMemberSID As String, ByRef strMemberType As String, ByRef strSubGroupMembers As String, Optional ByVal blnIsConnected As Boolean = False)
        Try

            If intLevel >= 1 Then

                strMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objGroupDirectoryeEntry.Properties("ObjectSid").Value, Byte()), 0).Value

                If objMemberDirectryEntry IsNot Nothing Then
                    ' The choice of name source follows the entry's provider: LDAP entries expose
                    ' "name" as a property, while WinNT entries give the plain account name
                    ' through Name.
                    If blnIsConnected = True Then
                        strSubGroupMembers = CType(objMemberDirectryEntry.Properties("name").Value, String)
                    Else
                        strSubGroupMembers = objMemberDirectryEntry.Name
                    End If
                End If

                strMemberType = objGroupDirectoryeEntry.SchemaClassName

                If intLevel > 1 Then
                    ' Below level 1 the parent and group names are joined with a backslash
                    ' regardless of blnIsConnected.
                    strMembers = objOldRootGroup.Properties("name").Value & "\" & objGroupDirectoryeEntry.Properties("name").Value
                Else
                    If blnIsConnected = True Then
                        strMembers = CType(objGroupDirectoryeEntry.Properties("name").Value, String)
                    Else
                        strMembers = objGroupDirectoryeEntry.Name
                    End If
                End If
            Else
                'member level one
                strMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objMemberDirectryEntry.Properties("ObjectSid").Value, Byte()), 0).Value
                strSubGroupMembers = String.Empty

                If blnIsConnected = True Then
                    strMembers = CType(objMemberDirectryEntry.Properties("name").Value, String)
                Else
                    strMembers = objMemberDirectryEntry.Name
                End If

                strMemberType = objMemberDirectryEntry.SchemaClassName
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetMemberDetailsEX")
        End Try
    End Function

    ''' <summary>
    ''' Fills the row strings for the member-server path by converting SIDs to account names.
    ''' blnIsConnected selects the machine that resolves them: mstrPDCName for entries found in the
    ''' domain, mstrSrcServerName otherwise. The level rules match GetMemberDetailsForDC, with
    ''' "parent -&gt; group" below level 1.
    ''' </summary>
    Private Function GetMemberDetails(ByVal objOldRootGroup As DirectoryEntry, ByVal objTopGroup As DirectoryEntry, ByVal objMember As DirectoryEntry, ByVal intLevel As Integer, ByRef strMembers As String, ByRef strMemberSID As String, ByRef strMemberType As String, ByRef strSubGroupMembers As String, Optional ByVal blnIsConnected As Boolean = False)
        Dim objMemberSID As System.Security.Principal.SecurityIdentifier = Nothing
        Dim oldRootGroupSID As System.Security.Principal.SecurityIdentifier = Nothing
        Dim strMemberaccountName, strOldRootGroupAccountName, strGroupAccountName As String
        Dim localGroupSID As System.Security.Principal.SecurityIdentifier = Nothing

        strMemberaccountName = Nothing
        strGroupAccountName = Nothing
        strOldRootGroupAccountName = Nothing

        Try

            ' Levels 1 and up always take the group's SID as Member SID, so the nested group is
            ' the member in the row.
            If intLevel >= 1 Then
                localGroupSID = New System.Security.Principal.SecurityIdentifier(CType(objTopGroup.Properties("ObjectSid").Value, Byte()), 0)
                strMemberSID = localGroupSID.Value

                If objMember IsNot Nothing Then
                    objMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objMember.Properties("ObjectSid").Value, Byte()), 0)

                    ' Members found on the PDC are resolved there, because the member server may
                    ' not be able to resolve accounts of another domain.
                    If blnIsConnected = True Then
                        Utilities.ConvertSIDToAccountName(objMemberSID, mstrPDCName, strMemberaccountName)
                        strSubGroupMembers = strMemberaccountName
                    Else
                        Utilities.ConvertSIDToAccountName(objMemberSID, mstrSrcServerName, strMemberaccountName)
                        strSubGroupMembers = strMemberaccountName
                    End If
                End If

                strMemberType = objTopGroup.SchemaClassName

                ' The parent group's SID is only read when there is a parent level to show, for
                ' example "Administrators -> G1" at level 2.
                If intLevel > 1 Then
                    oldRootGroupSID = New System.Security.Principal.SecurityIdentifier(CType(objOldRootGroup.Properties("ObjectSid").Value, Byte()), 0)

                    If blnIsConnected = True Then
                        Utilities.ConvertSIDToAccountName(oldRootGroupSID, mstrPDCName, strOldRootGroupAccountName)
                        Utilities.ConvertSIDToAccountName(localGroupSID, mstrPDCName, strGroupAccountName)
                    Else
                        Utilities.ConvertSIDToAccountName(oldRootGroupSID, mstrSrcServerName, strOldRootGroupAccountName)
                        Utilities.ConvertSIDToAccountName(localGroupSID, mstrSrcServerName, strGroupAccountName)
                    End If

                    strMembers = strOldRootGroupAccountName & " -> " & strGroupAccountName
                Else
                    If blnIsConnected = True Then
                        Utilities.ConvertSIDToAccountName(localGroupSID, mstrPDCName, strGroupAccountName)
                        strMembers = strGroupAccountName
                    Else
                        Utilities.ConvertSIDToAccountName(localGroupSID, mstrSrcServerName, strGroupAccountName)
                        strMembers = strGroupAccountName
                    End If
                End If
            Else
                'member level one
                objMemberSID = New System.Security.Principal.SecurityIdentifier(CType(objMember.Properties("ObjectSid").Value, Byte()), 0)
                ' Top-level names are always resolved on the member server, since the member sits
                ' directly in a local group.
                strMemberSID = objMemberSID.Value
                strSubGroupMembers = String.Empty
                Utilities.ConvertSIDToAccountName(objMemberSID, mstrSrcServerName, strMemberaccountName)
                strMembers = strMemberaccountName
                strMemberType = objMember.SchemaClassName

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetMemberDetails")
        End Try
    End Function

    ''' <summary>
    ''' Expands a domain group met on a member server, bound on the PDC by SID. It writes
    ''' primary-group members, then member-attribute values, recursing into nested domain groups; an
    ''' empty group gets one row. If the group cannot be bound, it writes a single row naming the
    ''' group, with type "Group" and names resolved on the member server.
    ''' </summary>
    Private Function GetAllMembersInGroupEX(ByVal strGroupName As String, ByVal strGroupSID As String, ByVal rootDC As DirectoryEntry, ByVal objDirectoryEntry As DirectoryEntry, ByVal objGroupSID As System.Security.Principal.SecurityIdentifier, ByVal intLevel As Integer)
        Dim strMembers As String
        Dim bMoreElements As Boolean
        Dim integerPrimaryGroupID As Integer
        Dim objMemberDirectoryProperty As Object
        Dim objSearchResultCollection As SearchResultCollection
        Dim strMemberSID As String
        Dim tmpObjectEntryPath As String = Nothing
        objMemberDirectoryProperty = Nothing
        strMembers = Nothing
        Dim strAccountName, strMemberType As String
        Dim strSubGroupMembers As String = Nothing
        strMemberType = Nothing
        strMemberSID = Nothing
        strAccountName = Nothing
        bMoreElements = False
        objSearchResultCollection = Nothing

        Try
            ' Stop gathering info if user has canceled
            If gblnCollectionCanceled = True Then
                ' A cancel returns before any row, so canceled branches leave nothing partial for
                ' this group.
                Exit Function
            End If

            ' Shares the visited list with the WinNT traversal of the same top-level group, so a
            ' group reached through both paths is expanded only once.
            If m_sipmlistGroupMemberName.Contains(objGroupSID.Value) = False Then
                m_sipmlistGroupMemberName.Add(objGroupSID.Value)
            Else
                ' The <SID=…> form binds to an object by its SID alone, with no need to know its
                ' distinguished name.
                tmpObjectEntryPath = String.Format("LDAP://{0}/<SID={1}>", mstrPDCName, objGroupSID.Value)

                Using objGroupEntry As DirectoryEntry = New DirectoryEntry(tmpObjectEntryPath)

                    If String.IsNullOrEmpty(mstrPassword) = False AndAlso String.IsNullOrEmpty(mstrUserName) = False Then
                        With objGroupEntry
                            .Username = mstrUserName
                            .Password = mstrPassword
                        End With
                    End If

                    ' A repeat visit writes one row describing the group through the member
                    ' server, then returns without expanding.
                    GetMemberDetails(objDirectoryEntry, objGroupEntry, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, False)
                    WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                End Using

                strMembers = Nothing
                strMemberSID = Nothing
                strMemberType = Nothing
                strSubGroupMembers = Nothing
                tmpObjectEntryPath = ""
                Exit Function
            End If

            'Prepare a dir entry to the PDC to find primary group ID
            tmpObjectEntryPath = String.Format("LDAP://{0}/<SID={1}>", mstrPDCName, objGroupSID.Value)

            ' The entry is disposed when this call ends; nested calls bind their own entries.
            Using objRootGroup As DirectoryEntry = New DirectoryEntry(tmpObjectEntryPath)

                If String.IsNullOrEmpty(mstrPassword) = False AndAlso String.IsNullOrEmpty(mstrUserName) = False Then
                    With objRootGroup
                        .Username = mstrUserName
                        .Password = mstrPassword
                    End With
                End If

                ' This overload only tests whether the SID path can be bound; the name it reads is
                ' discarded.
                If FindDomainNameFromAccount(objRootGroup, mstrUserName, mstrPassword) = True Then
                    'First find out primary group of Group
                    objRootGroup.RefreshCache(New String() {"primaryGroupToken"})
                    ' primaryGroupToken must be refreshed into the cache before it can be read, as
                    ' in the DC path.
                    integerPrimaryGroupID = objRootGroup.Properties("primaryGroupToken").Value

                    ' Searches on the PDC (blnIsDC False) for accounts whose primary group is this
                    ' group, which the member attribute does not list.
                    If FindAllObjectsInDCWithPrimaryGroup(integerPrimaryGroupID, objSearchResultCollection, False) = True Then
                        bMoreElements = True
                        Using objSRCollection As SearchResultCollection = objSearchResultCollection

                            For Each objSR As SearchResult In objSearchResultCollection
                                ' Stop gathering info if user has canceled
                                If Me.gblnCollectionCanceled = True Then
                                    Exit Function
                                End If

                                Try
                                    Using objPrimaryGroupMember As DirectoryEntry = objSR.GetDirectoryEntry()
                                        ' Passes True so the names of PDC-found members are
                                        ' resolved on the PDC.
                                        GetMemberDetails(objDirectoryEntry, objRootGroup, objPrimaryGroupMember, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, True)

                                        objProcessingDlg.SetReportItemDescription("Processing member: " & strSubGroupMembers)
                                        WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                                        strMembers = Nothing
                                        strMemberSID = Nothing
                                        strMemberType = Nothing
                                        strSubGroupMembers = Nothing
                                    End Using

                                Catch ex As Exception
                                    WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateDomainGroupMembersForMemberServers1")
                                End Try
                            Next
                        End Using

                    End If

                    'Enumerate members of group
                    objMemberDirectoryProperty = objRootGroup.Properties("member")

                    If objMemberDirectoryProperty IsNot Nothing Then
                        ' Each value is a distinguished name resolved relative to the PDC.
                        For Each objResult As Object In objMemberDirectoryProperty
                            bMoreElements = True

                            If Me.gblnCollectionCanceled = True Then
                                Exit Function
                            End If

                            Try
                                ' A failed bind sends the member to the Else branch, which records
                                ' the raw value.
                                If FindDomainNameFromAccount(String.Format("LDAP://{0}/{1}", mstrPDCName, objResult), mstrUserName, mstrPassword, strAccountName) = True Then

                                    Using objGroupMemberDirectryEntry As DirectoryEntry = New DirectoryEntry(String.Format("LDAP://{0}/{1}", mstrPDCName, objResult))

                                        If String.IsNullOrEmpty(mstrPassword) = False AndAlso String.IsNullOrEmpty(mstrUserName) = False Then
                                            With objGroupMemberDirectryEntry
                                                .Username = mstrUserName
                                                .Password = mstrPassword
                                            End With
                                        End If

                                        ' Nested domain groups recurse one level deeper with this
                                        ' group as the parent, identified by their own SID.
                                        If String.Compare(objGroupMemberDirectryEntry.SchemaClassName, "Group", True) = 0 Then
                                            objProcessingDlg.SetReportItemDescription("Processing group: " & strAccountName)
                                            ' Continue skips the row for the nested group itself;
                                            ' its own pass writes its rows, or a placeholder if it
                                            ' is empty.
                                            GetAllMembersInGroupEX(strGroupName, strGroupSID, rootDC, objRootGroup, New System.Security.Principal.SecurityIdentifier(CType(objGroupMemberDirectryEntry.Properties("ObjectSid").Value, Byte()), 0), intLevel + 1)
                                            'proceed with next member
                                            Continue For
                                        End If

                                        objProcessingDlg.SetReportItemDescription("Processing member: " & strAccountName)
                                        GetMemberDetails(objDirectoryEntry, objRootGroup, objGroupMemberDirectryEntry, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, True)
                                        WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                                        strMembers = Nothing
                                        strMemberSID = Nothing
                                        strMemberType = Nothing
                                        strSubGroupMembers = Nothing
                                    End Using

                                Else
                                    objProcessingDlg.SetReportItemDescription("Processing member: " & objResult)
                                    ' An unresolvable member is written with the group's details,
                                    ' the raw value as sub-member and an empty member type.
                                    GetMemberDetails(objDirectoryEntry, objRootGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, True)
                                    strSubGroupMembers = objResult
                                    strMemberType = ""
                                    WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                                End If
                            Catch ex As Exception
                                WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateDomainGroupMembersForMemberServers2")
                            End Try
                        Next
                    End If

                    objMemberDirectoryProperty = Nothing

                    ' Empty domain group: one row naming the group, with no sub-member.
                    If bMoreElements = False Then
                        'get details of top level group
                        GetMemberDetails(objDirectoryEntry, objRootGroup, Nothing, intLevel, strMembers, strMemberSID, strMemberType, strSubGroupMembers, True)
                        WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, "", strMemberType)
                    End If
                Else
                    ' Fallback for a group that cannot be bound on the PDC: the row names the
                    ' group itself and uses "Group" as its type.
                    strSubGroupMembers = ""
                    strMemberType = "Group"
                    strMemberSID = objGroupSID.Value

                    ' Below level 1 the parent's name comes first, for example "LG ->
                    ' DomainGroup", with both names resolved on the member server.
                    If intLevel > 1 Then
                        Dim strParentAccountName As String = Nothing
                        Dim strGroupAccountName As String = Nothing
                        Utilities.ConvertSIDToAccountName(New System.Security.Principal.SecurityIdentifier(CType(objDirectoryEntry.Properties("ObjectSid").Value, Byte()), 0), mstrSrcServerName, strParentAccountName)
                        Utilities.ConvertSIDToAccountName(objGroupSID, mstrSrcServerName, strGroupAccountName)
                        strMembers = strParentAccountName & " -> " & strGroupAccountName
                    Else
                        Utilities.ConvertSIDToAccountName(objGroupSID, mstrSrcServerName, strMembers)
                    End If

                    WriteGroupMembersToList(strGroupName, strGroupSID, strMembers, strMemberSID, strSubGroupMembers, strMemberType)
                End If

            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateDomainGroupMembersForMemberServers")
        End Try

    End Function

    ''' <summary>
    ''' Applies the credentials to the given entry when both are present and returns True if its
    ''' name property can be read, so it serves as a bind check for an entry that already exists.
    ''' </summary>
    Private Function FindDomainNameFromAccount(objEntry As DirectoryEntry, strUserName As String, strPassword As String) As Boolean
        Dim blnRetValue As Boolean = False
        Dim strAccountName As String = Nothing
        Dim ex As Exception

        Try

            If String.IsNullOrEmpty(strPassword) = False AndAlso String.IsNullOrEmpty(strUserName) = False Then
                With objEntry
                    .Username = strUserName
                    .Password = strPassword
                End With
            End If

            strAccountName = CType(objEntry.Properties("name").Value, String)
            blnRetValue = True

        Catch ex
            blnRetValue = False
        End Try

        Return blnRetValue
    End Function

    ''' <summary>
    ''' Sets the shared cancel flag as soon as the dialog raises its cancel event; the loops see it
    ''' at their next check.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        gblnCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Writes one status row per selected domain, keyed by DomainName, and per selected server,
    ''' keyed by ServerName; every row gets the same status and time.
    ''' </summary>
    Private Sub UpdateBuiltInStatus(status As String, time As String)
        'Writes the status of the report of each selected domain and server in tblstatus table
        Try

            ' Nothing or empty lists are skipped, so a run with only servers writes no domain
            ' rows.
            If Not IsNothing(gLstSelectedDomainDetails) AndAlso gLstSelectedDomainDetails.Count > 0 Then
                For Each objDomainentryDetails As Object In gLstSelectedDomainDetails
                    UpdateBuiltinGroupReportStatus(objDomainentryDetails.DomainName, mstrReportId, mstrDatabaseName, status, time)
                Next
            End If


            If Not IsNothing(gLstSelectedServerDetails) AndAlso gLstSelectedServerDetails.Count > 0 Then
                For Each objserverentryDetails As Object In gLstSelectedServerDetails
                    UpdateBuiltinGroupReportStatus(objserverentryDetails.ServerName, mstrReportId, mstrDatabaseName, status, time)
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "UpdateSharesReportStatus")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row (source, report id, status, time) into tblstatus using the active back end:
    ''' MSACCESS opens its own ADO connection from the database path, while MSSQL uses
    ''' OpenDBConnectionEx and a table name built from the prefix and TableTimeStamp. Errors are
    ''' logged and the connection is closed in Finally.
    ''' </summary>
    Private Sub UpdateBuiltinGroupReportStatus(ByRef vSrcName As Object, ByRef vReportName As String, ByRef vDatabaseName As Object, ByRef vStatus As String, Optional ByVal vTime As String = Nothing)
        Dim objStatusDBCon As Object = Nothing
        Dim objStatusRS As Object = Nothing
        Dim strReportName As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackEndDatabase.MSACCESS Then
                ' A new connection per status row keeps this insert apart from the group-member
                ' insert set.
                objStatusDBCon = CreateObject("ADODB.Connection")
                objStatusDBCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & vDatabaseName)
                strReportName = vReportName
                ' Every value goes through EscapeSqlText, so a single quote inside a name cannot
                ' end the string literal early.
                objStatusDBCon.Execute("insert into tblstatus ([Src], [ReportName], [ReportStatus],[ReportDate]) values('" & EscapeSqlText(vSrcName) & "','" & EscapeSqlText(strReportName) & "','" & EscapeSqlText(vStatus) & "','" & EscapeSqlText(vTime) & "')", , adExecuteNoRecords)
                objStatusDBCon.Close()
                objStatusDBCon = Nothing
                Return
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackEndDatabase.MSSQL Then
                ' If the SQL connection cannot be opened, no status row is written and nothing is
                ' logged.
                If OpenDBConnectionEx(objStatusDBCon, vDatabaseName) = True Then
                    strReportName = vReportName
                    ' The SQL table name gets the same prefix and TableTimeStamp as the member
                    ' table, so a run's status rows sit beside its data.
                    objStatusDBCon.Execute("insert into [" & ADConnectionManager.GetSQLTablesName() & TableTimeStamp & "tblstatus] ([Src], [ReportName], [ReportStatus],[ReportDate]) values('" & EscapeSqlText(vSrcName) & "','" & EscapeSqlText(strReportName) & "','" & EscapeSqlText(vStatus) & "','" & EscapeSqlText(vTime) & "')", , adExecuteNoRecords)
                    CloseDBConnectionEx(objStatusDBCon)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "SetBuiltinReportStatus")
        Finally
            ' Closes a connection that an error left open; ADO State 0 means closed, so Close is
            ' only called on an open connection.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackEndDatabase.MSACCESS Then
                If objStatusDBCon IsNot Nothing AndAlso objStatusDBCon.State <> 0 Then objStatusDBCon.Close()
                objStatusDBCon = Nothing
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackEndDatabase.MSSQL Then
                CloseDBConnectionEx(objStatusDBCon)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes a value usable inside a single-quoted SQL literal. Nothing or DBNull becomes "", and
    ''' every single quote is doubled, so "it's" becomes "it''s".
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(value.ToString(), "'", "''")
    End Function

    ''' <summary>
    ''' Returns the part of DOMAIN\name before the backslash, for example "DOMAINA\Staff" gives
    ''' "DOMAINA". BUILTIN, NT AUTHORITY and this machine's own name give "", as does a name with no
    ''' backslash or with one in first position.
    ''' </summary>
    Private Function GetDomainnamefromAccount(ByVal strAccountName As String) As String
        Dim strDomainName As String = String.Empty

        Try
            ' IndexOf > 0 requires a backslash after at least one character, so "\name" yields no
            ' domain.
            If strAccountName.IndexOf("\") > 0 Then
                Dim arrAccountParts() As String = Split(strAccountName, "\")
                strDomainName = arrAccountParts(0)
            End If

            ' These prefixes are not domains the code could bind to, so they are blanked and
            ' compared case-insensitively.
            If String.Equals("BUILTIN", strDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                strDomainName = ""
            ElseIf String.Equals("NT AUTHORITY", strDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                strDomainName = ""
            ElseIf String.Equals(Environment.MachineName, strDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                strDomainName = ""
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetDomainnamefromAccount")
        End Try

        Return strDomainName
    End Function

    ''' <summary>
    ''' Background version of the schedule-mode collection in PrepareReport: domains first, then
    ''' servers unless a cancel was seen. Status rows are left to RunWorkerCompleted.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mBackGroundWorker.DoWork
        ' Stores the worker that raised DoWork, so the flags below are set on the running
        ' instance.
        Me.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        Me.mBackGroundWorker.WorkerReportsProgress = True
        Me.mBackGroundWorker.WorkerSupportsCancellation = True

        ' A cancel requested before the work starts marks collection as canceled without reading
        ' any node.
        If Me.mBackGroundWorker.CancellationPending = True Then
            Me.gblnCollectionCanceled = True
        Else
            ' Same order and skip rules as the inline path, so both modes produce the same rows.
            If gLstSelectedDomainDetails IsNot Nothing Then
                If gLstSelectedDomainDetails.Count > 0 Then
                    ProcessSelectedNodeDetails(gLstSelectedDomainDetails, True)
                End If
            End If

            If gLstSelectedServerDetails IsNot Nothing Then
                If gLstSelectedServerDetails.Count > 0 Then
                    If Me.gblnCollectionCanceled = False Then
                        ProcessSelectedNodeDetails(gLstSelectedServerDetails, False)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the worker finishes. It closes the dialog and, unless the worker reports
    ''' Cancelled, writes "D" for a finished run or "C" when the cancel flag was set.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim blnCollectionCompleted As Boolean
        Dim objSitesResults As Object = Nothing
        Dim objJunc As Object = Nothing
        Dim strExecutedTime As String = String.Empty
        blnCollectionCompleted = False

        ' A worker reported as Cancelled writes no status rows at all, unlike a run stopped
        ' through the dialog's cancel flag.
        If e.Cancelled = True Then
            objProcessingDlg.CloseDialog()
        Else
            objProcessingDlg.CloseDialog()

            If Me.gblnCollectionCanceled = False Then
                blnCollectionCompleted = True
            End If

            ' Same status rule as the schedule-mode path: "D" unless the cancel flag is set, then
            ' "C".
            Dim status As String = "D"
            If blnCollectionCompleted = False Then status = "C"
            strExecutedTime = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            UpdateBuiltInStatus(status, strExecutedTime)
        End If

    End Sub

End Class
