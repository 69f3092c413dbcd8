' Collects Hyper-V snapshot details for one virtual machine on one host and saves them as rows in
' two report tables, one for integration services and one for automatic start and stop settings.
' Both methods follow the same path: ping the host, confirm it hosts virtual machines, choose a
' WMI namespace from the Windows version, connect, load VM states, open an empty recordset, query
' the VM's snapshots, write one row per snapshot, then close the recordset and connection. They
' read shared instance state for the host, domain, VM name, credentials, table timestamp and
' progress dialog. Since only one VM is handled, the progress bar maximum is at most one.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
  Inherits DataCollectionBase

#Region " Variable declaration "
#End Region

  ''' <summary>
  ''' Fills tblSnapshotIntegrationInfo for mstrVMName. Integration service values are looked up only
  ''' while that VM is reported as running; otherwise the columns stay empty.
  ''' </summary>
  Private Sub GetSnapshotsIntegrationReportForVM(ByVal sConString As String)
      Dim bAttributeAdded As Boolean
      Dim bConnectionOpened As Boolean
      Dim iOweningNodeCount As Integer = 0
      Dim iTempCount As Integer = 0
      Dim objConnection As Object = Nothing
      Dim objRecordset As Object = Nothing
      Dim objManagementObjectCollection As Object = Nothing
      Dim bIsVirtualizationV2Namespace As Boolean
      bConnectionOpened = False
      bAttributeAdded = False
      Dim dictVMState As New Dictionary(Of String, String)
      Dim strVMName As String = String.Empty
      Dim strSnapshotName As String = String.Empty
      Dim strWindowsVersion As String = String.Empty
      Dim strIntegrationInfoOS As String = String.Empty
      Dim strIntegrationInfoTimeSync As String = String.Empty
      Dim strIntegrationInfoExchange As String = String.Empty
      Dim strIntegrationInfoHeartbeat As String = String.Empty
      Dim strIntegrationInfoBackup As String = String.Empty
      Dim strCurrentHost As String
      Dim strDomainName As String
      Dim strVMToBeProcessed As String
      Dim strQueryResult As String = ""
      Dim m_managementScopevirtualization As Management.ManagementScope = Nothing
      Dim objManagementPath As Management.ManagementPath = Nothing
      Dim PingStatus As Long = 0
      Dim iCount As UShort = 0
      Dim sColDetail As String = ""
      Dim objSnapshotItem As Management.ManagementBaseObject

      Try
        strCurrentHost = mstrHostName
        strDomainName = mstrDomainName
        strVMToBeProcessed = mstrVMName
        Dim arrQueryResult() As Management.ManagementBaseObject

        ' Each failed precondition (no ping reply, or not a hosting system) is logged and returns
        ' early. The Finally block still runs on these exits, so the close helpers receive
        ' recordset and connection objects that are still Nothing.
        If IsHostPinging(strCurrentHost, PingStatus) Then
          If IsHostingComputerSystem(strCurrentHost, mstrUserName, mstrPassword, strDomainName) Then
            strWindowsVersion = GetWindowsVersion(strCurrentHost, mstrUserName, mstrPassword)
            ' A version string starting with 6.0 or 6.1 uses the older root\virtualization
            ' namespace. Any other value, such as "6.3.9600" or "10.0.17763", goes to
            ' root\virtualization\v2.
            If (strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1")) Then

              m_managementScopevirtualization = New Management.ManagementScope("\\" & strCurrentHost & "\root\virtualization")
              bIsVirtualizationV2Namespace = False
            Else
              m_managementScopevirtualization = New Management.ManagementScope("\\" & strCurrentHost & "\root\virtualization\v2")
              bIsVirtualizationV2Namespace = True
            End If

            ' Credentials are set only when both user name and password are non-empty and the host
            ' is not this machine, because WMI rejects explicit credentials on local connections.
            ' With plain And, all three operands are evaluated.
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strCurrentHost.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
              m_managementScopevirtualization.Options.Username = mstrUserName
              m_managementScopevirtualization.Options.Password = mstrPassword
            End If
            m_managementScopevirtualization.Connect()
            ' When the scope does not connect, nothing is
            ' logged here. Execution continues with a node count of 0 and an empty dictVMState.
            If m_managementScopevirtualization.IsConnected Then

              ' The dictionary is later indexed by mstrVMName to read that VM's state string, so
              ' the requested VM must be one of its keys.
              dictVMState = GetVMState(strCurrentHost, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

              ' A non-empty state dictionary sets the progress maximum to 1. An empty or missing
              ' one is logged and stops the method before any database work.
              If dictVMState IsNot Nothing AndAlso dictVMState.Count > 0 Then
                iOweningNodeCount = 1
              Else
                WriteToLog(Err.Number, "Unable to get VM for -" & strCurrentHost, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                Exit Sub
              End If

            End If
          Else
            WriteToLog(Err.Number, "Not a hosting computer system -" & strCurrentHost, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
            Exit Sub
          End If
        Else
          WriteToLog(Err.Number, "Unable to Bind to computer -" & strCurrentHost, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
          Exit Sub
        End If

        objProcessingDlg.SetMaxProgressBarValue(iOweningNodeCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
        objProcessingDlg.SetProgress(iTempCount, iOweningNodeCount)

        ' The where 1=2 filter returns no rows, so the recordset only carries the table's column
        ' layout for AddNew. The table name gets a prefix built from "Snapshots" and TimeStamp.
        ' Access uses a client-side, forward-only, optimistically locked recordset; other back
        ' ends use the Ex helpers.
        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
          bConnectionOpened = OpenConnection(objConnection, sConString)
          bAttributeAdded = OpenRecordSet(objRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
        Else
          bConnectionOpened = OpenDBConnectionEx(objConnection, sConString)
          bAttributeAdded = OpenRecordsetEx(objConnection, objRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2")

        End If

        ' The recordset is closed only when it opened, and the connection only when it opened. The
        ' Finally block repeats both closes on every exit.
        If bConnectionOpened Then
          If bAttributeAdded Then
            Try
              ' GetInputState returns nonzero when mouse or keyboard input is waiting, and only
              ' then are messages pumped so the dialog stays responsive.
              If GetInputState() <> 0 Then
                Windows.Forms.Application.DoEvents()
              End If
              strVMName = mstrVMName

              ' When the VM name equals the host name (ignoring case), no row is written, but the
              ' progress counter below still advances.
              If Not String.Equals(strVMName, strCurrentHost, StringComparison.InvariantCultureIgnoreCase) Then
                arrQueryResult = Nothing

                strQueryResult = ""

                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))

                Try
                  ' The snapshot array is returned ByRef. If the query throws, the error is logged
                  ' and the array stays Nothing, which leads to the placeholder row further down.
                  VMSummaryInformation.GetSnapshotsInformation(strVMName, m_managementScopevirtualization, arrQueryResult)
                Catch ex As Exception
                  WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
                End Try
                strSnapshotName = ""
                iCount = 0
                sColDetail = ""

                ' A Nothing result writes a single row with an empty snapshot name and empty
                ' integration columns, so the VM still appears in the report. An empty but
                ' non-Nothing array writes no rows at all.
                If Not IsNothing(arrQueryResult) Then
                  For Each objSnapshotItem In arrQueryResult
                    objRecordset.AddNew()
                    objRecordset("DomainName") = strDomainName
                    objRecordset("Host Name") = strCurrentHost
                    objRecordset("VM Name") = strVMName
                    objRecordset("Snapshot Name") = objSnapshotItem("ElementName")

                    strSnapshotName = objSnapshotItem("ElementName")

                    ' These are cleared for each snapshot so that, for a VM that is not running, a
                    ' previous snapshot's values cannot leak into the next row.
                    strIntegrationInfoOS = ""
                    strIntegrationInfoTimeSync = ""
                    strIntegrationInfoExchange = ""
                    strIntegrationInfoHeartbeat = ""
                    strIntegrationInfoBackup = ""

                    ' The comparison with "Running" is exact and case-sensitive. If mstrVMName is
                    ' not a key, the lookup throws after AddNew but before Update. The inner
                    ' handler then logs it and ends the loop.
                    If dictVMState(mstrVMName).ToString = "Running" Then
                      VMSummaryInformation.GetSnapShotIntegration(strSnapshotName, m_managementScopevirtualization, strIntegrationInfoOS, strIntegrationInfoTimeSync, strIntegrationInfoExchange, strIntegrationInfoHeartbeat, strIntegrationInfoBackup)
                    End If


                    objRecordset("Operating system shutdown") = strIntegrationInfoOS
                    objRecordset("Time synchronization") = strIntegrationInfoTimeSync
                    objRecordset("Data Exchange") = strIntegrationInfoExchange
                    objRecordset("Heartbeat") = strIntegrationInfoHeartbeat
                    objRecordset("Backup (Volume snapshot)") = strIntegrationInfoBackup
                    ' The timestamp is local machine time taken as each row is written, so rows in
                    ' one run can differ by the time spent on the WMI lookups.
                    objRecordset("Status Recorded as on") = Date.Now
                    objRecordset.Update()

                    strQueryResult = ""
                  Next
                Else
                  objRecordset.AddNew()
                  objRecordset("DomainName") = strDomainName
                  objRecordset("Host Name") = strCurrentHost
                  objRecordset("VM Name") = strVMName
                  objRecordset("Snapshot Name") = ""
                  objRecordset("Operating system shutdown") = strIntegrationInfoOS
                  objRecordset("Time synchronization") = strIntegrationInfoTimeSync
                  objRecordset("Data Exchange") = strIntegrationInfoExchange
                  objRecordset("Heartbeat") = strIntegrationInfoHeartbeat
                  objRecordset("Backup (Volume snapshot)") = strIntegrationInfoBackup
                  objRecordset("Status Recorded as on") = Date.Now
                  objRecordset.Update()
                End If
              End If
              ' This runs once per call, moving the bar from 0 to 1 of a maximum of 1. When the
              ' maximum stayed 0 because the scope did not connect, it reads 1 of 0.
              iTempCount = iTempCount + 1
              objProcessingDlg.SetProgress(iTempCount, iOweningNodeCount)
            Catch ex As Exception
              WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
            End Try

            ' Each back end is closed with its matching helper: CloseRecordset with True for
            ' Access, CloseRecordsetEx otherwise.
            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
              CloseRecordset(objRecordset, True)
            Else
              CloseRecordsetEx(objRecordset)
            End If
          End If
          If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
            CloseConnection(objConnection)
          Else
            CloseDBConnectionEx(objConnection)
          End If
        End If

        ' The Finally block below still runs after this Exit Sub, so the close helpers are called
        ' again for objects already closed above.
        Exit Sub
      Catch ex As Exception
        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForVM")
      Finally
        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
          CloseRecordset(objRecordset, True)
        Else
          CloseRecordsetEx(objRecordset)
        End If

        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
          CloseConnection(objConnection)
        Else
          CloseDBConnectionEx(objConnection)
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Fills tblSnapshotManagementInfo for mstrVMName with each snapshot's automatic start action,
    ''' start delay, stop action and smart paging file location. It follows the same host checks,
    ''' namespace choice and recordset handling as the integration report above.
    ''' </summary>
    Private Sub GetSnapshotsManagementReportForVM(ByVal sConString As String)
      Dim bAttributeAdded As Boolean
      Dim bConnectionOpened As Boolean
      Dim iOweningNodeCount As Integer
      Dim iTempCount As Integer
      Dim objConnection As Object = Nothing
      Dim objRecordset As Object = Nothing
      Dim strQuery As String = ""
      Dim objManagementObjectCollection As Object = Nothing
      Dim bIsVirtualizationV2Namespace As Boolean
      bConnectionOpened = False
      bAttributeAdded = False
      Dim strSnapShotName As String = String.Empty
      Dim dictVMState As New Dictionary(Of String, String)
      Dim strQueryResult As String = String.Empty
      Dim strNotes As String = String.Empty
      Dim strVMname As String = String.Empty
      Dim strWindowsVersion As String = String.Empty
      Dim strActionAutomaticStartAction As String = String.Empty
      Dim strActionAutomaticStopAction As String = String.Empty
      Dim tspActionAutomaticStartDelay As TimeSpan
      Dim strActionExtraSetting As String = String.Empty
      Dim strActionSmartPaginFileLocation As String = String.Empty

      Dim strCurrentHost As String
      Dim strDomainName As String
      Dim strVMToBeProcessed As String
      Dim m_managementScopevirtualization As Management.ManagementScope = Nothing
      Dim objManagementPath As Management.ManagementPath = Nothing
      Dim m_managementScopeclusteradded As Management.ManagementScope

      Dim PingStatus As Long = 0

      Dim objSnapshotItem As Management.ManagementBaseObject
      Dim dictLoggedUsers As Dictionary(Of String, LoggedOnUsersDetails)

      Try
        strCurrentHost = mstrHostName
        strDomainName = mstrDomainName
        strVMToBeProcessed = mstrVMName
        m_managementScopeclusteradded = Nothing
        m_managementScopevirtualization = Nothing
        objManagementPath = Nothing
        Dim arrQueryResult() As Management.ManagementBaseObject

        If IsHostPinging(strCurrentHost, PingStatus) Then
          If IsHostingComputerSystem(strCurrentHost, mstrUserName, mstrPassword, strDomainName) Then
            strWindowsVersion = GetWindowsVersion(strCurrentHost, mstrUserName, mstrPassword)
            If (strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1")) Then

              m_managementScopevirtualization = New Management.ManagementScope("\\" & strCurrentHost & "\root\virtualization")
              bIsVirtualizationV2Namespace = False
            Else
              m_managementScopevirtualization = New Management.ManagementScope("\\" & strCurrentHost & "\root\virtualization\v2")
              bIsVirtualizationV2Namespace = True
            End If

            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strCurrentHost.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
              m_managementScopevirtualization.Options.Username = mstrUserName
              m_managementScopevirtualization.Options.Password = mstrPassword
            End If
            m_managementScopevirtualization.Connect()
            ' If the scope does not connect, nothing is logged. The method goes on with a progress
            ' maximum of 0 and an empty state dictionary, and still writes rows.
            If m_managementScopevirtualization.IsConnected Then

              dictVMState = GetVMState(strCurrentHost, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

              ' Only the count of the state dictionary is used here. Unlike the integration
              ' report, this method never reads a VM's running state, so settings are queried
              ' whatever state the VM is in.
              If dictVMState IsNot Nothing AndAlso dictVMState.Count > 0 Then
                iOweningNodeCount = 1
              Else
                WriteToLog(Err.Number, "Unable to get VM for -" & strCurrentHost, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                Exit Sub
              End If

            End If
          Else
            WriteToLog(Err.Number, "Not a hosting computer system -" & strCurrentHost, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
            Exit Sub
          End If
        Else
          WriteToLog(Err.Number, "Unable to Bind to computer -" & strCurrentHost, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
          Exit Sub
        End If

        objProcessingDlg.SetMaxProgressBarValue(iOweningNodeCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
        objProcessingDlg.SetProgress(iTempCount, iOweningNodeCount)

        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
          bConnectionOpened = OpenConnection(objConnection, sConString)
          bAttributeAdded = OpenRecordSet(objRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
        Else
          bConnectionOpened = OpenDBConnectionEx(objConnection, sConString)
          ' As in the integration report, where 1=2 yields an empty recordset whose columns are
          ' filled through AddNew and Update.
          bAttributeAdded = OpenRecordsetEx(objConnection, objRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2")
        End If

        If bConnectionOpened Then
          If bAttributeAdded Then
            Try
              If GetInputState() <> 0 Then
                Windows.Forms.Application.DoEvents()
              End If
              dictLoggedUsers = Nothing

              objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))
              strVMname = mstrVMName

              ' Besides skipping a VM named like its host, this also skips collection when the
              ' report run has been canceled. With plain And, both tests are evaluated.
              If Not String.Equals(strVMname, strCurrentHost, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then
                arrQueryResult = Nothing
                strQueryResult = ""

                Try
                  VMSummaryInformation.GetSnapshotsInformation(strVMname, m_managementScopevirtualization, arrQueryResult)
                Catch ex As Exception
                  WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMname, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
                End Try

                If Not IsNothing(arrQueryResult) Then
                  For Each objSnapshotItem In arrQueryResult
                    ' Per-snapshot outputs are reset before each lookup so one snapshot's settings
                    ' do not carry into the next row. The delay string parses to an all-zero span,
                    ' so an unfilled delay records "0 Seconds".
                    strActionAutomaticStartAction = ""
                    strActionAutomaticStopAction = ""
                    tspActionAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                    strActionSmartPaginFileLocation = ""
                    strNotes = ""

                    objRecordset.AddNew()
                    objRecordset("DomainName") = strDomainName
                    objRecordset("Host Name") = strCurrentHost
                    objRecordset("VM Name") = strVMname
                    objRecordset("Snapshot Name") = objSnapshotItem("ElementName")
                    strSnapShotName = objSnapshotItem("ElementName")

                    ' The same 6.0/6.1 test that chose the namespace picks the matching lookup
                    ' routine, so the query fits the namespace the scope is connected to.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                      VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapShotName, m_managementScopevirtualization, strActionAutomaticStartAction, tspActionAutomaticStartDelay, strActionAutomaticStopAction, strActionExtraSetting, strActionSmartPaginFileLocation, strNotes)
                    Else
                      VMSummaryInformation.GetSnapshotManagementActions(strSnapShotName, m_managementScopevirtualization, strActionAutomaticStartAction, tspActionAutomaticStartDelay, strActionAutomaticStopAction, strActionExtraSetting, strActionSmartPaginFileLocation, strNotes)
                    End If

                    objRecordset("Automatic Start Action") = strActionAutomaticStartAction
                    ' The delay is stored as whole seconds text. CLng rounds halves to even, so
                    ' 90.5 seconds becomes "90 Seconds" and 2 minutes becomes "120 Seconds".
                    objRecordset("Automatic Start Delay") = CLng(tspActionAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                    objRecordset("Automatic Stop Action") = strActionAutomaticStopAction
                    objRecordset("Smart Paging File Location") = strActionSmartPaginFileLocation
                    objRecordset("Status Recorded as on") = Date.Now
                    objRecordset.Update()
                  Next
                Else
                  ' When the snapshot query returned Nothing, the delay variable was never
                  ' assigned and keeps the default zero TimeSpan. The placeholder row therefore
                  ' records "0 Seconds" with empty action columns.
                  objRecordset.AddNew()
                  objRecordset("DomainName") = strDomainName
                  objRecordset("Host Name") = strCurrentHost
                  objRecordset("VM Name") = strVMname
                  objRecordset("Snapshot Name") = ""
                  objRecordset("Automatic Start Action") = strActionAutomaticStartAction
                  objRecordset("Automatic Start Delay") = CLng(tspActionAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                  objRecordset("Automatic Stop Action") = strActionAutomaticStopAction
                  objRecordset("Smart Paging File Location") = strActionSmartPaginFileLocation
                  objRecordset("Status Recorded as on") = Date.Now
                  objRecordset.Update()
                End If
              End If
              ' Progress advances once per call, including when the VM was skipped or collection
              ' was canceled.
              iTempCount = iTempCount + 1
              objProcessingDlg.SetProgress(iTempCount, iOweningNodeCount)
            Catch ex As Exception
              WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
            End Try

            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
              CloseRecordset(objRecordset, True)
            Else
              CloseRecordsetEx(objRecordset)
            End If
          End If
          If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
            CloseConnection(objConnection)
          Else
            CloseDBConnectionEx(objConnection)
          End If
        End If
        ' Leaving here still runs the Finally block, which repeats the recordset and connection
        ' closes for whichever back end is in use.
        Exit Sub
      Catch ex As Exception
        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReportForVM")
      Finally
        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
          CloseRecordset(objRecordset, True)
        Else
          CloseRecordsetEx(objRecordset)
        End If

        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
          CloseConnection(objConnection)
        Else
          CloseDBConnectionEx(objConnection)
        End If
      End Try
    End Sub
End Class
