Imports ARKWECommon
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Collects local or domain users and groups, or the shares of one host, into the report database.
''' The work runs on a background worker behind a processing dialog.
''' </summary>
Public Class Enumerator
    Inherits SELLETOCommon.DataCollectionBase
    ''' <summary>
    ''' Source name written with every log entry from this class.
    ''' </summary>
    Private Const mstrModuleName As String = "EnumeratorDataCom"
    ''' <summary>
    ''' Chooses the domain (PrincipalContext) path over the local WinNT path for users and groups.
    ''' </summary>
    Public Property IsDc As Boolean

    ''' <summary>
    ''' Used by every enumerator except EnumerateADUserAccountsEX; assigned only in CollectData.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    Private WithEvents objProcessingDlg1 As ProcessingDialog1
    'declared to display progress of report
    Friend WithEvents mBackGroundWorker As New BackgroundWorker
    Private mProcessDetailInfo As ProcessDetailInfo

    ''' <summary>
    ''' Frees buffers allocated by the NetApi functions, such as the share array filled by
    ''' NetShareEnum.
    ''' </summary>
    Public Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" (ByVal buffer As IntPtr) As Integer

    'following functions are used to hook properties of other assemblies to dataengine
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the target host, tab and report database in the base-class fields that the worker
    ''' reads, then shows the processing dialog. Errors are logged under "CollectData" and not
    ''' passed back to the caller.
    ''' </summary>
    Public Sub CollectData(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String)
        Dim objProgressDlg As ProgressDialog
        On Error GoTo ErrHandler
        'assign values to mutators
        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        objProcessingDlg = New ProcessingDialog()
        objProgressDlg = New ProgressDialog()
        objProcessingDlg.ProgressDialog = objProgressDlg
        objProcessingDlg.DataCollectorObject = Me
        ' The cancel button is hidden while the dialog opens; PrepareReport and the enumeration
        ' loops enable it once work is under way.
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        objProgressDlg.Dispose()
        Exit Sub
ErrHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
    End Sub

    ''' <summary>
    ''' Same setup as CollectData but with ProcessingDialog1 and frmProgressDialog1. Only
    ''' objProcessingDlg1 is set, so objProcessingDlg stays unassigned on this path.
    ''' </summary>
    Public Sub CollectDataEX(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String)
        Dim objProgressDlg As frmProgressDialog1
        On Error GoTo ErrHandler
        'assign values to mutators
        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        objProcessingDlg1 = New ProcessingDialog1()
        objProgressDlg = New frmProgressDialog1()
        ' Both the flag and the control's visibility are cleared so the bar stays hidden.
        objProgressDlg.IncludeProgressBar = False
        objProgressDlg.pbrProgress.Visible = False
        objProcessingDlg1.ProgressDialog = objProgressDlg
        objProcessingDlg1.DataCollectorObject = Me
        objProcessingDlg1.ShowCancelButton(False)
        objProcessingDlg1.CancelButtonEnabled = False
        objProcessingDlg1.ShowDialog(False)
        Exit Sub
ErrHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectDataEX")
    End Sub

    ''' <summary>
    ''' Starts the collection on a new worker stored in the shared
    ''' ProcessingDialog.mBackGroundWorker. objProcessingDlg must already be assigned, as
    ''' CollectData does, or the first call throws and is only logged.
    ''' </summary>
    Public Sub PrepareReport()
        Try
            Dim objProgressDlg As ProgressDialog
            objProcessingDlg.EnableCancelButton(True)
            objProcessingDlg.ShowCancelButton(True)
            objProcessingDlg.ShowProgressBar(False)
            objProcessingDlg.SetReportDescription("Preparing to Enumerate...")
            Cursor.Current = Cursors.Default
            'a new thread is created
            ProcessingDialog.mBackGroundWorker = New BackgroundWorker()
            ' Both handlers are attached before RunWorkerAsync, so the completion event cannot be
            ' raised before ReleaseResources is listening.
            AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf CollectData
            AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf ReleaseResources
            ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
            objProgressDlg = New ProgressDialog()
            If objProgressDlg.InvokeRequired Then
                objProgressDlg.Invoke(New MethodInvoker(Sub() objProgressDlg = New ProgressDialog()))
                Exit Try
            End If
            objProgressDlg = New ProgressDialog()
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, ex.Message, mstrModuleName, "PrepareReport")
        End Try
        ' Set after the Try, so the wait cursor is shown even when starting the worker failed.
        Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Writes one "User" row per local account of mstrHostName into the accounts table. Failures
    ''' are logged with the host name and not rethrown.
    ''' </summary>
    Public Sub EnumerateLocalUserAccounts()
        Dim dsEntry As DirectoryEntry = Nothing
        Dim m_strSQL As String = String.Empty, _
                m_adoConnection As Object = Nothing, _
                m_adoRecordset As Object = Nothing, _
                m_blnReturnValue As Boolean = False, _
                blnResultOK As Boolean = False, _
                m_strAccountName As String = Nothing
        Dim myDsEntriesCollection As DirectoryEntries = Nothing

        Try
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            objProcessingDlg.SetTitle("Enumerating Users ...")
            objProcessingDlg.SetReportDescription("Collecting user accounts in \\" & mstrHostName & "...")
            objProcessingDlg.SetReportItemDescription("Please Wait...")
            objProcessingDlg.ShowProgressBar(False)
            'if no username name and password is provided connect to local machine
            'else connect to machine with provided username and password
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                dsEntry = New DirectoryEntry("WinNT://" & mstrHostName, mstrUserName, mstrPassword)
            Else
                dsEntry = New DirectoryEntry("WinNT://" & mstrHostName)
            End If
            myDsEntriesCollection = dsEntry.Children
            ' The filter must be in place before Children is enumerated; without it the loop would
            ' also see groups and services and write them as users.
            myDsEntriesCollection.SchemaFilter.Add("user")
            If Not (myDsEntriesCollection Is Nothing) Then
                'open a db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The condition 1=2 is never true, so the recordset opens empty but carries
                    ' the table's columns. AddNew can then append rows without reading any
                    ' existing ones.
                    m_strSQL = "Select * from [tblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenConnection(m_adoConnection, mstrReportDBName)
                Else
                    ' The SQL back end prefixes the table name, e.g. a prefix "R_" gives
                    ' [R_EnumerationtblAllAccounts]. The close calls further down must take the
                    ' same branch on BackEndDatabase as the open calls here, so the Ex helpers are
                    ' always paired with each other.
                    m_strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenDBConnectionEx(m_adoConnection, mstrReportDBName)
                End If
                'did we successfully open a db connection
                If blnResultOK Then
                    'create a recordset on top of existing connection
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordSet(m_adoRecordset, _
                                    m_strSQL, m_adoConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, _
                                    SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordsetEx(m_adoConnection, m_adoRecordset, _
                                    m_strSQL)
                    End If
                    If blnResultOK Then
                        objProcessingDlg.EnableCancelButton(True)
                        For Each myDsEntry As DirectoryEntry In myDsEntriesCollection
                            ' Polled once per entry, so a cancel takes effect before the next
                            ' entry is started and never leaves a half-filled row.
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled = True Then
                                'if we just exited then we would need to release all objects not handled by GC
                                Exit For
                            End If
                            objProcessingDlg.SetReportItemDescription("Processing : " & myDsEntry.Name)
                            m_adoRecordset.AddNew()

                            Dim mySID() As Byte = Nothing, _
                                myS As SecurityIdentifier = Nothing
                            ' A missing or non-binary ObjectSid throws here or in the
                            ' SecurityIdentifier constructor. That ends the whole enumeration in
                            ' Catch rather than skipping one entry, and rows already written by
                            ' UpDate remain in the table.
                            mySID = DirectCast(myDsEntry.Properties("ObjectSid").Value, Byte())
                            ' The binary SID is read from offset 0 of the array.
                            myS = New SecurityIdentifier(mySID, 0)

                            m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                            m_adoRecordset.Fields("Account Type").Value = "User"

                            'convert sid to Account Name
                            If SELLETOCommon.Utilities.ConvertSIDToAccountName(myS, mstrHostName, m_strAccountName) Then
                                m_adoRecordset.Fields("Account Name").Value = m_strAccountName
                            Else
                                m_adoRecordset.Fields("Account Name").Value = myDsEntry.Name
                            End If
                            ' Cleared so the name resolved for one entry is never passed into the
                            ' lookup for the next.
                            m_strAccountName = Nothing
                            m_adoRecordset.UpDate()
                        Next
                    End If
                    'close recordset
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        SELLETOCommon.mGlob.CloseRecordset(m_adoRecordset, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(m_adoRecordset)
                    End If
                End If
                'clean up db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    SELLETOCommon.mGlob.CloseConnection(m_adoConnection)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(m_adoConnection)
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, mstrHostName & Space(3) & Err.Description, mstrModuleName, "EnumerateLocalUserAccounts")
        Finally
            ' The helper takes Nothing and already-closed objects, so this closes only what an
            ' exception left open.
            SELLETOCommon.mGlob.CloseDatabaseConnectionForInsert(m_adoRecordset, m_adoConnection)
            If Not (m_adoRecordset Is Nothing) Then
                m_adoRecordset = Nothing
            End If
            If Not (m_adoConnection Is Nothing) Then
                m_adoConnection = Nothing
            End If
            myDsEntriesCollection = Nothing
            dsEntry = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one "User" row per user principal found in the domain of mstrHostName.
    ''' </summary>
    Public Sub EnumerateADUserAccounts()
        Dim m_adoConnection As Object = Nothing, _
                m_adoRecordset As Object = Nothing, _
                m_blnReturnValue As Boolean = False, _
                m_strSQL As String = String.Empty, _
                blnResultOK As Boolean = False, _
                m_strAccountName As String = Nothing
        'Declare objects to store Domain connection information. 
        Dim DomainCntxt As PrincipalContext = Nothing
        'Declare a UserPrincipal object used to define the user for which 
        'you are querying for. 
        Dim myUser As UserPrincipal = Nothing

        'Declare a PrincipalSearcher object to do the search using UserPrincipal as the
        'query by example object, and then a principal searchResult object to hold 
        'the collection of users returned by the search.
        Dim mySearchResultColl As PrincipalSearchResult(Of Principal) = Nothing
        Dim myPrincipalSearch As PrincipalSearcher = Nothing

        ' Try...Catch...Finally to catch any exceptions and perform all cleanup.
        Try
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            objProcessingDlg.SetTitle("Enumerating Users...")
            objProcessingDlg.SetReportDescription("Collecting user accounts in \\" & mstrHostName & "...")
            objProcessingDlg.SetReportItemDescription("Please Wait...")
            objProcessingDlg.ShowProgressBar(False)
            ' Specify Domain to search
            'if no username name and password is provided connect to local machine
            'else connect to machine with provided username and password
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                DomainCntxt = New PrincipalContext(ContextType.Domain, mstrHostName, mstrUserName, mstrPassword)
            Else
                DomainCntxt = New PrincipalContext(ContextType.Domain, mstrHostName)
            End If
            'Setup the user object with filter as the objectclass of the attribute to retrieve.
            myUser = New UserPrincipal(DomainCntxt)

            'Initialize the PrincipalSearcher object to search for the user object.
            myPrincipalSearch = New PrincipalSearcher(myUser)

            'Perform the search and get the resulting collection.
            mySearchResultColl = myPrincipalSearch.FindAll()
            'enumerate account's name from user principals returned from FindAll query
            If Not (mySearchResultColl Is Nothing) Then
                'open a db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    m_strSQL = "Select * from [tblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenConnection(m_adoConnection, mstrReportDBName)
                Else
                    m_strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenDBConnectionEx(m_adoConnection, mstrReportDBName)
                End If
                'did we successfully open a db connection
                If blnResultOK Then
                    'create a recordset on top of existing connection
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordSet(m_adoRecordset, _
                                    m_strSQL, m_adoConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, _
                                    SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordsetEx(m_adoConnection, m_adoRecordset, _
                                    m_strSQL)
                    End If
                    If blnResultOK Then
                        objProcessingDlg.EnableCancelButton(True)
                        ' For Each casts each result to UserPrincipal; a result of any other type
                        ' throws InvalidCastException and ends the loop in Catch.
                        For Each currentPrinciapl As UserPrincipal In mySearchResultColl
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled = True Then
                                'if we just exited then we would need to release all objects not handled by GC
                                Exit For
                            End If
                            objProcessingDlg.SetReportItemDescription("Processing: " & _
                                                currentPrinciapl.SamAccountName)
                            'add a row to recordset
                            m_adoRecordset.AddNew()
                            m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                            m_adoRecordset.Fields("Account Type").Value = "User"
                            'convert sid to Account Name
                            If SELLETOCommon.Utilities.ConvertSIDToAccountName(currentPrinciapl.Sid, mstrHostName, m_strAccountName) Then
                                m_adoRecordset.Fields("Account Name").Value = m_strAccountName
                            Else
                                m_adoRecordset.Fields("Account Name").Value = currentPrinciapl.SamAccountName
                            End If
                            m_strAccountName = Nothing
                            'write data to recordset
                            m_adoRecordset.UpDate()
                        Next
                    End If
                    'close recordset
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        SELLETOCommon.mGlob.CloseRecordset(m_adoRecordset, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(m_adoRecordset)
                    End If
                End If
                'clean up db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    SELLETOCommon.mGlob.CloseConnection(m_adoConnection)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(m_adoConnection)
                End If
            End If
        Catch excep As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, mstrHostName & _
                                            Space(3) & Err.Description, mstrModuleName, _
                                            "EnumerateADUserAccounts")
        Finally
            If Not (mySearchResultColl Is Nothing) Then mySearchResultColl.Dispose()
            If Not (myPrincipalSearch Is Nothing) Then myPrincipalSearch.Dispose()
            If Not (myUser Is Nothing) Then myUser.Dispose()
            If Not (DomainCntxt Is Nothing) Then DomainCntxt.Dispose()
            ' The helper takes Nothing and already-closed objects, so this closes only what an
            ' exception left open.
            SELLETOCommon.mGlob.CloseDatabaseConnectionForInsert(m_adoRecordset, m_adoConnection)
            If Not (m_adoRecordset Is Nothing) Then
                m_adoRecordset = Nothing
            End If
            If Not (m_adoConnection Is Nothing) Then
                m_adoConnection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Domain user enumeration that reports progress through this class's worker and, with
    ''' credentials, also holds a session to the host for the duration.
    ''' </summary>
    Public Sub EnumerateADUserAccountsEX()
        Dim m_adoConnection As Object = Nothing, _
                m_adoRecordset As Object = Nothing, _
                m_blnReturnValue As Boolean = False, _
                m_strSQL As String = String.Empty, _
                blnResultOK As Boolean = False, _
                m_strAccountName As String = Nothing, _
                lngSessionID As Integer = 0
        'Declare objects to store Domain connection information. 
        Dim DomainCntxt As PrincipalContext = Nothing
        'Declare a UserPrincipal object used to define the user for which 
        'you are querying for. 
        Dim myUser As UserPrincipal = Nothing

        'Declare a PrincipalSearcher object to do the search using UserPrincipal as the
        'query by example object, and then a principal searchResult object to hold 
        'the collection of users returned by the search.
        Dim mySearchResultColl As PrincipalSearchResult(Of Principal) = Nothing
        Dim myPrincipalSearch As PrincipalSearcher = Nothing

        ' Try...Catch...Finally to catch any exceptions and perform the all cleanup.
        Try
            mProcessDetailInfo = New ProcessDetailInfo()
            ' Progress goes through this class's own mBackGroundWorker and mProcessDetailInfo
            ' rather than through ProcessingDialog.mBackGroundWorker and objProcessingDlg, so this
            ' method does not depend on CollectData having created objProcessingDlg.
            Call GetProcessInfo("Collecting user accounts in \\" & mstrHostName & "...", "Please Wait...", False, mProcessDetailInfo, 0)
            UpdateBackGroundWorker(mBackGroundWorker, mProcessDetailInfo, 0)
            'if no username name and password is provided connect to local machine
            'else connect to machine with provided username and password
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                DomainCntxt = New PrincipalContext(ContextType.Domain, mstrHostName, mstrUserName, mstrPassword)
                SELLETOCommon.Utilities.EstablishSession(mstrHostName, mstrUserName, mstrPassword, lngSessionID, 0)
            Else
                DomainCntxt = New PrincipalContext(ContextType.Domain, mstrHostName)
            End If
            'Setup the user object with filter as the objectclass of the attribute to retrieve.
            myUser = New UserPrincipal(DomainCntxt)
            'Initialize the PrincipalSearcher object to search for the user object.
            myPrincipalSearch = New PrincipalSearcher(myUser)

            'Perform the search and get the resulting collection.
            mySearchResultColl = myPrincipalSearch.FindAll()
            'enumerate account's name from user principals returned from FindAll query
            If Not (mySearchResultColl Is Nothing) Then
                'open a db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    m_strSQL = "Select * from [tblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenConnection(m_adoConnection, mstrReportDBName)
                Else
                    m_strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenDBConnectionEx(m_adoConnection, mstrReportDBName)
                End If
                'did we successfully open a db connection
                If blnResultOK Then
                    'create a recordset on top of existing connection
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordSet(m_adoRecordset, _
                                    m_strSQL, m_adoConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, _
                                    SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordsetEx(m_adoConnection, m_adoRecordset, _
                                    m_strSQL)
                    End If
                    If blnResultOK Then
                        For Each currentPrinciapl As UserPrincipal In mySearchResultColl
                            ' In this variant cancellation does not leave the loop. Each remaining
                            ' result is still enumerated but adds no row. The flag is not
                            ' refreshed from a dialog inside this method.
                            If mblnReportCollectionCanceled = False Then
                                Call GetProcessInfo("Collecting user accounts in \\" & mstrHostName & "...", _
                                                        "Processing: " & currentPrinciapl.SamAccountName, False, mProcessDetailInfo, 0)
                                UpdateBackGroundWorker(mBackGroundWorker, mProcessDetailInfo, 0)
                                'add a row to recordset
                                m_adoRecordset.AddNew()

                                m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                                m_adoRecordset.Fields("Account Type").Value = "User"
                                'convert sid to Account Name
                                If SELLETOCommon.Utilities.ConvertSIDToAccountName(currentPrinciapl.Sid, mstrHostName, m_strAccountName) Then
                                    m_adoRecordset.Fields("Account Name").Value = m_strAccountName
                                Else
                                    m_adoRecordset.Fields("Account Name").Value = currentPrinciapl.SamAccountName
                                End If
                                m_strAccountName = Nothing

                                'write data to recordset
                                m_adoRecordset.UpDate()
                            End If
                        Next
                    End If
                    SELLETOCommon.Utilities.RemoveSession(mstrHostName, lngSessionID)
                    'close recordset
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        SELLETOCommon.mGlob.CloseRecordset(m_adoRecordset, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(m_adoRecordset)
                    End If
                End If
                'clean up db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    SELLETOCommon.mGlob.CloseConnection(m_adoConnection)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(m_adoConnection)
                End If
            End If
        Catch excep As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "EnumerateADUserAccounts")
        Finally
            ' Runs on every exit, including when no credentials were given and no session was
            ' established; in that case lngSessionID is still 0.
            SELLETOCommon.Utilities.RemoveSession(mstrHostName, lngSessionID)
            If Not (mySearchResultColl Is Nothing) Then mySearchResultColl.Dispose()
            If Not (myPrincipalSearch Is Nothing) Then myPrincipalSearch.Dispose()
            If Not (myUser Is Nothing) Then myUser.Dispose()
            If Not (DomainCntxt Is Nothing) Then DomainCntxt.Dispose()
            ' The helper takes Nothing and already-closed objects, so this closes only what an
            ' exception left open.
            SELLETOCommon.mGlob.CloseDatabaseConnectionForInsert(m_adoRecordset, m_adoConnection)
            If Not (m_adoRecordset Is Nothing) Then
                m_adoRecordset = Nothing
            End If
            If Not (m_adoConnection Is Nothing) Then
                m_adoConnection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per local group, with the scope from groupType in Account Type.
    ''' </summary>
    Public Sub EnumerateLocalGroupAccounts()
        Dim dsEntry As DirectoryEntry = Nothing
        Dim m_blnReturnValue As Boolean = False, _
                m_strSQL As String = String.Empty, _
                blnResultOK As Boolean = False, _
                m_strAccountName As String = Nothing, _
                m_strGroupScope As String = Nothing
        Dim m_adoConnection As Object = Nothing, _
                m_adoRecordset As Object = Nothing
        Dim myDsEntriesCollection As DirectoryEntries = Nothing

        Try
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            objProcessingDlg.SetTitle("Enumerating Groups...")
            objProcessingDlg.SetReportDescription("Collecting groups in \\" & mstrHostName & "...")
            objProcessingDlg.SetReportItemDescription("Please Wait...")
            objProcessingDlg.ShowProgressBar(False)
            'if no username name and password is provided connect to local machine
            'else connect to machine with provided username and password
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                dsEntry = New DirectoryEntry("WinNT://" & mstrHostName, mstrUserName, mstrPassword)
            Else
                dsEntry = New DirectoryEntry("WinNT://" & mstrHostName)
            End If
            myDsEntriesCollection = dsEntry.Children

            ' Limits enumeration to group objects so they can share tblAllAccounts with the user
            ' rows while getting a different Account Type.
            myDsEntriesCollection.SchemaFilter.Add("Group")
            'open a db connection
            If ADConnectionManager.BackEndDatabase = 0 Then
                m_strSQL = "Select * from [tblAllAccounts] where 1=2"
                blnResultOK = SELLETOCommon.mGlob.OpenConnection(m_adoConnection, mstrReportDBName)
            Else
                m_strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where 1=2"
                blnResultOK = SELLETOCommon.mGlob.OpenDBConnectionEx(m_adoConnection, mstrReportDBName)
            End If
            'did we successfully open a db connection
            If blnResultOK Then
                'create a recordset on top of existing connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnResultOK = SELLETOCommon.mGlob.OpenRecordSet(m_adoRecordset, _
                                m_strSQL, m_adoConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, _
                                SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnResultOK = SELLETOCommon.mGlob.OpenRecordsetEx(m_adoConnection, m_adoRecordset, _
                                m_strSQL)
                End If
                If blnResultOK Then
                    objProcessingDlg.EnableCancelButton(True)
                    For Each myDsEntry As DirectoryEntry In myDsEntriesCollection
                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                        objProcessingDlg.SetReportItemDescription("Processing: " & myDsEntry.Name)
                        If mblnReportCollectionCanceled = True Then
                            'if we just exited then we would need to release all objects not handled by GC
                            Exit For
                        End If
                        m_adoRecordset.AddNew()
                        m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                        'try to get the sid attribute. if we can get, try to convert
                        'that to account name else ignore.
                        Dim mySID() As Byte = Nothing, _
                            myS As SecurityIdentifier = Nothing
                        ' As in the user loop, a missing or unreadable ObjectSid throws and ends
                        ' the enumeration in Catch, after AddNew has already begun the row.
                        mySID = DirectCast(myDsEntry.Properties("ObjectSid").Value, Byte())
                        myS = New SecurityIdentifier(mySID, 0)

                        'convert sid to Account Name
                        If SELLETOCommon.Utilities.ConvertSIDToAccountName(myS, mstrHostName, m_strAccountName) Then
                            m_adoRecordset.Fields("Account Name").Value = m_strAccountName
                        Else
                            m_adoRecordset.Fields("Account Name").Value = myDsEntry.Name
                        End If
                        m_strAccountName = Nothing
                        ' CLng of a missing groupType value (Nothing) gives 0, so
                        ' GetLocalGroupScope then receives 0 rather than an exception being
                        ' raised.
                        m_strGroupScope = GetLocalGroupScope(CLng(myDsEntry.Properties("groupType").Value))
                        ' Stored as the scope text followed by " Group", the same shape the domain
                        ' group path writes from GroupScope.
                        m_adoRecordset.Fields("Account Type").Value = m_strGroupScope & " Group"
                        m_strGroupScope = Nothing
                        m_adoRecordset.UpDate()
                    Next
                End If
                'close recordset
                If ADConnectionManager.BackEndDatabase = 0 Then
                    SELLETOCommon.mGlob.CloseRecordset(m_adoRecordset, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(m_adoRecordset)
                End If
            End If
            'clean up db connection
            If ADConnectionManager.BackEndDatabase = 0 Then
                SELLETOCommon.mGlob.CloseConnection(m_adoConnection)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(m_adoConnection)
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, mstrHostName & Space(3) & Err.Description, mstrModuleName, "EnumerateLocalGroupAccounts")
        Finally
            ' The helper takes Nothing and already-closed objects, so this closes only what an
            ' exception left open.
            SELLETOCommon.mGlob.CloseDatabaseConnectionForInsert(m_adoRecordset, m_adoConnection)
            If Not (m_adoRecordset Is Nothing) Then
                m_adoRecordset = Nothing
            End If
            If Not (m_adoConnection Is Nothing) Then
                m_adoConnection = Nothing
            End If
            myDsEntriesCollection = Nothing
            dsEntry = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per domain security group, with its scope in Account Type.
    ''' </summary>
    Public Sub EnumerateADGroupAccounts()
        'Declare objects to store Domain connection information. 
        Dim DomainCntxt As PrincipalContext = Nothing
        'Declare a GroupPrincipal object used to define the Groups for which 
        'you are querying for. 
        Dim myGroup As GroupPrincipal = Nothing

        'Declare a PrincipalSearcher object to do the search using GroupPrincipal as the
        'query by example object, and then a principal searchResult object to hold 
        'the collection of Groups returned by the search.
        Dim mySearchResultColl As PrincipalSearchResult(Of Principal) = Nothing
        Dim myPrincipalSearch As PrincipalSearcher = Nothing

        Dim m_adoConnection As Object = Nothing, _
                m_adoRecordset As Object = Nothing, _
                m_blnReturnValue As Boolean = False, _
                m_strSQL As String = String.Empty, _
                blnResultOK As Boolean = False, _
                m_strAccountName As String = Nothing

        ' Try...Catch...Finally to catch any exceptions and perform the all cleanup.
        Try
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            objProcessingDlg.SetTitle("Enumerating Groups...")
            objProcessingDlg.SetReportDescription("Collecting groups in \\" & mstrHostName & "...")
            objProcessingDlg.SetReportItemDescription("Please Wait...")
            objProcessingDlg.ShowProgressBar(False)
            ' Specify Domain to search
            'if no username name and password is provided connect to local machine
            'else connect to machine with provided username and password
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                DomainCntxt = New PrincipalContext(ContextType.Domain, mstrHostName, mstrUserName, mstrPassword)
            Else
                DomainCntxt = New PrincipalContext(ContextType.Domain, mstrHostName)
            End If

            'Setup the Group object with filter as the objectclass of the attribute to retrieve.
            myGroup = New GroupPrincipal(DomainCntxt)
            ' In a query-by-example search this restricts results to security groups, so
            ' distribution groups are not listed.
            myGroup.IsSecurityGroup = True

            'Initialize the PrincipalSearcher object to search for the Group object.
            myPrincipalSearch = New PrincipalSearcher(myGroup)

            'Perform the search and get the resulting collection.
            mySearchResultColl = myPrincipalSearch.FindAll()
            'enumerate account's name from group principals returned from FindAll query
            If Not (mySearchResultColl Is Nothing) Then
                'open a db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    m_strSQL = "Select * from [tblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenConnection(m_adoConnection, mstrReportDBName)
                Else
                    m_strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where 1=2"
                    blnResultOK = SELLETOCommon.mGlob.OpenDBConnectionEx(m_adoConnection, mstrReportDBName)
                End If
                'did we successfully open a db connection
                If blnResultOK Then
                    'create a recordset on top of existing connection
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordSet(m_adoRecordset, _
                                    m_strSQL, m_adoConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, _
                                    SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResultOK = SELLETOCommon.mGlob.OpenRecordsetEx(m_adoConnection, m_adoRecordset, _
                                    m_strSQL)
                    End If
                    If blnResultOK Then
                        objProcessingDlg.EnableCancelButton(True)
                        ' Each result is cast to GroupPrincipal; a result of another type ends the
                        ' loop in Catch.
                        For Each currentPrinciapl As GroupPrincipal In mySearchResultColl
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled = True Then
                                'if we just exited then we would need to release all objects not handled by GC
                                Exit For
                            End If
                            objProcessingDlg.SetReportItemDescription("Processing: " & _
                                                currentPrinciapl.SamAccountName)
                            'add a row to recordset
                            m_adoRecordset.AddNew()
                            m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                            ' GroupScope is nullable. When it is unset, ToString gives an empty
                            ' string and the stored value is just " Group"; otherwise it is e.g.
                            ' "Global Group".
                            m_adoRecordset.Fields("Account Type").Value = currentPrinciapl.GroupScope.ToString() & " Group"
                            'convert sid to Account Name
                            If SELLETOCommon.Utilities.ConvertSIDToAccountName(currentPrinciapl.Sid, mstrHostName, m_strAccountName) Then
                                m_adoRecordset.Fields("Account Name").Value = m_strAccountName
                            Else
                                m_adoRecordset.Fields("Account Name").Value = currentPrinciapl.SamAccountName
                            End If
                            m_strAccountName = Nothing
                            'write data to recordset
                            m_adoRecordset.UpDate()
                        Next
                    End If
                    'close recordset
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        SELLETOCommon.mGlob.CloseRecordset(m_adoRecordset, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(m_adoRecordset)
                    End If
                End If
                'clean up db connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    SELLETOCommon.mGlob.CloseConnection(m_adoConnection)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(m_adoConnection)
                End If
            End If
        Catch excep As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, mstrHostName & _
                                            Space(3) & Err.Description, mstrModuleName, _
                                            "EnumerateADGroupAccounts")
        Finally
            If Not (mySearchResultColl Is Nothing) Then mySearchResultColl.Dispose()
            If Not (myPrincipalSearch Is Nothing) Then myPrincipalSearch.Dispose()
            If Not (myGroup Is Nothing) Then myGroup.Dispose()
            If Not (DomainCntxt Is Nothing) Then DomainCntxt.Dispose()
            ' The helper takes Nothing and already-closed objects, so this closes only what an
            ' exception left open.
            SELLETOCommon.mGlob.CloseDatabaseConnectionForInsert(m_adoRecordset, m_adoConnection)
            If Not (m_adoRecordset Is Nothing) Then
                m_adoRecordset = Nothing
            End If
            If Not (m_adoConnection Is Nothing) Then
                m_adoConnection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per disk or special share of mstrHostName into the shares table.
    ''' </summary>
    Public Sub EnumerateShares()
        Dim m_blnReturnValue As Boolean = False, _
                m_strSQL As String = String.Empty, _
                m_adoConnection As Object = Nothing, _
                m_adoRecordset As Object = Nothing, _
                m_intEntriesRead As Integer, _
                m_blnResultOK As Boolean = False
        ' Level 502 fixes the structure layout used for both the read and the stride below.
        Dim m_intShareLevel As Integer = 502
        'values defined in lmshare.h
        'SHARE_INFO_0, SHARE_INFO_1,SHARE_INFO_2,SHARE_INFO_501,_
        'SHARE_INFO_502, SHARE_INFO_503
        Const _
            MAX_PREFERRED_LENGTH As Integer = -1
        Dim intRetVal As Integer, _
                intTotalEntries As Integer, _
                intResumeHandle As Long, _
                m_PtrtoSIArray As IntPtr = IntPtr.Zero, _
            m_SI As Utilities.SHARE_INFO_502

        Dim m_intLoop As Integer, _
                m_ShareInfoStruct As Type, _
                m_structSize As Integer, _
                 m_IntPtr As IntPtr, _
                m_PtrToInt As Int64

        Try
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            objProcessingDlg.SetTitle("Enumerating Shares...")
            objProcessingDlg.SetReportDescription("Collecting shares in \\" & mstrHostName & "...")
            objProcessingDlg.SetReportItemDescription("Please Wait...")
            objProcessingDlg.ShowProgressBar(False)
            'if no username name and password is provided connect to local machine
            'else connect to machine with provided username and password
            'this will help for releases lower than 6.0
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                ' A session is set up only when both credentials are present; it is removed in
                ' Finally.
                SELLETOCommon.Utilities.EstablishSession(mstrHostName, mstrUserName, mstrPassword, intResumeHandle, 0)
            End If
            ' A non-zero result goes to the Else branch and is logged with its system message. A
            ' zero result with no entries opens no database connection and writes nothing.
            intRetVal = SELLETOCommon.Utilities.NetShareEnum(mstrHostName, m_intShareLevel, m_PtrtoSIArray, MAX_PREFERRED_LENGTH, m_intEntriesRead, intTotalEntries, 0)
            If 0 = intRetVal Then
                If m_intEntriesRead > 0 Then
                    'tblShares
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        m_strSQL = "Select * from [tblShares] where 1=2"
                        m_blnResultOK = SELLETOCommon.mGlob.OpenConnection(m_adoConnection, mstrReportDBName)
                    Else
                        m_strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblShares] where 1=2"
                        m_blnResultOK = SELLETOCommon.mGlob.OpenDBConnectionEx(m_adoConnection, mstrReportDBName)
                    End If
                    'did we successfully open a db connection
                    If m_blnResultOK Then
                        'create a recordset on top of existing connection
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            m_blnResultOK = SELLETOCommon.mGlob.OpenRecordSet(m_adoRecordset, _
                                        m_strSQL, m_adoConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenDynamic, _
                                        SELLETOCommon.mGlob.LockTypeEnum.adLockPessimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                        Else
                            m_blnResultOK = SELLETOCommon.mGlob.OpenRecordsetEx(m_adoConnection, m_adoRecordset, _
                                        m_strSQL)
                        End If
                        If m_blnResultOK Then
                            'instantiate a structure type of class Type
                            'assign a structure to it 
                            m_ShareInfoStruct = IIf(2 = m_intShareLevel, GetType(Utilities.SHARE_INFO_2), GetType(Utilities.SHARE_INFO_502))
                            'set size and offset
                            m_structSize = Marshal.SizeOf(m_ShareInfoStruct)
                            m_intLoop = 0
                            m_PtrToInt = m_PtrtoSIArray.ToInt64()
                            Do While m_intLoop < m_intEntriesRead
                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                If mblnReportCollectionCanceled = True Then
                                    Exit Do
                                End If
                                m_IntPtr = New IntPtr(m_PtrToInt)
                                ' Every entry is read as SHARE_INFO_502 whatever m_ShareInfoStruct
                                ' holds. The read type and the stride from m_structSize agree only
                                ' while m_intShareLevel is 502, so changing the level means
                                ' changing both.
                                m_SI = CType(Marshal.PtrToStructure(m_IntPtr, GetType(Utilities.SHARE_INFO_502)), Utilities.SHARE_INFO_502)
                                objProcessingDlg.SetReportItemDescription("Processing item: \\" & mstrHostName & "\" & m_SI.shi502_netname)
                                ' In lmshare.h, type 0 is STYPE_DISKTREE and &H80000000 is
                                ' STYPE_SPECIAL. Only these two exact values produce a row. Any
                                ' other value, including a special share with further type bits
                                ' set, is passed over without a row.
                                Select Case m_SI.shi502_type
                                    Case 0
                                        m_adoRecordset.AddNew()
                                        m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                                        m_adoRecordset.Fields("Share Name").Value = m_SI.shi502_netname
                                        m_adoRecordset.Fields("Share Path").Value = "\\" & mstrHostName & "\" & m_SI.shi502_netname
                                        m_adoRecordset.UpDate()
                                    Case &H80000000 'special share
                                        m_adoRecordset.AddNew()
                                        m_adoRecordset.Fields("Server Name").Value = "\\" & mstrHostName
                                        m_adoRecordset.Fields("Share Name").Value = m_SI.shi502_netname
                                        m_adoRecordset.Fields("Share Path").Value = "\\" & mstrHostName & "\" & m_SI.shi502_netname
                                        m_adoRecordset.UpDate()
                                End Select
                                ' Counts entries read, not rows written, so the loop ends after
                                ' exactly m_intEntriesRead structures.
                                m_intLoop += 1
                                ' Pointer and index advance together on every pass, including for
                                ' share types that write no row, so entry i is always read at the
                                ' buffer start plus i times m_structSize. For example, with a
                                ' 40-byte structure the third entry (i = 2) starts 80 bytes in.
                                m_PtrToInt += m_structSize
                            Loop
                        End If
                        'close recordset
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            SELLETOCommon.mGlob.CloseRecordset(m_adoRecordset, True)
                        Else
                            SELLETOCommon.mGlob.CloseRecordsetEx(m_adoRecordset)
                        End If
                    End If
                    'clean up db connection
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        SELLETOCommon.mGlob.CloseConnection(m_adoConnection)
                    Else
                        SELLETOCommon.mGlob.CloseDBConnectionEx(m_adoConnection)
                    End If
                End If
            Else
                If 0 <> intRetVal Then
                    ' Win32Exception turns the NetShareEnum status code into the system message
                    ' text that is written to the log.
                    Dim myWin32Error As New Win32Exception(intRetVal)
                    SELLETOCommon.mGlob.WriteToLog(intRetVal, mstrHostName & Space(3) & myWin32Error.Message, mstrModuleName, "EnumerateShares")
                    myWin32Error = Nothing
                End If
            End If
        Catch excep As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, mstrHostName & Space(3) & Err.Description, mstrModuleName, "EnumerateShares")
            ' A failed walk must not be recorded as done ("D") by ReleaseResources.
            mblnReportCollectionCanceled = True
        Finally
            'release memory held by m_PtrtoSIArray
            If IntPtr.Zero <> m_PtrtoSIArray Then
                ' The share buffer is released here whenever it was set, so the early Exit Do on
                ' cancel or an exception inside the loop still frees it.
                NetApiBufferFree(m_PtrtoSIArray)
            End If

            'close session
            SELLETOCommon.Utilities.RemoveSession(mstrHostName, intResumeHandle)
            ' The helper takes Nothing and already-closed objects, so this closes only what an
            ' exception left open.
            SELLETOCommon.mGlob.CloseDatabaseConnectionForInsert(m_adoRecordset, m_adoConnection)
            If Not (m_adoRecordset Is Nothing) Then
                m_adoRecordset = Nothing
            End If
            If Not (m_adoConnection Is Nothing) Then
                m_adoConnection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' DoWork handler, run on the worker thread. Cancellation is checked only once here, before any
    ''' work starts; after that the enumerators poll objProcessingDlg.mblnCollectionCanceled
    ''' themselves.
    ''' </summary>
    Private Sub CollectData(ByVal o As Object, ByVal e As DoWorkEventArgs)
        ' Points the shared field at the worker that raised DoWork, so the enumerators configure
        ' the running worker.
        ProcessingDialog.mBackGroundWorker = CType(o, BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        If (ProcessingDialog.mBackGroundWorker.CancellationPending = True) Then
            'the user wants to cancel the job...
            'all the paging,looping,file handling within the work
            'should stop as this level
            mblnReportCollectionCanceled = True
            ' Setting Cancel makes RunWorkerCompleted report Cancelled. ReleaseResources then only
            ' closes the dialog and records no collection status.
            e.Cancel = True
            ProcessingDialog.mBackGroundWorker.ReportProgress(0)
            Exit Sub
        End If

        'call the function here that starts the background process
        Select Case mstrTabName
            Case "Enumeration-UserGroups"
                ' Users are collected before groups, and both methods append to the same accounts
                ' table. IsDc picks the WinNT provider for a single machine or a domain
                ' PrincipalContext.
                If IsDc = False Then
                    EnumerateLocalUserAccounts()
                    EnumerateLocalGroupAccounts()
                Else
                    EnumerateADUserAccounts()
                    EnumerateADGroupAccounts()
                End If
            Case "Enumeration-Shares" : EnumerateShares()
        End Select
    End Sub

    ''' <summary>
    ''' RunWorkerCompleted handler. A cancelled run closes the dialog and returns without writing a
    ''' status. Any other run records "D" when mblnReportCollectionComplete is True and "C"
    ''' otherwise.
    ''' </summary>
    Private Sub ReleaseResources(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim m_strCollectionTime As String = String.Empty, _
            m_adoConnection As Object = Nothing, _
            m_adoRecordset As Object = Nothing, _
            strReportCollectionStatus As String
        If e.Cancelled = True Then
            'the user wants to cancel the job...
            'all the paging,looping,file handling within the work
            'should stop as this level
            objProcessingDlg.CloseDialog()
            Exit Sub
        End If
        objProcessingDlg.CloseDialog()
        'reset sentinel
        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If
        ' "D" is the default; it is replaced by "C" only when collection did not complete.
        strReportCollectionStatus = "D"
        If mblnReportCollectionComplete = False Then
            strReportCollectionStatus = "C"
        End If
        ' Day, abbreviated month name, four-digit year and 12-hour time with an AM/PM designator.
        ' The month name and designator follow the current culture.
        m_strCollectionTime = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
        SetReportCollectionStatus("", "\\" & mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "Enumerator", TimeStamp, m_strCollectionTime)
    End Sub
End Class
