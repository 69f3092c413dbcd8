Imports System.Management
Imports Hyper_V_Suite_Common

''' <summary>
''' What VMSummaryInfo, VMCurrentStatusInfo and VMReplicationStatusInfo share, in the way of their
''' sibling collectors: the caller sets the properties and calls CollectData, which shows the
''' progress dialog; PrepareReport collects the tab for the domain (its host list), one host (all
''' its VMs, or the scheduled ones) or one VM into the report database, one row a VM, and records
''' the collection status. A derived class names its tables and fills the columns of a row.
''' </summary>
Public MustInherit Class VMStatusCollector
    Inherits DataCollectionBase

    Private WithEvents objProcessingDlg As ProcessingDialog
    Private mstrScanProfileName As String
    Private mobjConnectionMGR As Object
    Private mlstScheduleVMs As New List(Of String)

    Public Property EnumMode As Integer

    ''' <summary>Report name of the tables' prefix and of the status ("Summary", ...).</summary>
    Protected MustOverride ReadOnly Property ReportName As String

    ''' <summary>The table the tab fills (without prefix), or Nothing for a tab it has not.</summary>
    Protected MustOverride Function TableName(ByVal strTabName As String) As String

    ''' <summary>Fills the columns of the row of one VM (domain, host, VM and state are set).</summary>
    Protected MustOverride Sub FillRow(ByVal objRecordset As Object, ByVal objScope As ManagementScope, ByVal strHostName As String, ByVal strWindowsVersion As String, ByVal strVMName As String, ByVal strState As String)

    Protected MustOverride ReadOnly Property ModuleName As String

    Public WriteOnly Property ScheduleVMCollection As List(Of String)
        Set(ByVal value As List(Of String))
            mlstScheduleVMs = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject As Object
        Set(ByVal value As Object)
            mobjConnectionMGR = value
        End Set
    End Property

    Public Property AppPath As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            gstrAppPath = value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property

    Public WriteOnly Property HostName As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    Public WriteOnly Property DomainName As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    Public WriteOnly Property VMName As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsPassword As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
                           ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
                           ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        On Error GoTo ErrHand

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName

        objProcessingDlg = New ProcessingDialog
        objProcessingDlg.ProgressDialog = New frmProgressDialog
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.IsScheduleMode = (mClientWndHandle = 0)
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        ' Returns when PrepareReport has run.
        objProcessingDlg.ShowDialog()
        objProcessingDlg.ProgressDialog.Dispose()
        Exit Sub
ErrHand:
        WriteToLog(Err.Number, Err.Description, ModuleName, "CollectData")
    End Sub

    Public Sub PrepareReport()
        On Error GoTo ErrHand
        Dim strTable As String = TableName(mstrTabName.Trim)
        Dim strStatus As String

        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        If strTable IsNot Nothing Then
            If IS_RESOURCE_DOMAIN Then
                CollectDomain(strTable)
            ElseIf IS_RESOURCE_HOST Then
                ' A scheduled list collects its VMs one by one; without one the whole host.
                If mlstScheduleVMs IsNot Nothing AndAlso mlstScheduleVMs.Count >= 1 Then
                    For Each strVMName As String In mlstScheduleVMs
                        If mblnReportCollectionCanceled Then Exit For
                        CollectHost(strTable, mstrHostName, mstrDomainName, strVMName)
                    Next
                Else
                    CollectHost(strTable, mstrHostName, mstrDomainName, "")
                End If
            ElseIf IS_RESOURCE_VM Then
                CollectHost(strTable, mstrHostName, mstrDomainName, mstrVMName)
            End If
        End If

        objProcessingDlg.CloseDialog()

        If Not mblnReportCollectionCanceled Then
            mblnReportCollectionComplete = True
        End If
        strStatus = IIf(mblnReportCollectionComplete, "D", "C")

        If IS_RESOURCE_DOMAIN Then
            SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, ReportName, TimeStamp, Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt"))
        ElseIf IS_RESOURCE_HOST Then
            SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, ReportName, TimeStamp, Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt"))
        ElseIf IS_RESOURCE_VM Then
            SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, ReportName, TimeStamp, Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt"))
        End If
        Exit Sub
ErrHand:
        WriteToLog(Err.Number, Err.Description, ModuleName, "PrepareReport")
        objProcessingDlg.CloseDialog()
    End Sub

    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Every host of the domain's host list: scan option 0 the domain's servers (enumerated first
    ''' when EnumMode is 0), 1 the hosts chosen for the summary, 2 those of the scan profile.
    ''' </summary>
    Private Sub CollectDomain(ByVal strTable As String)
        Dim strListTable As String = ""
        Dim strWhere As String = "DomainName = ?"
        Dim lstValues As New List(Of String) From {mstrDomainName}
        Dim objConnection As Object = Nothing
        Dim objHosts As Object = Nothing
        Dim lstHosts As New List(Of String)
        Try
            If miScanOption = 0 Then
                If EnumMode = 0 Then
                    GetComputersInDomain(mstrDomainName, mstrReportDBName, ReportName, TimeStamp)
                    strListTable = GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblServers"
                Else
                    strListTable = GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblADServers"
                End If
            ElseIf miScanOption = 1 Then
                strListTable = GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf miScanOption = 2 Then
                strListTable = GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblProfileComputerList"
                strWhere = strWhere & " AND [Profile Name] = ?"
                lstValues.Add(mstrScanProfileName)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                If OpenConnection(objConnection, mstrReportDBName) Then
                    objHosts = OpenRecordsetWithValues(objConnection, "SELECT * from " & strListTable & " WHERE " & strWhere, lstValues)
                    Do While Not objHosts.EOF
                        lstHosts.Add(objHosts("Host Name").Value)
                        objHosts.MoveNext()
                    Loop
                    CloseRecordset(objHosts, True)
                End If
                CloseConnection(objConnection)
            Else
                If OpenDBConnectionEx(objConnection, mstrReportDBName) Then
                    objHosts = OpenRecordsetWithValues(objConnection, "SELECT * from " & strListTable & " WHERE " & strWhere, lstValues)
                    Do While Not objHosts.EOF
                        lstHosts.Add(objHosts("Host Name").Value)
                        objHosts.MoveNext()
                    Loop
                    CloseRecordsetEx(objHosts)
                End If
                CloseDBConnectionEx(objConnection)
            End If

            ' Cancelling stops between hosts.
            For Each strHost As String In lstHosts
                If mblnReportCollectionCanceled Then Exit For
                CollectHost(strTable, strHost, mstrDomainName, "")
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, ModuleName, "CollectDomain")
        End Try
    End Sub

    ''' <summary>
    ''' The VMs of one host (strVMName empty), or the one VM strVMName of it, a row each. A host
    ''' that does not answer is recorded in the error table.
    ''' </summary>
    Private Sub CollectHost(ByVal strTable As String, ByVal strHostName As String, ByVal strDomainName As String, ByVal strVMName As String)
        Dim lngPing As Long = 0
        Dim strWindowsVersion As String
        Dim objScope As ManagementScope
        Dim dicVMState As Dictionary(Of String, String) = Nothing
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim blnOpen As Boolean
        Dim intDone As Integer = 0
        Try
            If Not IsHostPinging(strHostName, lngPing) Then
                SetErrorInfo(mstrReportDBName, strHostName, mstrTabName, mstrTabName, lngPing, "Unable to Bind to computer", ModuleName, "CollectHost", ReportName, TimeStamp)
                Exit Sub
            End If
            If Not IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                SetErrorInfo(mstrReportDBName, strHostName, mstrTabName, mstrTabName, 0, "Not a Hyper-V host", ModuleName, "CollectHost", ReportName, TimeStamp)
                Exit Sub
            End If
            strWindowsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
            Else
                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
            End If
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objScope.Options.Username = mstrUserName
                objScope.Options.Password = mstrPassword
            End If
            objScope.Connect()
            dicVMState = GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, strVMName, Nothing)
            ' The host's own entry is not a VM.
            dicVMState.Remove(strHostName)
            If dicVMState.Count = 0 Then Exit Sub

            objProcessingDlg.SetMaxProgressBarValue(dicVMState.Count)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(strHostName) & "...")

            If ADConnectionManager.BackEndDatabase = 0 Then
                blnOpen = OpenConnection(objConnection, mstrReportDBName) AndAlso OpenRecordSet(objRecordset, "select * from " & GetSQLTablesPrefixName(ReportName, TimeStamp) & strTable & " where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnOpen = OpenDBConnectionEx(objConnection, mstrReportDBName) AndAlso OpenRecordsetEx(objConnection, objRecordset, "select * from " & GetSQLTablesPrefixName(ReportName, TimeStamp) & strTable & " where 1=2")
            End If
            If blnOpen Then
                Try
                    For Each objVM As KeyValuePair(Of String, String) In dicVMState
                        If mblnReportCollectionCanceled Then Exit For
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(strHostName), vbCrLf, objVM.Key))
                        objRecordset.AddNew()
                        objRecordset("DomainName") = strDomainName
                        objRecordset("Host Name") = strHostName
                        objRecordset("VM Name") = objVM.Key
                        objRecordset("State") = objVM.Value
                        FillRow(objRecordset, objScope, strHostName, strWindowsVersion, objVM.Key, objVM.Value)
                        objRecordset("Status Recorded as on") = Date.Now
                        objRecordset.Update()
                        intDone += 1
                        objProcessingDlg.SetProgress(intDone, dicVMState.Count)
                    Next
                Catch ex As Exception
                    SetErrorInfo(mstrReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, ex.Message, ModuleName, "CollectHost", ReportName, TimeStamp)
                End Try
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objRecordset, True)
                CloseConnection(objConnection)
            Else
                CloseRecordsetEx(objRecordset)
                CloseDBConnectionEx(objConnection)
            End If
        Catch ex As Exception
            SetErrorInfo(mstrReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, ex.Message, ModuleName, "CollectHost", ReportName, TimeStamp)
        End Try
    End Sub
End Class
