' Collects user, group-membership and user-right data from a Windows host or domain and appends it
' as rows to report tables in an Access or server database. CollectData stores the target and
' shows a modal progress dialog. PrepareReport then runs the collector chosen by the tab name,
' either on a BackgroundWorker when interactive or inline in schedule mode, and records a done or
' cancelled status. Local hosts are read through the WinNT provider, AccountManagement or
' NetUserGetInfo, domain controllers through AccountManagement and LDAP, and rights through the
' LSA API. Host, credentials, database and tab name are shared through fields that must be set
' before a collector runs.
Imports System.Globalization
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

''' <summary>
''' The m-prefixed host, credential, database, tab, report ID and flag fields used throughout are
''' filled by the properties and by CollectData before any collector runs. Every collector reads
''' those fields rather than taking the target as parameters, so they must be in place first.
''' </summary>
Public Class User
    Inherits SELLETOCommon.DataCollectionBase
    ''' <summary>
    ''' Module name written with every log and error entry, so entries from this class can be told
    ''' apart from those of other collectors.
    ''' </summary>
    Private Const Const_module As String = "UserDataCom"
    ''' <summary>
    ''' Declared WithEvents so the dialog's cancel event reaches
    ''' objProcessingDlg_ReportCollectionCanceled. A new dialog is created on each CollectData call,
    ''' and every collector reports progress and reads cancellation through it, so a collector
    ''' called without CollectData has no dialog to use.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Only its progress and cancellation settings are touched in this class; the worker that
    ''' actually runs a collection is the shared one on ProcessingDialog, created in PrepareReport.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    Private mDomName As String
    Private mConnectionMGRObject As Object
    ''' <summary>
    ''' Holds the name of the group currently being written by EnumerateGroups, for the progress
    ''' text shown while its members are read.
    ''' </summary>
    Private mstrGroupName As String = String.Empty
    ''' <summary>
    ''' Number of domain controller names, copied from DomainDcNames before domain user details are
    ''' collected. A value above one makes GetAdditionalUserInfo hand the list to a helper for the
    ''' last logon instead of reading it from a single entry.
    ''' </summary>
    Private DomainsCount As Integer
    ''' <summary>
    ''' Account expiry value that GetUserInfo treats as an account that never expires, writing Never
    ''' expires instead of a converted date.
    ''' </summary>
    Private Const TIMEQ_FOREVER As Decimal = -1

    ''' <summary>
    ''' Gets the domain DC names.
    ''' </summary>
    ''' <value>The domain DC names.</value>
    Public Property DomainDcNames As List(Of String) = Nothing

    Public Property EnumMode As Integer

    ''' <summary>
    ''' Chooses between the domain controller collectors, which use a Domain context and LDAP, and
    ''' the local-host collectors, which use the WinNT provider, in both copies of the tab dispatch.
    ''' </summary>
    Public Property IsDc As Boolean

    Public WriteOnly Property ConnectionMGRObject As Object
        Set(value As Object)
            mConnectionMGRObject = value
        End Set
    End Property

    ''' <summary>
    ''' The setter also copies the path into GlobalVariables.gstrAppPath, so code reading that
    ''' global sees the same folder that CurrentPath builds on.
    ''' </summary>
    Public Property AppPath As String
        Get
            Return mstrAppPath
        End Get
        Set(value As String)
            mstrAppPath = value
            GlobalVariables.gstrAppPath = value
        End Set
    End Property

    ''' <summary>
    ''' These write-only setters go straight into the shared fields that the collectors read. They
    ''' must be set before CollectData, which itself overwrites only host, domain, report database
    ''' and tab name.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName As String
        Set(value As String)
            mstrErrorLogFile = value
        End Set
    End Property

    Public WriteOnly Property HostName As String
        Set(value As String)
            mstrHostName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsPassword As String
        Set(value As String)
            mstrPassword = value
        End Set
    End Property

    Public WriteOnly Property DomainName As String
        Set(value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' User name and password are used only as a pair: each collector binds with them when both are
    ''' non-empty and falls back to the current process identity when either is missing.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser As String
        Set(value As String)
            mstrUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the application folder and a file name, adding a backslash only when the folder lacks
    ''' one: C:\App with x.log, or C:\App\ with x.log, both give C:\App\x.log. The ByRef parameter
    ''' is only read.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        Return mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    Public Property IsInteractive As String

    ''' <summary>
    ''' Entry point for one report tab. The optional GstrTab overrides TabName for the two user
    ''' tabs, so Users-Status becomes Status and Users-Logon becomes Logon, which the dispatch then
    ''' handles like General. The call blocks in ShowDialog until the dialog closes.
    ''' </summary>
    Public Sub CollectData(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String,
                           ByVal DomainName As String, Optional ByVal GstrTab As String = "")
        On Error GoTo L0

        If GstrTab = "Users-Status" Then
            TabName = "Status"
        ElseIf GstrTab = "Users-Logon" Then
            TabName = "Logon"
        End If

        ' Stores the target in the shared fields before the dialog opens, since every collector
        ' reads them rather than taking parameters.
        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        mstrDomainName = DomainName

        'Below Inline statements are to be done to enable progress bar
        objProcessingDlg = New ProcessingDialog
        Dim MyProgressDlg As New MyProgressClass
        objProcessingDlg.ProgressDialog = MyProgressDlg
        ' The dialog is given this object so it can call back into PrepareReport once it is shown.
        objProcessingDlg.DataCollectorObject = Me
        ' An IsInteractive value of exactly N selects schedule mode, where PrepareReport runs the
        ' collector inline instead of on a BackgroundWorker; any other value, including nothing,
        ' counts as interactive.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but disabled; each collector enables it once its recordsets
        ' are open, so a cancel cannot arrive before there is a loop to stop.
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        ' Reached only after ShowDialog returns, so the progress form is released once the dialog
        ' has closed and the collection is over.
        MyProgressDlg.Dispose()
        Exit Sub
L0:
        ' A setup error is logged under CollectData and the method returns without a status row
        ' being written.
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "CollectData")
    End Sub

    ''' <summary>
    ''' Calls functions to collect user related information. This function gets called from the processing dialog's
    ''' thread. The report collection is handled within the thread.
    ''' </summary>
    Public Sub PrepareReport()
        ' Runs in one of two modes. Interactive: the dispatch runs in BackGroundWorker1_DoWork and
        ' the status is written by BackgroundWorker1_RunWorkerCompleted, so this method returns as
        ' soon as the worker starts. Schedule mode: the same dispatch runs here on the calling
        ' thread, then the dialog closes and the status is written before returning.
        Try
            Dim strDateTime As String = String.Empty
            ' Cancel and the progress bar stay off while the collector prepares; collectors enable
            ' cancel after their recordsets open and decide themselves whether a bar is shown.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.ShowProgressBar(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            If objProcessingDlg.IsScheduleMode = False Then
                ' Each interactive run gets a fresh worker in the shared ProcessingDialog field,
                ' so the DoWork and completion handlers attached here belong to this run only.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf BackGroundWorker1_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf BackgroundWorker1_RunWorkerCompleted
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                Dim mthreadSub As New MyProgressClass
                If mthreadSub.InvokeRequired Then
                    mthreadSub.Invoke(New System.Windows.Forms.MethodInvoker(Sub() mthreadSub = New MyProgressClass))
                Else
                    mthreadSub = New MyProgressClass
                End If

            Else
                ' Tab dispatch, repeated in BackGroundWorker1_DoWork: General, Status and Logon
                ' collect user details, Privileges collects user rights, User-Groups lists users
                ' with their groups and Group-Members lists groups with their members. IsDc picks
                ' the domain or local collector. Any other tab name collects nothing but still
                ' gets a status row.
                Select Case mstrTabName
                    Case "General", "Status", "Logon"
                        If IsDc = False Then
                            GetUserGeneralDetailsDir()
                        Else
                            ' DomainDcNames must be set before a domain user-detail run, since its
                            ' count is read here and decides how GetAdditionalUserInfo gets the
                            ' last logon.
                            DomainsCount = DomainDcNames.Count
                            objProcessingDlg.ShowProgressBar(False)
                            GetUserDetailsFromDC(mstrUserName, mstrPassword)
                        End If
                    Case "Privileges"
                        CollectPrivileges()
                    Case "User-Groups"
                        If IsDc = False Then
                            GetLocalUsersDir()
                        Else
                            objProcessingDlg.ShowProgressBar(False)
                            GetUsersFromDC(mstrUserName, mstrPassword)
                        End If
                    Case "Group-Members"
                        If IsDc = False Then
                            GetLocalGroupsDir()
                        Else
                            CollectGroups()
                        End If
                End Select

                ' The dialog is closed only after the collector returns, so ShowDialog in
                ' CollectData stays blocked for the whole schedule-mode run.
                objProcessingDlg.CloseDialog()
                ' Status is D when the complete flag is set, which this code does only if no
                ' cancel was seen, and C otherwise; a cancel part way through a loop leaves the
                ' flag false and records C.
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If
                Dim collectionStatus As String = "D"
                If mblnReportCollectionComplete = False Then
                    collectionStatus = "C"
                End If
                ' Finish time text: two-digit day, abbreviated month name, four-digit year and a
                ' 12-hour clock with AM/PM designator, in the current culture.
                strDateTime = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
                ' The status row is keyed by the host with a leading double backslash, report ID,
                ' tab, report database, the Users report type and TimeStamp.
                Call ReportHelper.SetReportCollectionStatus("", "\\" & mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, collectionStatus, "Users", TimeStamp, strDateTime)
            End If
        Catch ex As Exception
            'if any error in report preparation
            SELLETOCommon.mGlob.WriteToLog(Err.Number, ex.Message, Const_module, "PrepareReport")
        End Try
Cont:
        ' Runs on every exit from the method, including after a logged error, since the handler
        ' falls through to it.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
    End Sub

    'it will raise the event when cancel is click inside progress bar
    Private Sub objProcessingDlg_ReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' Only loops that test this field directly stop on it; loops that copy
        ' objProcessingDlg.mblnCollectionCanceled into it on each pass replace it with the
        ' dialog's own value.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Writes one tblUserMain row per local account found through AccountManagement on a Machine
    ''' context, with the columns of GetUserGeneralDetailsDir plus User Type, E-mail and
    ''' Distinguished Name.
    ''' </summary>
    Public Sub GetUserGeneralDetails()
        Dim ctx As PrincipalContext
        Dim searcher As PrincipalSearcher
        Dim PsResults As PrincipalSearchResult(Of Principal)
        Dim cnt As Long
        Dim lngTotal As Long
        Dim strSQL As String = String.Empty
        Dim strTempSQL As String = String.Empty
        Dim ObjDBConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnIsSuccess As Boolean = False
        Dim blnReturn As Boolean = False
        Dim blnReturn1 As Boolean = False
        Dim objPassword As Object = Nothing

        Dim userPrin As UserPrincipal
        Dim searchentry As UserPrincipal

        Try
            'To enumerate filtered users
            Dim blnPasswordEmpty As Boolean = False
            ' When stored binding options exist for the domain, the per-domain user name and
            ' password replace the configured ones in the shared fields, so any later method on
            ' this object uses them too.
            If SELLETOCommon.ADConnectionManager.GetBindingOptions(mstrDomainName, blnPasswordEmpty, Nothing) Then
                Dim strUser As String = mstrUserName
                Dim strPassword As String = mstrPassword
                SELLETOCommon.ADConnectionManager.GetUserNamePasswordForDomain(mstrDomainName, strUser, strPassword)
                mstrPassword = strPassword
                mstrUserName = strUser
            End If

            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                ctx = New PrincipalContext(ContextType.Machine, mstrHostName, mstrUserName, mstrPassword)
            Else
                ctx = New PrincipalContext(ContextType.Machine, mstrHostName)
            End If

            ' An empty UserPrincipal on the context acts as a query by example that matches every
            ' user account on the machine.
            userPrin = New UserPrincipal(ctx)

            searcher = New PrincipalSearcher(userPrin)
            PsResults = searcher.FindAll
            ' The total sets the progress bar scale; the counter below advances by one per written
            ' row, so a cancelled run stops short of the maximum.
            lngTotal = PsResults.LongCount
            objProcessingDlg.SetMaxProgressBarValue(lngTotal)
            If Not (PsResults Is Nothing) Then
                'if back end database is ms access
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    ' The filter 1=2 matches no rows, so the recordset opens empty with just the
                    ' table's columns, ready for AddNew. Access uses the bare table name.
                    strSQL = "Select * from [tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    ' The server back end prefixes the table name with a value built from the
                    ' Users report and TimeStamp, so rows go to that run's table set.
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        ' Access opens a dynamic, pessimistically locked client-side recordset;
                        ' the server back end uses the Ex variants. The close calls further down
                        ' must use the same back end as the open.
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn,
                        SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic,
                        SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic,
                        SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    End If

                    ' Rows are written only if the recordset opened; the recordset is closed
                    ' either way below, and the connection after that.
                    If blnReturn = True Then
                        objProcessingDlg.EnableCancelButton(True)
                        Dim intCounter As Integer
                        For Each searchentry In PsResults
                            ' Tests the field set by the cancel event directly, unlike the Dir
                            ' collectors that copy the dialog's flag on each pass.
                            If mblnReportCollectionCanceled = True Then
                                Exit For
                            End If
                            objRS.AddNew()

                            ' Host column values carry a leading double backslash, the same form
                            ' used in the status row.
                            objRS("Host Name") = "\\" & mstrHostName
                            ' SamAccountName is the logon name; the domain collector writes Name
                            ' into this column instead.
                            objRS("User Name") = searchentry.SamAccountName
                            objRS("Full Name") = searchentry.DisplayName
                            objRS("Description") = searchentry.Description

                            objRS("User Type") = searchentry.StructuralObjectClass
                            objRS("SID") = searchentry.Sid.ToString()
                            objRS("E-mail") = searchentry.EmailAddress
                            objRS("Distinguished Name") = searchentry.DistinguishedName
                            ' A null home directory or logon script becomes an empty string; the
                            ' other text columns receive the value as returned, which may be null.
                            If searchentry.HomeDirectory IsNot Nothing Then
                                objRS("Home Path") = searchentry.HomeDirectory
                            Else
                                objRS("Home Path") = String.Empty
                            End If


                            If searchentry.ScriptPath IsNot Nothing Then
                                objRS("Logon Script") = searchentry.ScriptPath
                            Else
                                objRS("Logon Script") = String.Empty
                            End If

                            ' A missing expiration date is written as Never expires; a present one
                            ' goes through ToLocalTime before being turned into text in the
                            ' current culture.
                            If IsNothing(searchentry.AccountExpirationDate) Then
                                objRS("Account Expiry") = "Never expires"
                            Else
                                objRS("Account Expiry") = Convert.ToString(searchentry.AccountExpirationDate.Value.ToLocalTime())
                            End If
                            objRS("Bad Password Count") = searchentry.BadLogonCount

                            If searchentry.UserCannotChangePassword = True Then
                                objRS("Password Editable") = "No"
                            Else
                                objRS("Password Editable") = "Yes"
                            End If

                            If IsNothing(searchentry.LastPasswordSet) Then
                                objRS("Password Age") = String.Empty
                            Else
                                ' Age is now minus the local time of the last password set, split
                                ' into the TimeSpan's day, hour, minute and second components: 50
                                ' hours 5 minutes gives 2 Day(s), 2 Hr(s), 5 Min(s), 0 Sec(s). A
                                ' never-set password leaves the column empty.
                                Dim timeDiff As TimeSpan = DateTime.Now - searchentry.LastPasswordSet.Value.ToLocalTime()
                                Dim formattedResult As String = String.Format("{0:d} Day(s), {1:d} Hr(s), {2:d} Min(s), {3:d} Sec(s)",
                                                                              timeDiff.Days, timeDiff.Hours, timeDiff.Minutes,
                                                                              timeDiff.Seconds)
                                objRS("Password Age") = formattedResult
                                timeDiff = New TimeSpan
                                formattedResult = String.Empty
                            End If

                            If searchentry.IsAccountLockedOut Then
                                objRS("Account Locked") = "Yes"
                            Else
                                objRS("Account Locked") = "No"
                            End If

                            If Not searchentry.Enabled Then
                                objRS("Account Disabled") = "Yes"
                            Else
                                objRS("Account Disabled") = "No"
                            End If

                            ' No permitted workstations means Any Workstation. Otherwise each name
                            ' is put in front of the text built so far, so A then B gives B,A,
                            ' with the list reversed and ending in a comma.
                            If searchentry.PermittedWorkstations.Count = 0 Then
                                objRS("Logon Machines") = "Any Workstation"
                            Else
                                Dim strWorkStations As String = String.Empty
                                For intCounter = 0 To searchentry.PermittedWorkstations.Count - 1
                                    strWorkStations = searchentry.PermittedWorkstations(intCounter) & "," & strWorkStations
                                Next

                                objRS("Logon Machines") = strWorkStations
                            End If


                            objRS("Last Logon") = searchentry.LastLogon

                            ' Profile is read from the underlying directory entry because
                            ' UserPrincipal has no profile path property; the value is stored as
                            ' returned.
                            objRS("User Profile Path") = CType(searchentry.GetUnderlyingObject(), DirectoryEntry).Properties("Profile").Value

                            cnt = cnt + 1
                            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information of " & searchentry.Name)
                            objProcessingDlg.SetProgress(cnt, lngTotal)
                            ' Each row is saved as soon as it is filled, so a cancel or error
                            ' keeps all earlier rows in the table.
                            objRS.UpDate()
                        Next
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If

                ' Closes the connection in the back-end specific way that matches how it was
                ' opened.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If

            Exit Sub
        Catch ex As Exception
            ' Failures are logged under this method's name and collection for this tab ends; rows
            ' already updated stay in the table.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetUserGeneralDetails")
        Finally
            ctx = Nothing
            searcher = Nothing
            PsResults = Nothing
        End Try
    End Sub

    'This Sub will use if the back end machine is not a DC
    Public Sub GetUserGeneralDetailsDir()
        ' Reads local accounts through the WinNT provider: the host's children filtered to user
        ' objects, with account state taken from the UserFlags bit mask and the password age given
        ' in seconds. One tblUserMain row is appended per account.
        Dim strSQL As String = String.Empty
        Dim strTempSQL As String = String.Empty
        Dim ObjDBConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnIsSuccess As Boolean = False
        Dim blnReturn As Boolean = False
        Dim blnReturn1 As Boolean = False
        Dim objPassword As Object = Nothing
        Dim subResults As DirectoryEntries = Nothing
        Dim masterEntry As DirectoryEntry = Nothing
        ' The bar is hidden because the WinNT child enumeration gives no count up front; progress
        ' is shown as per-user item text instead.
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.SetTitle("Collecting data...")

        Try
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                masterEntry = New DirectoryEntry("WinNT://" & mstrHostName, mstrUserName, mstrPassword)
            Else
                masterEntry = New DirectoryEntry("WinNT://" & mstrHostName)
            End If

            ' Children of the host entry are its local objects; the collection is enumerated
            ' lazily by the loop below.
            subResults = masterEntry.Children
            ' Limits the enumeration to user objects; without it groups, services and other host
            ' objects would come back too.
            subResults.SchemaFilter.Add("user")
            objProcessingDlg.SetReportDescription("Collecting users " & mstrTabName & " Information of " & mstrHostName)

            If Not (subResults Is Nothing) Then

                'if back end database is ms access
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn,
                        SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic,
                        SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    End If

                    If blnReturn = True Then
                        objProcessingDlg.EnableCancelButton(True)

                        Dim lngFlagValue As Integer
                        ' Bit values tested against UserFlags: 16 for lockout, 64 for cannot
                        ' change password and 2 for disabled, as the constants name them. For
                        ' UserFlags 530 (512 + 16 + 2) the row gets Account Locked Yes, Account
                        ' Disabled Yes and Password Editable Yes; the remaining bit is not
                        ' examined.
                        Const lngLockOutBitValue As Long = 16
                        Const lngCannotChangePassword As UInteger = 64
                        Const lngAccountDisabled As Long = 2

                        For Each iter As DirectoryEntry In subResults
                            lngFlagValue = CType(iter.Properties("UserFlags").Value, Integer)
                            ' Cancel state is copied from the dialog on each pass; once set, the
                            ' loop logs and leaves, and rows already updated remain.
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            ''To collect the data in the table
                            If mblnReportCollectionCanceled = False Then
                                ' Item text names the user currently being read, since there is no
                                ' bar to advance.
                                objProcessingDlg.SetReportItemDescription(String.Format("Processing user: {0}", iter.Name))
                                objRS.AddNew()
                                objRS("Host Name") = "\\" & mstrHostName
                                objRS("User Name") = iter.Properties("Name").Value
                                objRS("Full Name") = iter.Properties("FullName").Value
                                objRS("Description") = iter.Properties("Description").Value

                                Dim objByte As Byte()
                                ' The SID comes back as bytes; SecurityIdentifier turns it into
                                ' the S-1-... text form stored in the SID column.
                                objByte = CType(iter.Properties("ObjectSid").Value, Byte())
                                Dim sid1 As System.Security.Principal.SecurityIdentifier = Nothing
                                sid1 = New System.Security.Principal.SecurityIdentifier(objByte, 0)
                                objRS("SID") = sid1.Value

                                objRS("Home Path") = iter.Properties("HomeDirectory").Value
                                objRS("User Profile Path") = iter.Properties("Profile").Value
                                objRS("Logon Script") = iter.Properties("LoginScript").Value
                                'get Account expiration
                                If IsNothing(iter.Properties("AccountExpirationDate").Value) Then
                                    objRS("Account Expiry") = "Never expires"
                                Else
                                    objRS("Account Expiry") = Convert.ToString(iter.Properties("AccountExpirationDate").Value)
                                End If
                                objRS("Bad Password Count") = iter.Properties("BadPasswordAttempts").Value
                                'getting Password expiratations
                                If (lngFlagValue And lngCannotChangePassword) <> 0 Then
                                    objRS("Password Editable") = "No"
                                Else
                                    objRS("Password Editable") = "Yes"
                                End If
                                ' PasswordAge is a count of seconds: 90061 seconds gives 1 Day(s),
                                ' 1 Hr(s), 1 Min(s), 1 Sec(s). A missing value converts to zero
                                ' and gives all zeros.
                                Dim t As TimeSpan = TimeSpan.FromSeconds(CDbl(iter.Properties("PasswordAge").Value))
                                Dim formattedResult As String = String.Format("{0:d} Day(s), {1:d} Hr(s), {2:d} Min(s), {3:d} Sec(s)", t.Days, t.Hours, t.Minutes, t.Seconds)
                                objRS("Password Age") = formattedResult

                                'getting LockOut expiratations
                                If (lngFlagValue And lngLockOutBitValue) Then
                                    objRS("Account Locked") = "Yes"
                                Else
                                    objRS("Account Locked") = "No"
                                End If
                                If (lngFlagValue And lngAccountDisabled) Then
                                    objRS("Account Disabled") = "Yes"
                                Else
                                    objRS("Account Disabled") = "No"
                                End If

                                Dim WsResult As Object
                                WsResult = Nothing
                                ' A null LoginWorkstations means no restriction and becomes Any
                                ' Workstation; otherwise the raw value is stored.
                                WsResult = iter.Properties("LoginWorkstations").Value
                                If IsNothing(WsResult) Then
                                    objRS("Logon Machines") = "Any Workstation"
                                Else
                                    objRS("Logon Machines") = WsResult
                                End If

                                objRS("Last Logon") = iter.Properties("LastLogin").Value


                                objRS.UpDate()
                            Else
                                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetUserGeneralDetailsDir-CollectionCancelled by User")
                                Exit For
                            End If
                        Next
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' Any failure, including the initial bind to the host, is recorded through
            ' SetErrorInfo as Connection failed, and both the recordset and the connection are
            ' closed before the method returns.
            Call ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, "Connection failed",
                                    Err.Number, ex.Message, Const_module, "GetUserGeneralDetailsDir",
                                    "Users", TimeStamp)
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
            Else
                SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
            End If
        Finally
            ' Only clears local references; closing has already happened on both the normal and
            ' the error path.
            If Not objRS Is Nothing Then
                objRS = Nothing
            End If
            If Not ObjDBConn Is Nothing Then
                ObjDBConn = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Appends one user-groups row per local group of a WinNT user entry to the caller's open
    ''' recordset; the caller keeps ownership of the recordset and closes it. Each call handles a
    ''' single user.
    ''' </summary>
    Public Sub GetLocalUserGroupsDir(ByRef userGroupRecdSet As Object, ByRef userEntry As DirectoryEntry)
        Dim objResults As Object
        Dim isInGroup As Boolean = False
        Dim groupObject As DirectoryEntry = Nothing
        Dim strPath As String = String.Empty
        Dim childGroups As Object = Nothing
        objResults = Nothing
        Dim isMember As Boolean = False
        Try
            ' Groups is called as an ADSI method on the user object and returns a COM collection
            ' of group objects, which works with WinNT entries like those the callers pass.
            childGroups = userEntry.Invoke("Groups")

            For Each childGroup As Object In CType(childGroups, IEnumerable)
                isInGroup = True
                ' Each COM item is wrapped in a DirectoryEntry so its Name and Description can be
                ' read.
                groupObject = New DirectoryEntry(childGroup)
                objProcessingDlg.SetReportItemDescription("Currently processing group:" & Space(1) & groupObject.Name)
                userGroupRecdSet.AddNew()
                userGroupRecdSet("Host Name") = "\\" & mstrHostName
                userGroupRecdSet("Member of") = groupObject.Name
                userGroupRecdSet("Membership Group Description") = groupObject.Properties("Description").Value
                userGroupRecdSet("Display Name") = userEntry.Name
                userGroupRecdSet.UpDate()
                groupObject = Nothing
            Next

            ' A user in no group still gets one row with only host and display name, so every
            ' listed user also appears in the group table.
            If isInGroup = False Then
                userGroupRecdSet.AddNew()
                userGroupRecdSet("Host Name") = "\\" & mstrHostName
                userGroupRecdSet("Display Name") = userEntry.Name
                userGroupRecdSet.UpDate()
            End If
            Exit Sub
        Catch ex As Exception
            ' A failure while reading groups is logged and the caller continues with the next
            ' user; rows already written for this user stay.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetLocalUserGroupsDir")
        Finally
            childGroups = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads one account with NetUserGetInfo at level 3 and appends it to tblUserMain, filling
    ''' columns the directory-based readers leave out, such as Max Space, Last Logoff, Logon Server
    ''' and Logon Hours.
    ''' </summary>
    Public Sub GetUserInfo(UserName As String)
        Dim intResult As Integer = 0
        Dim intout As IntPtr = New IntPtr
        Dim psUsi As UserInfo.USER_INFO_3 = New UserInfo.USER_INFO_3
        Dim strSQL As String = String.Empty
        Dim strTempSQL As String = String.Empty
        Dim ObjDBConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnIsSuccess As Boolean = False
        Dim blnReturn As Boolean = False
        Dim blnReturn1 As Boolean = False
        Dim objPassword As Object = Nothing

        Try
            ' The host is passed with a leading double backslash, the server name form the API
            ' takes; a nonzero result skips the marshalling and the insert.
            intResult = UserInfo.NetUserGetInfo("\\" & mstrHostName, UserName, 3, intout)
            If intResult = 0 Then
                ' PtrToStructure copies every field, strings included, into managed memory, so the
                ' native buffer can be freed right after.
                psUsi = System.Runtime.InteropServices.Marshal.PtrToStructure(intout, GetType(UserInfo.USER_INFO_3))
            End If
            ' With no buffer there is nothing to free or write, so the method ends before opening
            ' the database.
            If intout = IntPtr.Zero Then
                Exit Sub
            End If
            UserInfo.NetApiBufferFree(intout)

            If intResult = 0 Then
                'if back end database is ms access
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    End If

                    If blnReturn = True Then
                        objRS.AddNew()
                        objRS("Host Name") = "\\" & mstrHostName
                        objRS("User Name") = psUsi.usri3_name
                        objRS("Full Name") = psUsi.usri3_full_name

                        ' An empty comment leaves Description unset rather than writing an empty
                        ' string.
                        If psUsi.usri3_comment <> String.Empty Then
                            objRS("Description") = psUsi.usri3_comment
                        End If

                        ' Privilege levels 0, 1 and 2 map to Guest, Normal and Admin, as the case
                        ' comments say; any other level leaves User Type empty.
                        Select Case psUsi.usri3_priv
                            Case 0  'Guest
                                objRS("User Type") = "Guest"
                            Case 2  'Admin
                                objRS("User Type") = "Admin"
                            Case 1  'Normal
                                objRS("User Type") = "Normal"
                        End Select

                        objRS("Home Path") = psUsi.usri3_home_dir
                        objRS("Logon Script") = psUsi.usri3_script_path
                        objRS("User Profile Path") = psUsi.usri3_profile

                        ' Any value other than TIMEQ_FOREVER is treated as seconds for
                        ' ConvertTime; a failed conversion is logged and leaves Account Expiry
                        ' empty while the rest of the row is still written.
                        If psUsi.usri3_acct_expires <> TIMEQ_FOREVER Then
                            Dim dtAccountExpiry As Date
                            Try
                                dtAccountExpiry = ConvertTime(psUsi.usri3_acct_expires)
                                objRS("Account Expiry") = dtAccountExpiry.ToString
                            Catch ex As Exception
                                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetUserInfo")
                            End Try
                        Else
                            objRS("Account Expiry") = "Never expires"
                        End If

                        If (psUsi.usri3_flags And 64UI) <> 0 Then
                            objRS("Password Editable") = "No"
                        Else
                            objRS("Password Editable") = "Yes"
                        End If
                        Dim strAge As String = String.Empty
                        ' The age in seconds is turned into day, hour, minute and second text by
                        ' GetTextualPasswordAge.
                        GetTextualPasswordAge(psUsi.usri3_password_age, strAge)
                        objRS("Password Age") = strAge
                        objRS("Bad Password Count") = psUsi.usri3_bad_pw_count.ToString
                        objRS("Number of Logons") = psUsi.usri3_num_logons.ToString

                        ' A storage limit of -1 is written as Not Specified; any other value is
                        ' written as its number.
                        If psUsi.usri3_max_storage.ToString = "-1" Then
                            objRS("Max Space") = "Not Specified"
                        Else
                            objRS("Max Space") = psUsi.usri3_max_storage.ToString
                        End If

                        ' Same bit tests as the WinNT reader: 16 for lockout and 2 for disabled
                        ' here, with 64 above for the password-change restriction.
                        If CBool((psUsi.usri3_flags And 16) <> 0) = True Then
                            objRS("Account Locked") = "Yes"
                        Else
                            objRS("Account Locked") = "No"
                        End If

                        If CBool((psUsi.usri3_flags And 2) <> 0) = True Then
                            objRS("Account Disabled") = "Yes"
                        Else
                            objRS("Account Disabled") = "No"
                        End If

                        ' An empty workstation list means any workstation may be used for logon.
                        If psUsi.usri3_workstations = String.Empty Then
                            objRS("Logon Machines") = "Any Workstation"
                        Else
                            objRS("Logon Machines") = psUsi.usri3_workstations
                        End If

                        ' A zero last logon or last logoff means none recorded and leaves the
                        ' column empty; other values go through ConvertTime.
                        If psUsi.usri3_last_logon <> 0 Then
                            Dim dtLastLogon As Date
                            dtLastLogon = ConvertTime(psUsi.usri3_last_logon)
                            objRS("Last Logon") = dtLastLogon.ToString
                        End If

                        If psUsi.usri3_last_logoff <> 0 Then
                            Dim dtLastLogOff As Date
                            dtLastLogOff = ConvertTime(psUsi.usri3_last_logoff)
                            objRS("Last Logoff") = dtLastLogOff.ToString
                        End If
                        If psUsi.usri3_logon_server <> "\\*" Then
                            objRS("Logon Server") = psUsi.usri3_logon_server
                        ElseIf psUsi.usri3_logon_server.Length = 0 Then
                            objRS("Logon Server") = "PDC"
                        Else
                            objRS("Logon Server") = "Any Server"
                        End If

                        objRS("Logon Hours") = psUsi.usri3_logon_hours

                        objRS.UpDate()
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetUserInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Splits a seconds count into whole days, hours, minutes and seconds by successive integer
    ''' division and remainder, writing the text to the ByRef result: 90061 gives 1 day, leaving
    ''' 3661, which gives 1 hour, leaving 61, which gives 1 minute and 1 second. The seconds
    ''' parameter is ByVal, so the caller's value is not changed by the remainders.
    ''' </summary>
    Public Sub GetTextualPasswordAge(PasswordAgeinSeconds As UInt32, ByRef PasswordAge As String)
        Dim uintDurationInDays As New UInteger
        Dim uintDurationInhrs As New UInteger
        Dim uintDurationInmins As New UInteger
        Dim uintDurationInsecs As New UInteger
        Try
            ' The result is cleared first, so a failure leaves an empty string rather than the
            ' caller's earlier text.
            PasswordAge = String.Empty

            uintDurationInDays = PasswordAgeinSeconds \ 86400UI
            PasswordAgeinSeconds = PasswordAgeinSeconds Mod 86400
            uintDurationInhrs = PasswordAgeinSeconds \ 3600UI
            PasswordAgeinSeconds = PasswordAgeinSeconds Mod 3600
            uintDurationInmins = PasswordAgeinSeconds \ 60UI
            PasswordAgeinSeconds = PasswordAgeinSeconds Mod 60
            uintDurationInsecs = PasswordAgeinSeconds

            PasswordAge = String.Format("{0:d} Day(s), {1:d} Hr(s), {2:d} Min(s), {3:d} Sec(s)",
                                         uintDurationInDays, uintDurationInhrs, uintDurationInmins,
                                         uintDurationInsecs)
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetTextualPasswordAge")
        End Try

    End Sub

    ''' <summary>
    ''' Parses Timeobject with the exact pattern in FormatType under the invariant culture and
    ''' returns the short date in the current culture through ResultDate, dropping the time of day.
    ''' On a parse failure the error is logged and ResultDate keeps whatever the caller passed in.
    ''' </summary>
    Public Sub FormatTime(ByVal Timeobject As String, ByVal FormatType As String, ByRef ResultDate As String)
        Dim vFormat As String
        Dim vCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim strDate As String = Timeobject
        vFormat = FormatType

        Try
            ' The input must match the pattern exactly: for a FormatType of yyyyMMdd it must be
            ' eight digits in that order, with no separators.
            Dim resultDate2 As Date = DateTime.ParseExact(strDate, vFormat, vCulture)

            ResultDate = resultDate2.ToShortDateString

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "FormatTime")
        End Try

    End Sub

    ''' <summary>
    ''' Domain counterpart of the user-detail readers: it searches all users through a Domain
    ''' PrincipalContext on the host, appends one tblUserMain row for each, and has
    ''' GetAdditionalUserInfo fill logon count, profile path and last logon before the row is saved.
    ''' </summary>
    Public Sub GetUserDetailsFromDC(ByVal UserName As String, ByVal Password As String)
        ''Get instance of services object for the virtual machine to get the all available user object.

        Dim ctx As PrincipalContext = Nothing
        Dim searcher As PrincipalSearcher = Nothing
        Dim PsResults As PrincipalSearchResult(Of Principal) = Nothing
        Dim strSQL As String = String.Empty
        Dim strTempSQL As String = String.Empty
        Dim ObjDBConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnIsSuccess As Boolean = False
        Dim blnReturn As Boolean = False
        Dim blnReturn1 As Boolean = False
        Dim objPassword As Object = Nothing
        Dim userPrin As UserPrincipal = Nothing
        Dim intCounter As Integer
        objProcessingDlg.SetTitle("Collecting data...")
        Try
            ' The host serves as the domain server for the Domain context; the credentials come
            ' from the parameters, which both dispatch copies fill from the shared fields.
            If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                ctx = New PrincipalContext(ContextType.Domain, mstrHostName, UserName, Password)
            Else
                ctx = New PrincipalContext(ContextType.Domain, mstrHostName)
            End If
            ' An empty UserPrincipal matches every user in the domain searched through the
            ' context.
            userPrin = New UserPrincipal(ctx)
            searcher = New PrincipalSearcher(userPrin)
            PsResults = searcher.FindAll
            objProcessingDlg.SetReportDescription("Collecting users " & mstrTabName & " Information of " & mstrHostName)
            If Not (PsResults Is Nothing) Then

                'if back end database is ms access
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUserMain] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    End If

                    If blnReturn = True Then
                        objProcessingDlg.EnableCancelButton(True)

                        For Each searchentry As UserPrincipal In PsResults
                            ' The dialog's cancel flag is copied before each user; once set, the
                            ' loop ends and earlier rows remain.
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled Then
                                Exit For
                            End If
                            objProcessingDlg.SetReportItemDescription(String.Format("Processing user: {0}", searchentry.Name))
                            objRS.AddNew()
                            objRS("Host Name") = "\\" & mstrHostName
                            ' Name rather than SamAccountName fills User Name in the domain
                            ' variant.
                            objRS("User Name") = searchentry.Name
                            objRS("Full Name") = searchentry.DisplayName
                            objRS("Description") = searchentry.Description
                            objRS("User Type") = searchentry.StructuralObjectClass
                            objRS("SID") = searchentry.Sid.ToString()
                            objRS("E-mail") = searchentry.EmailAddress
                            objRS("Distinguished Name") = searchentry.DistinguishedName

                            If searchentry.HomeDirectory IsNot Nothing Then
                                objRS("Home Path") = searchentry.HomeDirectory
                            Else
                                objRS("Home Path") = String.Empty
                            End If


                            If searchentry.ScriptPath IsNot Nothing Then
                                objRS("Logon Script") = searchentry.ScriptPath
                            Else
                                objRS("Logon Script") = String.Empty
                            End If

                            If IsNothing(searchentry.AccountExpirationDate) Then
                                objRS("Account Expiry") = "Never expires"
                            Else
                                objRS("Account Expiry") = Convert.ToString(searchentry.AccountExpirationDate.Value.ToLocalTime())
                            End If
                            objRS("Bad Password Count") = searchentry.BadLogonCount

                            If searchentry.UserCannotChangePassword = True Then
                                objRS("Password Editable") = "No"
                            Else
                                objRS("Password Editable") = "Yes"
                            End If

                            If IsNothing(searchentry.LastPasswordSet) Then
                                objRS("Password Age") = String.Empty
                            Else
                                Dim timeDiff As TimeSpan = DateTime.Now - searchentry.LastPasswordSet.Value.ToLocalTime()
                                Dim formattedResult As String = String.Format("{0:d} Day(s), {1:d} Hr(s), {2:d} Min(s), {3:d} Sec(s)",
                                                                              timeDiff.Days, timeDiff.Hours, timeDiff.Minutes,
                                                                              timeDiff.Seconds)
                                objRS("Password Age") = formattedResult
                                timeDiff = New TimeSpan
                                formattedResult = String.Empty
                            End If

                            If searchentry.IsAccountLockedOut Then
                                objRS("Account Locked") = "Yes"
                            Else
                                objRS("Account Locked") = "No"
                            End If

                            If Not searchentry.Enabled Then
                                objRS("Account Disabled") = "Yes"
                            Else
                                objRS("Account Disabled") = "No"
                            End If

                            If searchentry.PermittedWorkstations.Count = 0 Then
                                objRS("Logon Machines") = "Any Workstation"
                            Else
                                Dim strWorkStations As String = String.Empty
                                For intCounter = 0 To searchentry.PermittedWorkstations.Count - 1
                                    strWorkStations = searchentry.PermittedWorkstations(intCounter) & "," & strWorkStations
                                Next
                                objRS("Logon Machines") = strWorkStations
                            End If
                            ' Must run between AddNew and UpDate, because it writes into the
                            ' pending row.
                            GetAdditionalUserInfo(objRS, searchentry)
                            objRS.UpDate()
                        Next
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If

            Exit Sub
        Catch ex As Exception
            ' Errors are recorded through SetErrorInfo with the tab name as description, and both
            ' recordset and connection are closed.
            Call ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName,
                Err.Number, ex.Message, Const_module, "GetUserDetailsFromDC",
                "Users", TimeStamp)
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
            Else
                SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
            End If
        Finally
            If Not objRS Is Nothing Then
                objRS = Nothing
            End If

            If Not ObjDBConn Is Nothing Then
                ObjDBConn = Nothing
            End If
            ctx = Nothing
            searcher = Nothing
            PsResults = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the pending row from the LDAP entry behind the UserPrincipal: logon count, profile
    ''' path and last logon. A failure is logged and leaves the remaining columns unset; the caller
    ''' still saves the row.
    ''' </summary>
    Public Sub GetAdditionalUserInfo(ByRef objRs As Object, ByRef currentUser As UserPrincipal)
        Dim objValue As Object
        Dim UserDE As DirectoryEntry = Nothing
        Dim dtReturn As DateTime
        Dim vProfile As String
        Try
            UserDE = CType(currentUser.GetUnderlyingObject(), DirectoryEntry)
            objRs("Number of Logons") = UserDE.Properties("logonCount").Value
            vProfile = UserDE.Properties("profilePath").Value
            If IsNothing(vProfile) Then
                objRs("User Profile Path") = String.Empty
            Else
                objRs("User Profile Path") = vProfile
            End If

            ' lastLogon is kept separately by each domain controller and is not replicated, so
            ' with more than one DC name the value comes from a helper given the whole list and
            ' the credentials; with one, the raw value on this entry is converted.
            If DomainsCount > 1 Then
                dtReturn = SELLETOCommon.Utilities.GetUpdatedLastLogonValue(DomainDcNames, currentUser, mstrUserName, mstrPassword)
            Else
                objValue = UserDE.Properties("lastLogon").Value
                dtReturn = SELLETOCommon.Utilities.ConvertComObjectToDate(objValue)
            End If
            ' Year 1601, the start of the Windows file-time scale, is treated as no recorded logon
            ' and written as an empty string.
            If dtReturn.Year = 1601 Then
                objRs("Last Logon") = String.Empty
            Else
                objRs("Last Logon") = Convert.ToString(dtReturn)
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetAdditionalUserInfo")
        Finally

            UserDE = Nothing
            objValue = Nothing
            dtReturn = Nothing
            vProfile = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Adds the value as seconds to the Unix epoch with no time zone adjustment, so the result has
    ''' an unspecified Kind: 3600 gives one hour past the epoch, and a negative value gives a time
    ''' before it.
    ''' </summary>
    Public Function ConvertTime(ByVal timeAsInteger As Int64) As DateTime
        Dim TimeStart As New DateTime(1970, 1, 1)
        Dim TotalSeconds As Double = Convert.ToDouble(timeAsInteger)
        Dim dTime As DateTime = TimeStart + TimeSpan.FromSeconds(TotalSeconds)

        ConvertTime = dTime

    End Function

    ''' <summary>
    ''' Writes only Server Name and User Name into tblUsers for each local account found through
    ''' AccountManagement, with no group rows. After a cancel the loop keeps enumerating but writes
    ''' nothing more.
    ''' </summary>
    Public Sub GetLocalUsers()

        Dim strSQL As String = String.Empty
        Dim strTempSQL As String = String.Empty
        Dim ObjDBConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnIsSuccess As Boolean = False
        Dim blnReturn As Boolean = False
        Dim blnReturn1 As Boolean = False
        Dim objPassword As Object = Nothing
        Dim ctx As PrincipalContext
        Dim searcher As PrincipalSearcher
        Dim PsResults As PrincipalSearchResult(Of Principal)
        Dim cnt As Long
        Dim lngTotal As Long

        Dim userPrin As UserPrincipal
        Dim searchentry As UserPrincipal
        Try
            Dim blnPasswordEmpty As Boolean = False
            If SELLETOCommon.ADConnectionManager.GetBindingOptions(mstrDomainName, blnPasswordEmpty, Nothing) Then
                Dim strUser As String = mstrUserName
                Dim strPassword As String = mstrPassword
                SELLETOCommon.ADConnectionManager.GetUserNamePasswordForDomain(mstrDomainName, strUser, strPassword)
                mstrPassword = strPassword
                mstrUserName = strUser
            End If

            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                ctx = New PrincipalContext(ContextType.Machine, mstrHostName, mstrUserName, mstrPassword)
            Else
                ctx = New PrincipalContext(ContextType.Machine, mstrHostName)
            End If

            userPrin = New UserPrincipal(ctx)
            searcher = New PrincipalSearcher(userPrin)
            PsResults = searcher.FindAll
            ' The total scales the progress bar; the counter advances once per written user.
            lngTotal = PsResults.LongCount
            objProcessingDlg.SetMaxProgressBarValue(lngTotal)
            If Not (PsResults Is Nothing) Then
                'if back end database is ms access
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblUsers] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUsers] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    End If

                    If blnReturn = True Then
                        objProcessingDlg.EnableCancelButton(True)

                        For Each searchentry In PsResults
                            ''To collect the data in the table
                            If mblnReportCollectionCanceled = False Then
                                objRS.AddNew()
                                objRS("Server Name") = "\\" & mstrHostName
                                objRS("User Name") = searchentry.SamAccountName
                                cnt = cnt + 1
                                objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information of " & searchentry.Name)
                                objProcessingDlg.SetProgress(cnt, lngTotal)
                                objRS.UpDate()
                            End If
                        Next
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If
            Exit Sub
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetobjectDetailsFromDC")
        Finally
            ctx = Nothing
            searcher = Nothing
            PsResults = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Local User-Groups collector: for each WinNT user it appends a tblUsers row and then, through
    ''' GetLocalUserGroupsDir, one tblUserGroups row per group. Both recordsets share one connection
    ''' and both must open, or nothing is written.
    ''' </summary>
    Public Sub GetLocalUsersDir()
        objProcessingDlg.ShowProgressBar(False)
        Dim masterEntry As DirectoryEntry = Nothing
        Dim blnIsSuccess As Boolean
        Dim blnRetUG As Boolean
        Dim ObjDBConn As Object
        Dim objRS As Object
        Dim objRecdSet As Object
        Dim strSQL As String
        Dim blnRetUsers As Boolean
        Dim strUserGroupSQL As String
        Dim subResults As DirectoryEntries = Nothing
        strSQL = String.Empty
        strUserGroupSQL = String.Empty
        ObjDBConn = Nothing
        objRS = Nothing
        blnIsSuccess = False
        blnRetUsers = False
        blnRetUG = False
        objRecdSet = Nothing
        Try
            objProcessingDlg.SetTitle("Collecting data...")
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                masterEntry = New DirectoryEntry("WinNT://" & mstrHostName, mstrUserName, mstrPassword)
            Else
                masterEntry = New DirectoryEntry("WinNT://" & mstrHostName)
            End If
            subResults = masterEntry.Children
            subResults.SchemaFilter.Add("user")
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information of " & mstrHostName)

            If Not (subResults Is Nothing) Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblUsers] where 1=2"
                    ' One recordset takes user rows and the other user-group rows, both opened on
                    ' the same connection.
                    strUserGroupSQL = "SELECT * FROM [tblUserGroups] WHERE 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUsers] where 1=2"
                    strUserGroupSQL = "SELECT * FROM [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUserGroups] WHERE 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnRetUsers = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                        blnRetUG = SELLETOCommon.mGlob.OpenRecordSet(objRecdSet, strUserGroupSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnRetUsers = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                        blnRetUG = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRecdSet, strUserGroupSQL)
                    End If

                    If blnRetUsers = True And blnRetUG = True Then
                        objProcessingDlg.EnableCancelButton(True)

                        For Each iter As DirectoryEntry In subResults
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled = False Then
                                ' Progress text carries tab, host and, on a second line, the user
                                ' being processed.
                                objProcessingDlg.SetReportDescription(String.Format("Collecting users {0} Information of {1} {2}Processing user: {3}", mstrTabName, mstrHostName, vbCrLf, iter.Name))
                                objRS.AddNew()
                                objRS("Server Name") = "\\" & mstrHostName
                                objRS("User Name") = iter.Name
                                objRS.UpDate()
                                ' Called after the user row is saved, passing the shared group
                                ' recordset and the current entry.
                                GetLocalUserGroupsDir(objRecdSet, iter)
                            Else
                                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetLocalUsersDir-CollectionCancelled by User")
                                Exit For
                            End If

                        Next
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        ' Both recordsets are closed before the connection they share.
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRecdSet, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRecdSet)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' On any failure the error is recorded through SetErrorInfo and both recordsets and
            ' the connection are closed.
            Call ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName,
            Err.Number, ex.Message, Const_module, "GetLocalUsersDir",
            "Users", TimeStamp)
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                SELLETOCommon.mGlob.CloseRecordset(objRecdSet, True)
                SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
            Else
                SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                SELLETOCommon.mGlob.CloseRecordsetEx(objRecdSet)
                SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
            End If
        Finally
            If Not objRS Is Nothing Then
                objRS = Nothing
            End If

            If Not objRecdSet Is Nothing Then
                objRecdSet = Nothing
            End If

            If Not ObjDBConn Is Nothing Then
                ObjDBConn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' AccountManagement version of the local Group-Members collector: it appends one tblAllGroups
    ''' row per local group and, through GetLocalGroupMembers, one tblGroups row per member. Only
    ''' the group recordset's open result decides whether the loop runs.
    ''' </summary>
    Public Sub GetLocalGroups()
        Dim blnIsSuccess As Boolean
        Dim grp As GroupPrincipal
        Dim CurrentRow As Long
        Dim intCount As Long
        Dim ObjDBConn As Object
        Dim objRecdset As Object
        Dim objRS As Object
        Dim ctx As PrincipalContext = Nothing
        grp = Nothing
        Dim objSearcher As PrincipalSearcher = Nothing
        Dim objEntryCollection As PrincipalSearchResult(Of Principal) = Nothing
        Dim strSQL As String = String.Empty
        Dim blnReturn As Boolean
        Dim strGroupUserSQL As String = String.Empty
        ObjDBConn = Nothing
        objRS = Nothing
        objRecdset = Nothing

        Try
            Dim blnPasswordEmpty As Boolean = False
            If SELLETOCommon.ADConnectionManager.GetBindingOptions(mstrDomainName, blnPasswordEmpty, Nothing) Then
                Dim strUser As String = mstrUserName
                Dim strPassword As String = mstrPassword
                SELLETOCommon.ADConnectionManager.GetUserNamePasswordForDomain(mstrDomainName, strUser, strPassword)
                mstrPassword = strPassword
                mstrUserName = strUser
            End If

            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                ctx = New PrincipalContext(ContextType.Machine, mstrHostName, mstrUserName, mstrPassword)
            Else
                ctx = New PrincipalContext(ContextType.Machine, mstrHostName)
            End If

            ' An empty GroupPrincipal on the context matches every group on the host.
            grp = New GroupPrincipal(ctx)
            objSearcher = New PrincipalSearcher(grp)
            objEntryCollection = objSearcher.FindAll
            intCount = objEntryCollection.LongCount
            objProcessingDlg.SetMaxProgressBarValue(intCount)

            If Not (objEntryCollection Is Nothing) Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblAllGroups] where 1=2"
                    strGroupUserSQL = "SELECT * FROM [tblGroups] WHERE 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblAllGroups] where 1=2"
                    strGroupUserSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblGroups] where 1=2"

                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                        Call SELLETOCommon.mGlob.OpenRecordSet(objRecdset, strGroupUserSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                        Call SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRecdset, strGroupUserSQL)
                    End If

                    If blnReturn = True Then
                        objProcessingDlg.EnableCancelButton(True)
                        ' The cancel field is tested once per group; a group already started still
                        ' gets all its member rows.
                        For Each groupEntry As GroupPrincipal In objEntryCollection
                            If mblnReportCollectionCanceled = True Then
                                Exit For
                            End If
                            objRS.AddNew()
                            objRS("Server Name") = "\\" & mstrHostName
                            objRS("Group Name") = groupEntry.Name
                            objRS("Description") = groupEntry.Description
                            CurrentRow = CurrentRow + 1
                            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information of " & groupEntry.Name)
                            objProcessingDlg.SetProgress(CurrentRow, intCount)
                            objRS.UpDate()

                            ' Called after the group row is saved, so each group's member rows
                            ' follow it.
                            GetLocalGroupMembers(objRecdset, groupEntry)

                        Next
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRecdset, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRecdset)
                    End If

                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetLocalGroups")
        End Try
    End Sub

    ''' <summary>
    ''' WinNT version of the local Group-Members collector. With a user name and password it first
    ''' opens a session to the host through EstablishSession and then binds without credentials, so
    ''' the bind runs over that session; intTotal as filled there is later handed to RemoveSession.
    ''' </summary>
    Public Sub GetLocalGroupsDir()
        Dim intTotal As Integer
        Dim masterEntry As DirectoryEntry = Nothing
        Dim blnIsSuccess As Boolean
        Dim subResults As DirectoryEntries = Nothing
        Dim ObjDBConn As Object
        Dim objRS1 As Object
        Dim objRS As Object
        Dim strSQL As String = String.Empty
        Dim blnReturn As Boolean
        Dim strGroupUserSQL As String = String.Empty
        ObjDBConn = Nothing
        objRS = Nothing
        objRS1 = Nothing
        Try
            ' The inner handler records the error through SetErrorInfo; the outer Finally then
            ' removes the session and clears references whether or not an error occurred.
            Try
                objProcessingDlg.SetTitle("Collecting data...")
                If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                    SELLETOCommon.Utilities.EstablishSession(mstrHostName, mstrUserName, mstrPassword, intTotal, 0)
                End If

                ' Bound without credentials; with a user name and password the session opened
                ' above supplies them.
                masterEntry = New DirectoryEntry("WinNT://" & mstrHostName)
                subResults = masterEntry.Children
                ' Restricts the host's children to group objects.
                subResults.SchemaFilter.Add("Group")
                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information of {1}", mstrTabName, mstrHostName))

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblAllGroups] where 1=2"
                    strGroupUserSQL = "SELECT * FROM [tblGroups] WHERE 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblAllGroups] where 1=2"
                    strGroupUserSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblGroups] where 1=2"

                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If

                If blnIsSuccess = True Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                        Call SELLETOCommon.mGlob.OpenRecordSet(objRS1, strGroupUserSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                        Call SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS1, strGroupUserSQL)
                    End If

                    If blnReturn = True Then
                        objProcessingDlg.EnableCancelButton(True)

                        For Each iter As DirectoryEntry In subResults
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled = False Then
                                objRS.AddNew()
                                objRS("Server Name") = "\\" & mstrHostName
                                objRS("Group Name") = iter.Name
                                objRS("Description") = iter.Properties("Description").Value
                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information of {1} {2} Processing group: {3}", mstrTabName, mstrHostName, vbCrLf, iter.Name))
                                objRS.UpDate()
                                ' Members are written right after their group row, into the second
                                ' recordset.
                                GetLocalGroupMembersDir(objRS1, iter)
                            Else
                                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetLocalGroupsDir-CollectionCancelled by User")
                                Exit For
                            End If

                        Next
                    End If
                    Call SELLETOCommon.Utilities.RemoveSession(mstrHostName, intTotal)

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS1, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS1)
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If


                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            Catch ex As Exception
                Call ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName,
                        Err.Number, ex.Message, Const_module, "GetLocalGroupsDir",
                        "Users", TimeStamp)

            End Try
            Exit Sub
        Finally
            SELLETOCommon.Utilities.RemoveSession(mstrHostName, intTotal)
            If Not objRS1 Is Nothing Then
                objRS1 = Nothing
            End If

            If Not objRS Is Nothing Then
                objRS = Nothing
            End If

            If Not ObjDBConn Is Nothing Then
                ObjDBConn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends one tblGroups row per member of a local GroupPrincipal, with Group Type Local and
    ''' the member's name in both Account Name and Display Name. The progress bar is rescaled to
    ''' this group's member count, and a failure is logged while the caller moves on to the next
    ''' group.
    ''' </summary>
    Public Sub GetLocalGroupMembers(ByRef objRecdSet As Object, ByVal currentGroupPrin As GroupPrincipal)
        Dim intCount As Integer = 0
        Dim uintTotal As UInteger = 0
        Dim groupMembers As PrincipalCollection
        Try
            groupMembers = currentGroupPrin.Members
            uintTotal = CUInt(groupMembers.Count)
            objProcessingDlg.SetMaxProgressBarValue(CInt(uintTotal))
            For Each groupMember As Principal In groupMembers
                objRecdSet.AddNew()
                objRecdSet("Host Name") = "\\" & mstrHostName
                objRecdSet("Member of") = currentGroupPrin.Name
                objRecdSet("Group Type") = "Local"
                objRecdSet("Membership Group Description") = currentGroupPrin.Description
                objRecdSet("Account Name") = groupMember.Name
                objRecdSet("Display Name") = groupMember.Name
                objRecdSet.UpDate()
                intCount = intCount + 1
                objProcessingDlg.SetProgress(intCount, CInt(uintTotal))
            Next
            Exit Sub
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetLocalGroupMembersMain1")
        End Try
    End Sub

    ''' <summary>
    ''' WinNT version: each COM member object is wrapped in a DirectoryEntry, its SID bytes become a
    ''' SecurityIdentifier resolved to an account name against the host, and one row is appended.
    ''' Display Name holds the entry name, Account Name the resolved name.
    ''' </summary>
    Public Sub GetLocalGroupMembersDir(ByRef objRecdSet As Object, ByVal currentGroup As DirectoryEntry)
        Dim groupMembers As Object = Nothing
        Dim memberEntry As DirectoryEntry
        Dim objByte As Byte()
        Dim strAccountName As String
        Dim memberSid As System.Security.Principal.SecurityIdentifier
        Try
            ' members is an ADSI method on WinNT group objects and returns a COM enumeration of
            ' member objects.
            groupMembers = currentGroup.Invoke("members")
            For Each groupMember As Object In CType(groupMembers, IEnumerable)
                ' Checks cancel per member, so a large group can be stopped part way.
                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                memberEntry = New DirectoryEntry(groupMember)
                objProcessingDlg.SetReportItemDescription("Currently processing member:" & Space(1) & memberEntry.Name)
                ' Reset per member so the row does not keep the previous member's name if the
                ' lookup leaves it unchanged.
                strAccountName = String.Empty
                objByte = CType(memberEntry.Properties("ObjectSid").Value, Byte())
                memberSid = Nothing
                memberSid = New System.Security.Principal.SecurityIdentifier(objByte, 0)
                ' Resolves the SID against the host, so names come back as that host sees them.
                SELLETOCommon.Utilities.ConvertSIDToAccountName(memberSid, mstrHostName, strAccountName)
                objRecdSet.AddNew()
                objRecdSet("Host Name") = "\\" & mstrHostName
                objRecdSet("Member of") = currentGroup.Name
                objRecdSet("Group Type") = "Local"
                objRecdSet("Membership Group Description") = currentGroup.Properties("Description").Value
                objRecdSet("Account Name") = strAccountName
                objRecdSet("Display Name") = memberEntry.Name
                objRecdSet.UpDate()
                memberEntry = Nothing
            Next
            Exit Sub
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetLocalGroupMembersDir")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when an LDAP bind to the host succeeds. Reading Guid forces the bind, since a
    ''' DirectoryEntry does not connect until a property is needed; any exception, such as an
    ''' unreachable host or a refused bind, gives False and a log entry. No credentials are passed,
    ''' so the check uses the current identity.
    ''' </summary>
    Public Function HasRights() As Boolean
        Dim rootEntry As DirectoryEntry
        Dim blnHasRights As Boolean = False
        Dim strGuid As String = String.Empty
        Try
            rootEntry = New DirectoryEntry("LDAP://" & mstrHostName)
            strGuid = rootEntry.Guid.ToString()
            blnHasRights = True
        Catch ex As Exception
            blnHasRights = False
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "Has Rights")
        Finally
            rootEntry = Nothing
        End Try
        Return blnHasRights
    End Function

    ''' <summary>
    ''' Domain Group-Members entry: logs the start and end around EnumerateGroups and restores the
    ''' default cursor however it ends.
    ''' </summary>
    Public Sub CollectGroups()
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            SELLETOCommon.mGlob.WriteToLog(0, "Collecting group details for" & Space(1) & mstrHostName, "", "")
            EnumerateGroups()
            SELLETOCommon.mGlob.WriteToLog(0, "Finished collecting group details for" & Space(1) & mstrHostName, "", "")
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "Colect Groups")
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Pages through every group object under the host's LDAP root, writing a tblAllGroups row per
    ''' group and then calling GetGroupMembers to write that group's member rows into tblGroups.
    ''' Only name and description are loaded for each result.
    ''' </summary>
    Public Function EnumerateGroups() As Boolean
        Dim blnIsSuccess As Boolean
        Dim ObjDBConn As Object = Nothing
        Dim rootEntry As DirectoryEntry
        Dim objGroupRS As Object
        Dim objValue As Object
        Dim objRS As Object = Nothing
        objGroupRS = Nothing
        Dim searcher As DirectorySearcher
        Dim blnReturn As Boolean
        Dim strSQL As String = String.Empty
        Dim strServerName As String
        Dim strDescription As String
        Dim strGroupUserSQL As String = String.Empty
        strServerName = String.Empty
        Dim strGroupName As String
        Dim strPropName As String = String.Empty
        objValue = Nothing
        strGroupName = String.Empty
        strDescription = String.Empty
        Try
            objProcessingDlg.SetTitle("Collecting data...")
            ' Cancel stays disabled until both recordsets are open.
            objProcessingDlg.EnableCancelButton(False)
            strServerName = "\\" & mstrHostName
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                rootEntry = New DirectoryEntry("LDAP://" & mstrHostName, mstrUserName, mstrPassword)
            Else
                rootEntry = New DirectoryEntry("LDAP://" & mstrHostName)
            End If
            Dim arrProperties As String() = New String() {"name", "description"}
            searcher = New DirectorySearcher(rootEntry, "(objectclass=group)", arrProperties)
            searcher.CacheResults = False
            ' A page size makes the searcher use paged results, so groups beyond the server's
            ' per-search limit are still returned; results are not cached because each is read
            ' once.
            searcher.PageSize = 1000
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information of {1}", mstrTabName, mstrHostName))
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                strSQL = "SELECT * FROM [tblAllGroups] WHERE 1=2"
                strGroupUserSQL = "SELECT * FROM [tblGroups] WHERE 1=2"
                blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
            Else
                strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblAllGroups] where 1=2"
                strGroupUserSQL = "Select * FROM [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblGroups] where 1=2"
                blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
            End If
            If blnIsSuccess Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Call SELLETOCommon.mGlob.OpenRecordSet(objGroupRS, strGroupUserSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    Call SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objGroupRS, strGroupUserSQL)
                End If
                If blnReturn Then
                    objProcessingDlg.EnableCancelButton(True)
                    ' Cancel is checked per group and again per property; cancelling inside the
                    ' property loop still writes the current group's row, and the outer check
                    ' stops at the next group.
                    For Each searchResult As SearchResult In searcher.FindAll()
                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                        If mblnReportCollectionCanceled Then
                            Exit For
                        End If
                        strDescription = String.Empty
                        ' SearchResult property names are lower case, so the exact comparisons
                        ' match; with several values the last one is kept.
                        For Each strPropName In searchResult.Properties.PropertyNames
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled Then
                                Exit For
                            End If
                            If strPropName = "name" Or strPropName = "description" Then
                                If strPropName = "name" Then
                                    For Each objValue In searchResult.Properties("name")
                                        strGroupName = objValue.ToString()
                                        mstrGroupName = objValue.ToString()
                                    Next
                                End If
                                If strPropName = "description" Then
                                    For Each objValue In searchResult.Properties("description")
                                        strDescription = objValue.ToString()
                                    Next
                                End If
                            End If
                        Next
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information of {1} {2} Processing group: {3}", mstrTabName, mstrHostName, vbCrLf, mstrGroupName))
                        objRS.AddNew()
                        objRS("Server Name") = strServerName
                        objRS("Group Name") = strGroupName
                        objRS("Description") = strDescription
                        If Err.Number <> 0 Then
                            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "EnumerateGroups")
                            objRS.CancelUpdate()
                        End If
                        objRS.Update()
                        ' searchResult.Path is the group's full LDAP path, which GetGroupMembers
                        ' binds to.
                        GetGroupMembers(objGroupRS, strServerName, searchResult.Path, strGroupName, strDescription)
                    Next
                End If
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                End If
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseRecordset(objGroupRS, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(objGroupRS)
                End If
            End If
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
            End If
        Catch ex As Exception
            Call ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName,
                Err.Number, ex.Message, Const_module, "EnumerateGroups",
                "Users", TimeStamp)
        Finally
            If Not ObjDBConn Is Nothing Then
                ObjDBConn = Nothing
            End If
            If Not objRS Is Nothing Then
                objRS = Nothing
            End If
            rootEntry = Nothing
            searcher = Nothing
            strSQL = Nothing
            strServerName = Nothing
            strPropName = Nothing
            objValue = Nothing
            strGroupName = Nothing
            strDescription = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes every member of one domain group. Users whose primary group is this group do not
    ''' appear in its member attribute, so the group's primary group token is read first and
    ''' EnumerateEntireDirectory adds objects whose primarygroupid equals it; the explicit members
    ''' from GetMemberValues follow. Both steps stop early on cancel.
    ''' </summary>
    Public Function GetGroupMembers(ByRef objRecdSet As Object, ByVal FormattedServerName As String, ByVal strGrouppath As String,
                                    ByVal GroupName As String, ByVal GroupDescription As String) As Boolean
        Dim lngGroupToken As Integer
        Dim groupEntry As DirectoryEntry
        Try
            groupEntry = New DirectoryEntry(strGrouppath)
            ' Credentials are set on the entry before the first property read, which is when the
            ' bind happens.
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                groupEntry.Username = mstrUserName
                groupEntry.Password = mstrPassword
            End If
            If groupEntry IsNot Nothing Then
                ' If the token cannot be read it stays 0, and the directory search then looks for
                ' primarygroupid=0.
                GetGroupToken(groupEntry, lngGroupToken)
                If lngGroupToken = 517 Or lngGroupToken = 515 Or lngGroupToken = 516 Or lngGroupToken = 514 Or lngGroupToken = 513 Or lngGroupToken = 518 Then
                    EnumerateEntireDirectory(objRecdSet, lngGroupToken, GroupName, GroupDescription)
                    For Each groupMember As Object In GetMemberValues(groupEntry)
                        If objProcessingDlg.mblnCollectionCanceled Then
                            Exit For
                        End If
                        ' Each value is a distinguished name; the five-argument
                        ' StoreUserProperties builds the LDAP path from it.
                        StoreUserProperties(objRecdSet, FormattedServerName, groupMember.ToString(), GroupName, GroupDescription)
                    Next
                Else
                    EnumerateEntireDirectory(objRecdSet, lngGroupToken, GroupName, GroupDescription)
                    For Each groupMember As Object In GetMemberValues(groupEntry)
                        If objProcessingDlg.mblnCollectionCanceled Then
                            Exit For
                        End If
                        StoreUserProperties(objRecdSet, FormattedServerName, groupMember.ToString(), GroupName, GroupDescription)
                    Next
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetGroupMembers1")
        Finally
            groupEntry = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a large member attribute in ranges. Each pass asks for member;range=start-* and the
    ''' server names the slice it returned, for example member;range=0-1499 with 1500 values, so
    ''' start moves to 1500 and another pass runs. The pass whose name ends in -* is the last, and
    ''' an empty slice also ends the loop.
    ''' </summary>
    Private Function GetMemberValues(ByVal entry As DirectoryEntry) As List(Of String)
        Dim lstMembers As New List(Of String)
        Dim intStart As Integer = 0
        Dim blnDone As Boolean = False
        Do While Not blnDone
            blnDone = True
            ' A base-scope search on the entry itself returns just this one object's attribute
            ' slice.
            Dim rangeSearcher As New DirectorySearcher(entry, "(objectClass=*)", New String() {"member;range=" & intStart & "-*"}, SearchScope.Base)
            Dim rangeResult As SearchResult = rangeSearcher.FindOne()
            ' Disposed right away because a new searcher is built for each range.
            rangeSearcher.Dispose()
            If rangeResult IsNot Nothing Then
                For Each strRangeName As String In rangeResult.Properties.PropertyNames
                    If strRangeName.StartsWith("member;range=", StringComparison.OrdinalIgnoreCase) Then
                        For Each objMember As Object In rangeResult.Properties(strRangeName)
                            lstMembers.Add(objMember.ToString())
                        Next
                        ' A slice counts as partial only when its name does not end in -* and it
                        ' held values; the next start is the old start plus the count received.
                        If Not strRangeName.EndsWith("-*") AndAlso rangeResult.Properties(strRangeName).Count > 0 Then
                            intStart = intStart + rangeResult.Properties(strRangeName).Count
                            blnDone = False
                        End If
                    End If
                Next
            End If
        Loop
        ' A directory that does not answer ranged reads returns no ranged value; the member
        ' attribute is then read as a whole.
        If lstMembers.Count = 0 Then
            For Each objMember As Object In entry.Properties("member")
                lstMembers.Add(objMember.ToString())
            Next
        End If
        Return lstMembers
    End Function

    ''' <summary>
    ''' primarygrouptoken is computed by the server only on request, so RefreshCache loads it
    ''' explicitly before it is read. The value goes to the ByRef token; on a failure it is logged
    ''' and the token keeps the caller's value.
    ''' </summary>
    Public Sub GetGroupToken(ByVal BindedGroupEntry As DirectoryEntry, ByRef lngGroupToken As Integer)
        Dim strToken As String
        Try
            If BindedGroupEntry IsNot Nothing Then
                BindedGroupEntry.RefreshCache(New String() {"primarygrouptoken"})
                For Each strToken In BindedGroupEntry.Properties("primarygrouptoken")
                    If objProcessingDlg.mblnCollectionCanceled Then
                        Exit For
                    End If
                    lngGroupToken = CInt(strToken)
                Next
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetGroupToken")
        End Try
    End Sub

    ''' <summary>
    ''' Searches the whole domain under the host's LDAP root for objects whose primarygroupid equals
    ''' the token and writes one member row for each through the four-argument StoreUserProperties.
    ''' For a token of 600 the filter is (&amp;(primarygroupid=600)(objectclass=*)).
    ''' </summary>
    Public Function EnumerateEntireDirectory(ByRef objRecdSet As Object, ByVal lngPrimaryGroupToken As Integer,
                                             ByVal MainGroupName As String, ByVal MainGroupDescription As String) As Boolean
        Dim rootEntry As DirectoryEntry
        Dim searcher As DirectorySearcher
        Dim searchResult As SearchResult
        Dim searchResults As SearchResultCollection = Nothing
        Dim strLDAPPath As String = String.Empty
        Dim strFilter As String = String.Empty
        Try
            Dim arrProperties As String()
            objProcessingDlg.SetReportItemDescription("Enumerating : " & MainGroupName)
            strFilter = String.Concat("(&(primarygroupid=" & lngPrimaryGroupToken & ")(objectclass=*))")
            strLDAPPath = String.Concat("LDAP://" & mstrHostName)
            rootEntry = New DirectoryEntry(strLDAPPath)
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                rootEntry.Username = mstrUserName
                rootEntry.Password = mstrPassword
            End If
            If rootEntry IsNot Nothing Then
                arrProperties = New String() {"name", "displayname"}
                searcher = New DirectorySearcher(rootEntry, strFilter, arrProperties)
                ' SizeLimit 0 leaves the cap to the server, and PageSize turns on paging so
                ' results past that cap keep coming.
                searcher.SizeLimit = 0
                searcher.Filter = strFilter
                searcher.PageSize = 999
                searcher.CacheResults = False
                ' Tombstone is off, so deleted objects that still carry a matching primarygroupid
                ' are left out of the member rows.
                searcher.Tombstone = False
                searchResults = searcher.FindAll()
                For Each searchResult In searchResults
                    If objProcessingDlg.mblnCollectionCanceled Then
                        Exit For
                    End If
                    StoreUserProperties(objRecdSet, searchResult.Path, MainGroupName, MainGroupDescription)
                Next
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "EnumerateEntireDirectory")
        Finally
            ' The result collection holds unmanaged search resources, so it is disposed here even
            ' after an error.
            If searchResults IsNot Nothing Then
                searchResults.Dispose()
            End If
            searcher = Nothing
            rootEntry = Nothing
            strLDAPPath = Nothing
            searchResult = Nothing
            strFilter = Nothing
        End Try
    End Function

    Public Function StoreUserProperties(ByRef objRecordset As Object, ByVal FormattedServerName As String, ByVal UserAdspath As String,
                                        ByVal strGroupName As String, ByVal strGroupDescription As String) As Boolean
        Dim userEntry As DirectoryEntry
        Dim strAccountName As String
        Dim userSid As System.Security.Principal.SecurityIdentifier
        Dim objByte As Byte()
        Dim strPath As String = String.Empty
        Dim strName As String = String.Empty
        objByte = Nothing
        userSid = Nothing
        strAccountName = String.Empty
        Try
            strPath = String.Concat("LDAP://" & mstrHostName & "/" & UserAdspath.Replace("/", "\/"))
            userEntry = New DirectoryEntry(strPath)
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                userEntry.Username = mstrUserName
                userEntry.Password = mstrPassword
            End If
            ' Iterating the name values means a missing name leaves strName empty instead of
            ' failing.
            For Each strValue As String In userEntry.Properties("name")
                strName = strValue
            Next
            objByte = CType(userEntry.Properties("objectSid").Value, Byte())
            userSid = New System.Security.Principal.SecurityIdentifier(objByte, 0)
            ' Account Name comes from the SID resolved against the host, while Display Name holds
            ' the directory name.
            SELLETOCommon.Utilities.ConvertSIDToAccountName(userSid, mstrHostName, strAccountName)
            userSid = Nothing
            objByte = Nothing
            objProcessingDlg.SetReportItemDescription("Currently processing member:" & Space(1) & strName)
            ' Host Name comes from FormattedServerName, which EnumerateGroups sets to the host
            ' with a leading double backslash.
            objRecordset.Addnew()
            objRecordset("Host Name") = FormattedServerName
            objRecordset("Member of") = strGroupName
            objRecordset("Membership Group Description") = strGroupDescription
            objRecordset("Display Name") = strName
            objRecordset("Account Name") = strAccountName
            If Err.Number <> 0 Then
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "StoreUserProperties1")
                objRecordset.CancelUpdate()
            End If
            objRecordset.Update()
            userEntry = Nothing
        Catch ex As Exception
            ' The log entry includes the member's path so a failing member can be found.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description & "AdsPath: " & UserAdspath, Const_module, "StoreUserProperties1")
        Finally
            strName = Nothing
            If userEntry IsNot Nothing Then
                userEntry = Nothing
            End If
            strPath = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Variant for primary-group members found by EnumerateEntireDirectory: the search result path
    ''' is already a full LDAP path and is bound as is, and the name fills both Display Name and
    ''' Account Name with no SID lookup. Host Name is built from the host field rather than passed
    ''' in.
    ''' </summary>
    Public Function StoreUserProperties(ByRef objRecordset As Object, ByVal UserAdspath As String,
                                        ByVal strGroupName As String, ByVal strGroupDescription As String) As Boolean
        Dim userEntry As DirectoryEntry = Nothing
        Dim strName As String = String.Empty
        Try
            userEntry = New DirectoryEntry(UserAdspath)
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                userEntry.Username = mstrUserName
                userEntry.Password = mstrPassword
            End If
            For Each strValue As String In userEntry.Properties("name")
                strName = strValue
            Next
            objProcessingDlg.SetReportItemDescription("Currently processing:" & Space(1) & strName)
            objRecordset.Addnew()
            objRecordset("Host Name") = "\\" & mstrHostName
            objRecordset("Member of") = strGroupName
            objRecordset("Membership Group Description") = strGroupDescription
            objRecordset("Display Name") = strName
            objRecordset("Account Name") = strName
            If Err.Number <> 0 Then
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "StoreUserProperties2")
                objRecordset.CancelUpdate()
            End If
            objRecordset.Update()
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description & "AdsPath: " & UserAdspath, Const_module, "StoreUserProperties2")
        Finally
            userEntry = Nothing
            strName = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the Privileges tab: opens the LSA policy on the host and, for each user right in the
    ''' table from GetUserRigths, lists the accounts holding it, writing one tblPrivileges row per
    ''' account. Each dictionary value holds the string passed to LSA at index 0 and the display
    ''' text stored in the Privilege column at index 1.
    ''' </summary>
    Public Sub CollectPrivileges()
        Dim policyHandle As IntPtr
        Dim rightsBuffer As IntPtr
        Dim intTotal As Integer
        Dim intCount As Integer
        Dim accountsBuffer As IntPtr
        Dim lstAccounts As List(Of String)
        Dim blnIsSuccess As Boolean
        Dim intResult As Integer
        Dim lsaRight As SELLETOCommon.Utilities.LSA_UNICODE_STRING
        Dim intEnumResult As Integer
        Dim ObjDBConn As Object
        Dim objAttributes As SELLETOCommon.Utilities.LSA_OBJECT_ATTRIBUTES
        Dim objRS As Object
        Dim dicRights As Dictionary(Of String, String()) = Nothing
        Dim strSQL As String = String.Empty
        ObjDBConn = Nothing
        objRS = Nothing
        blnIsSuccess = False
        Dim blnReturn As Boolean = False
        Dim lsaSystemName As SELLETOCommon.Utilities.LSA_UNICODE_STRING = New SELLETOCommon.Utilities.LSA_UNICODE_STRING
        lsaRight = New SELLETOCommon.Utilities.LSA_UNICODE_STRING
        objAttributes = New SELLETOCommon.Utilities.LSA_OBJECT_ATTRIBUTES
        accountsBuffer = New IntPtr
        lstAccounts = Nothing
        intCount = 0
        objProcessingDlg.SetTitle("Collecting details ...")
        Try
            Dim objWin32Error As System.ComponentModel.Win32Exception
            Dim objLsaError As System.ComponentModel.Win32Exception
            dicRights = SELLETOCommon.Utilities.GetUserRigths
            ' The attributes structure must carry its own size in Length before it is passed to
            ' LsaOpenPolicy; its other members stay at their defaults.
            objAttributes.Length = System.Runtime.InteropServices.Marshal.SizeOf(GetType(SELLETOCommon.Utilities.LSA_OBJECT_ATTRIBUTES))
            lsaSystemName = SELLETOCommon.Utilities.InitLsaString(mstrHostName)
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                ' With credentials, a session to the host is opened first so the LSA calls run
                ' under them; RemoveSession in Finally ends it.
                SELLETOCommon.Utilities.EstablishSession(mstrHostName, mstrUserName, mstrPassword, intTotal, 0)
            End If
            ' A zero result means the policy handle is open; 5 and 1722 get fixed messages, and
            ' other status values are converted with LsaNtStatusToWinError.
            intResult = SELLETOCommon.Utilities.LsaOpenPolicy(lsaSystemName, objAttributes, 2049, policyHandle)
            If intResult = 0 Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblPrivileges] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblPrivileges] where 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If
                If blnIsSuccess Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnReturn = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnReturn = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                    End If
                    If blnReturn Then
                        objProcessingDlg.EnableCancelButton(True)
                        ' The number of rights to be checked is logged before the loop starts.
                        SELLETOCommon.mGlob.WriteToLog("0", "Privileges Count: " & dicRights.Count, Const_module, "CollectPrivileges")
                        For Each kvpRight As KeyValuePair(Of String, String()) In dicRights
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If Not mblnReportCollectionCanceled Then
                                objProcessingDlg.SetReportDescription("Collecting User privileges information of: " & mstrHostName)
                                objProcessingDlg.SetReportItemDescription("Processing: " & kvpRight.Value(1))
                                lsaRight = SELLETOCommon.Utilities.InitLsaString(kvpRight.Value(0))
                                ' Returns a buffer and the count of entries in it; the buffer is
                                ' freed after each right, whatever the result.
                                intEnumResult = SELLETOCommon.Utilities.LsaEnumerateAccountsWithUserRight(policyHandle, lsaRight, rightsBuffer, intCount)
                                If intEnumResult = 0 Then
                                    ' GetAccountsWithRight moves the ByRef pointer it is given
                                    ' past the entries it reads, so it gets a copy and
                                    ' rightsBuffer keeps the start address LsaFreeMemory needs.
                                    accountsBuffer = rightsBuffer
                                    lstAccounts = GetAccountsWithRight(accountsBuffer, intCount)
                                    For Each strAccount As String In lstAccounts
                                        objRS.AddNew()
                                        objRS("Host Name") = "\\" & mstrHostName
                                        objRS("Privilege") = kvpRight.Value(1)
                                        objRS("User Name") = strAccount
                                        objRS.Update()
                                    Next
                                    accountsBuffer = IntPtr.Zero
                                    lstAccounts = Nothing
                                ElseIf intEnumResult <> -2147483622 Then
                                    objWin32Error = New System.ComponentModel.Win32Exception(SELLETOCommon.Utilities.LsaNtStatusToWinError(intEnumResult))
                                    If String.Equals(objWin32Error.Message, "Access is denied", StringComparison.CurrentCultureIgnoreCase) Then
                                        ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, "Privilege: " & kvpRight.Value(1),
                                                                  objWin32Error.ErrorCode, objWin32Error.Message, Const_module, "CollectPrivileges",
                                                                  "Users", TimeStamp)
                                    End If
                                    objWin32Error = Nothing
                                End If
                                ' Count and buffer are reset so the next right starts clean and
                                ' the Finally does not free the same buffer again.
                                intCount = 0
                                SELLETOCommon.Utilities.LsaFreeMemory(rightsBuffer)
                                rightsBuffer = IntPtr.Zero
                            Else
                                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "CollectPrivileges-CollectionCancelled by User")
                                Exit For
                            End If
                            ' A fresh structure replaces the one used for this right before the
                            ' next right is set up.
                            lsaRight = New SELLETOCommon.Utilities.LSA_UNICODE_STRING
                        Next
                    End If
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            ElseIf intResult = 5 Then
                ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName, 5, "Access Denied",
                                          Const_module, "CollectPrivileges", "Users", TimeStamp)
            ElseIf intResult = 1722 Then
                ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName, 1722, "The RPC server is unavailable",
                                          Const_module, "CollectPrivileges", "Users", TimeStamp)
            Else
                objLsaError = New System.ComponentModel.Win32Exception(SELLETOCommon.Utilities.LsaNtStatusToWinError(intResult))
                ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName, objLsaError.ErrorCode, objLsaError.Message,
                                          Const_module, "CollectPrivileges", "Users", TimeStamp)
                objLsaError = Nothing
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "CollectPrivileges")
        Finally
            ' Frees a buffer left by an exception mid-loop and closes the policy handle; both are
            ' tested against zero, so a run that never obtained them skips these calls.
            If IntPtr.Zero <> rightsBuffer Then
                SELLETOCommon.Utilities.LsaFreeMemory(rightsBuffer)
                rightsBuffer = IntPtr.Zero
            End If
            If IntPtr.Zero <> policyHandle Then
                SELLETOCommon.Utilities.LsaClose(policyHandle)
                policyHandle = IntPtr.Zero
            End If
            lsaSystemName = New SELLETOCommon.Utilities.LSA_UNICODE_STRING
            dicRights = Nothing
            lstAccounts = Nothing
            If objRS IsNot Nothing Then
                objRS = Nothing
            End If
            If ObjDBConn IsNot Nothing Then
                ObjDBConn = Nothing
            End If
            ' Runs whether or not EstablishSession was called, with intTotal as it stands.
            SELLETOCommon.Utilities.RemoveSession(mstrHostName, intTotal)
        End Try
    End Sub

    ''' <summary>
    ''' Walks a native array of LSA_ENUMERATION_INFORMATION entries, each holding a SID pointer, and
    ''' converts each SID to an account name on the host. The pointer advances by the structure size
    ''' per entry, so with 3 entries of size S it ends 3·S bytes past its start, and the caller's
    ''' variable moves with it. On an error the names read so far are returned.
    ''' </summary>
    Public Function GetAccountsWithRight(ByRef accountsBuffer As IntPtr, ByRef availableAccounts As Integer) As List(Of String)
        Dim strAccountName As String
        Dim accountSid As System.Security.Principal.SecurityIdentifier
        Dim lstAccounts As List(Of String) = Nothing
        Dim enumInfo As SELLETOCommon.Utilities.LSA_ENUMERATION_INFORMATION = New SELLETOCommon.Utilities.LSA_ENUMERATION_INFORMATION
        accountSid = Nothing
        strAccountName = Nothing
        Dim intIndex As Integer
        Try
            lstAccounts = New List(Of String)
            ' availableAccounts is the count returned with the buffer; zero reads nothing and
            ' returns an empty list.
            For intIndex = 0 To availableAccounts - 1
                enumInfo = System.Runtime.InteropServices.Marshal.PtrToStructure(accountsBuffer, GetType(SELLETOCommon.Utilities.LSA_ENUMERATION_INFORMATION))
                accountSid = New System.Security.Principal.SecurityIdentifier(enumInfo.PSid)
                SELLETOCommon.Utilities.ConvertSIDToAccountName(accountSid, mstrHostName, strAccountName)
                ' The name string is stored, so nothing in the list refers to the native buffer
                ' once it is freed.
                lstAccounts.Add(strAccountName)
                accountsBuffer = IntPtr.Add(accountsBuffer, System.Runtime.InteropServices.Marshal.SizeOf(GetType(SELLETOCommon.Utilities.LSA_ENUMERATION_INFORMATION)))
                accountSid = Nothing
                strAccountName = Nothing
                enumInfo = New SELLETOCommon.Utilities.LSA_ENUMERATION_INFORMATION
            Next
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetAccountsWithRight")
        End Try
        Return lstAccounts
    End Function

    ''' <summary>
    ''' Domain User-Groups collector: for each user found through a Domain PrincipalContext it
    ''' appends a tblUsers row and passes the same context to GetUserMemberof, which writes the
    ''' user's group rows into tblUserGroups. Both recordsets must open on the shared connection or
    ''' no rows are written.
    ''' </summary>
    Public Sub GetUsersFromDC(ByVal UserName As String, ByVal Password As String)
        Dim blnIsSuccess, blnRetUG As Boolean
        Dim ObjDBConn, objRS, objRecdSet As Object
        Dim ctx As PrincipalContext = Nothing
        Dim searcher As PrincipalSearcher
        Dim PsResults As PrincipalSearchResult(Of Principal)
        Dim strSQL As String
        Dim blnRetUsers As Boolean
        Dim strUserGroupSQL As String
        Dim userPrin As UserPrincipal = Nothing
        PsResults = Nothing
        searcher = Nothing
        strSQL = String.Empty
        strUserGroupSQL = String.Empty
        ObjDBConn = Nothing
        objRS = Nothing
        blnIsSuccess = False
        blnRetUsers = False
        blnRetUG = False
        objRecdSet = Nothing
        Try
            objProcessingDlg.SetTitle("Collecting details ...")
            If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                ctx = New PrincipalContext(ContextType.Domain, mstrHostName, UserName, Password)
            Else
                ctx = New PrincipalContext(ContextType.Domain, mstrHostName)
            End If
            objProcessingDlg.SetReportDescription("Collecting users " & mstrTabName & " Information of " & mstrHostName)
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
            userPrin = New UserPrincipal(ctx)
            searcher = New PrincipalSearcher(userPrin)
            PsResults = searcher.FindAll
            If Not (PsResults Is Nothing) Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    strSQL = "Select * from [tblUsers] where 1=2"
                    strUserGroupSQL = "SELECT * FROM [tblUserGroups] WHERE 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenConnection(ObjDBConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUsers] where 1=2"
                    strUserGroupSQL = "SELECT * FROM [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Users", TimeStamp) & "tblUserGroups] WHERE 1=2"
                    blnIsSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(ObjDBConn, mstrReportDBName)
                End If
                If blnIsSuccess Then
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        blnRetUsers = SELLETOCommon.mGlob.OpenRecordSet(objRS, strSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                        blnRetUG = SELLETOCommon.mGlob.OpenRecordSet(objRecdSet, strUserGroupSQL, ObjDBConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnRetUsers = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRS, strSQL)
                        blnRetUG = SELLETOCommon.mGlob.OpenRecordsetEx(ObjDBConn, objRecdSet, strUserGroupSQL)
                    End If
                    If blnRetUsers And blnRetUG Then
                        objProcessingDlg.EnableCancelButton(True)
                        For Each searchentry As UserPrincipal In PsResults
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled Then
                                Exit For
                            End If
                            objProcessingDlg.SetReportDescription(String.Format("Collecting users {0} Information of {1} {2}Processing user: {3}", mstrTabName, mstrHostName, vbCrLf, searchentry.Name))
                            objRS.AddNew()
                            objRS("Server Name") = "\\" & mstrHostName
                            objRS("User Name") = searchentry.Name
                            objRS.UpDate()
                            GetUserMemberof(ctx, searchentry, objRecdSet)
                        Next
                    End If
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                        SELLETOCommon.mGlob.CloseRecordset(objRecdSet, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRecdSet)
                    End If
                End If
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                    SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Call ReportHelper.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName,
                Err.Number, ex.Message, Const_module, "GetUsersFromDC",
                "Users", TimeStamp)
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackEndDatabaseType.Access Then
                SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                SELLETOCommon.mGlob.CloseRecordset(objRecdSet, True)
                SELLETOCommon.mGlob.CloseConnection(ObjDBConn)
            Else
                SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                SELLETOCommon.mGlob.CloseRecordsetEx(objRecdSet)
                SELLETOCommon.mGlob.CloseDBConnectionEx(ObjDBConn)
            End If
        Finally
            If Not objRS Is Nothing Then
                objRS = Nothing
            End If
            If Not objRecdSet Is Nothing Then
                objRecdSet = Nothing
            End If
            If Not ObjDBConn Is Nothing Then
                ObjDBConn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lists a user's groups as rows: the primary group first, then each group in memberOf, which
    ''' does not include the primary group. The primary group's SID is the user's SID up to and
    ''' including its last dash plus primaryGroupID: S-1-5-21-1-2-3-1105 with primaryGroupID 600
    ''' gives S-1-5-21-1-2-3-600.
    ''' </summary>
    Public Function GetUserMemberof(ByVal ctx As PrincipalContext, ByVal currentUser As UserPrincipal, ByRef userGroupRecdSet As Object) As Object
        Dim strGroupDN As String
        Dim groupEntry As DirectoryEntry
        Dim primaryGroup As GroupPrincipal
        Dim memberOfValues As PropertyValueCollection
        Dim strDomainSid, strPrimaryGroupId, strPrimaryGroupSid, strUserSid As String
        Dim userEntry As DirectoryEntry = Nothing
        groupEntry = Nothing
        memberOfValues = Nothing
        strUserSid = String.Empty
        strDomainSid = String.Empty
        strPrimaryGroupId = String.Empty
        strPrimaryGroupSid = String.Empty
        primaryGroup = Nothing
        strGroupDN = String.Empty
        Try
            strUserSid = currentUser.Sid.Value
            ' Mid with InStrRev keeps everything up to and including the last dash, dropping the
            ' user's own relative ID.
            strDomainSid = Mid(strUserSid, 1, InStrRev(strUserSid, "-"))
            userEntry = CType(currentUser.GetUnderlyingObject(), DirectoryEntry)
            memberOfValues = userEntry.Properties("memberOf")
            strPrimaryGroupId = CStr(userEntry.Properties("primaryGroupID").Value)
            strPrimaryGroupSid = strDomainSid & strPrimaryGroupId
            ' Looked up in the caller's context, so the same server and credentials as the user
            ' search apply.
            primaryGroup = GroupPrincipal.FindByIdentity(ctx, IdentityType.Sid, strPrimaryGroupSid)
            ' With no memberOf values only the primary group row is written.
            If memberOfValues.Count > 0 Then
                userGroupRecdSet.AddNew()
                objProcessingDlg.SetReportItemDescription("Currently processing group:" & Space(1) & primaryGroup.Name)
                userGroupRecdSet("Host Name") = "\\" & mstrHostName
                userGroupRecdSet("Display Name") = currentUser.Name
                userGroupRecdSet("Member of") = primaryGroup.Name
                userGroupRecdSet("Membership Group Description") = primaryGroup.Description
                userGroupRecdSet.UpDate()
                For Each strGroupDN In memberOfValues
                    ' Each group has its own handler, so one unreadable group is logged with its
                    ' DN and the rest are still written.
                    Try
                        ' The DN is escaped as in StoreUserProperties: each / becomes \/ so it is
                        ' not read as the path separator.
                        groupEntry = New DirectoryEntry("LDAP://" & mstrHostName & "/" & strGroupDN.Replace("/", "\/"))
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                            groupEntry.Username = mstrUserName
                            groupEntry.Password = mstrPassword
                        End If
                        objProcessingDlg.SetReportItemDescription("Currently processing group:" & Space(1) & groupEntry.Properties("name").Value)
                        userGroupRecdSet.AddNew()
                        userGroupRecdSet("Host Name") = "\\" & mstrHostName
                        userGroupRecdSet("Member of") = groupEntry.Properties("name").Value
                        userGroupRecdSet("Membership Group Description") = groupEntry.Properties("Description").Value
                        userGroupRecdSet("Display Name") = currentUser.Name
                        userGroupRecdSet.UpDate()
                    Catch ex As Exception
                        SELLETOCommon.mGlob.WriteToLog(Err.Number, "DN: " & strGroupDN & "    " & Err.Description, Const_module, "GetUserMemberof1")
                    Finally
                        strGroupDN = Nothing
                        groupEntry = Nothing
                    End Try
                Next
            Else
                userGroupRecdSet.AddNew()
                objProcessingDlg.SetReportItemDescription("Currently processing group:" & Space(1) & primaryGroup.Name)
                userGroupRecdSet("Host Name") = "\\" & mstrHostName
                userGroupRecdSet("Display Name") = currentUser.Name
                userGroupRecdSet("Member of") = primaryGroup.Name
                userGroupRecdSet("Membership Group Description") = primaryGroup.Description
                userGroupRecdSet.UpDate()
            End If
        Catch ex As Exception
            ' A failure outside the per-group loop, such as a primary group that cannot be found,
            ' is logged and the user keeps any rows already written.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Const_module, "GetUserMemberof")
        Finally
            memberOfValues = Nothing
            strUserSid = Nothing
            strDomainSid = Nothing
            strPrimaryGroupId = Nothing
            strPrimaryGroupSid = Nothing
            primaryGroup = Nothing
            strGroupDN = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs after DoWork returns: closes the dialog, which ends ShowDialog in CollectData, and
    ''' otherwise writes the collection status the same way schedule mode does. A cancel made
    ''' through the dialog ends the collector loop normally, so it reaches the status branch and is
    ''' recorded as C.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim objDBConn As Object = Nothing
        Dim Strsql As Object = Nothing
        Dim strDateTime As String = String.Empty
        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
            'do nothing
        Else
            objProcessingDlg.CloseDialog()

            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If
            Dim collectionStatus As String = "D"
            If mblnReportCollectionComplete = False Then
                collectionStatus = "C"
            End If

            strDateTime = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            Call ReportHelper.SetReportCollectionStatus("", "\\" & mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, collectionStatus, "Users", TimeStamp, strDateTime)

        End If
        ' Cancel is disabled after completion so no further cancel events reach this object.
        objProcessingDlg.EnableCancelButton(False)
    End Sub

    'This code will work like a thread
    Private Sub BackGroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' The sender is the worker started in PrepareReport; it is stored back into the shared
        ' field with progress and cancellation support turned on.
        ProcessingDialog.mBackGroundWorker = CType(sender, BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        ' Cancellation is tested only here, before any collector starts; after that the collectors
        ' rely on the dialog's flag.
        If ProcessingDialog.mBackGroundWorker.CancellationPending = True Then
            mblnReportCollectionCanceled = True
            Exit Sub
        End If
        ' Same dispatch as schedule mode in PrepareReport, here on the worker thread, so the
        ' collectors update the dialog from a non-UI thread through its methods.
        Select Case mstrTabName
            Case "General", "Status", "Logon"
                If IsDc = False Then
                    GetUserGeneralDetailsDir()
                Else
                    DomainsCount = DomainDcNames.Count
                    objProcessingDlg.ShowProgressBar(False)
                    GetUserDetailsFromDC(mstrUserName, mstrPassword)
                End If
            Case "Privileges"
                CollectPrivileges()
            Case "User-Groups"
                If IsDc = False Then
                    GetLocalUsersDir()
                Else
                    objProcessingDlg.ShowProgressBar(False)
                    GetUsersFromDC(mstrUserName, mstrPassword)
                End If
            Case "Group-Members"
                If IsDc = False Then
                    GetLocalGroupsDir()
                Else
                    CollectGroups()
                End If
        End Select
    End Sub
End Class
