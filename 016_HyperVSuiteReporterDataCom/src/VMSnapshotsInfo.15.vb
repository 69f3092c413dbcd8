' Collects per-snapshot processor settings for every virtual machine on one Hyper-V host and
' appends them as rows to the snapshot processor table. The host is pinged and checked as a
' hosting system, a WMI virtualization scope is chosen by Windows version and connected, and a
' dictionary of VM name to state is fetched. An empty recordset is then opened through either ADO
' or the alternative backend, and one row per snapshot is added, or one placeholder row when a VM
' yields no snapshot collection. Processor columns are only filled for VMs whose state is
' "Running". The progress dialog advances per VM, and the database objects are closed on the
' normal path and again in Finally.
Imports System.Runtime.InteropServices
Imports System.Management
Imports Microsoft.Win32
Imports System.Timers
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mConstants
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ClsWMI
Imports Hyper_V_Suite_Common.ClsRegistry
Imports Hyper_V_Suite_Reporter_DataCom.d_Service_Master
Imports HyperVCommonUtilities
Imports System.Text.RegularExpressions.Regex

Partial Public Class VMSnapshotsInfo
  Inherits DataCollectionBase

  ''' <summary>
  ''' vstrConnectionString goes to OpenConnection or OpenDBConnectionEx depending on the backend.
  ''' Errors are logged through WriteToLog rather than thrown, and the method returns before
  ''' touching the database when the host does not ping or no VMs are returned.
  ''' </summary>
  Private Sub GetSnapshotsProcessorReportForHost(ByVal vstrConnectionString As String)


    Dim iLoopCounter, iTotalItems As Integer
    Dim colVMInfo As New Dictionary(Of String, String)
    Dim VMInfo As KeyValuePair(Of String, String)
    Dim strVMName As String = String.Empty
    Dim blnError As Boolean = False
    Dim objDB As Object = Nothing
    Dim objRs As Object = Nothing
    Dim blnReportOpen As Boolean = False
    Dim bIsWOW64Environment As Boolean
    Dim strWindowsVersion As String = String.Empty
    Dim strSubscription As String = String.Empty
    Dim strSnapshotName() As String = Nothing
    Dim strProcessorName As String = String.Empty
    Dim strUpTime As String = String.Empty
    Dim strHostName As String = String.Empty
    Dim intNumberOfProcessors As Integer = 0
    Dim intNoOfActiveProcessors As UInt16 = 0
    Dim intNoOfInactiveProcessors As UInt16 = 0
    Dim iPercentageDone As UInt16 = 0
    Dim strMemoryAvailable As String = String.Empty
    Dim strCurrentVMName As String = String.Empty
    Dim strInstanceName As String = String.Empty
    Dim strProcessorLoad As String = String.Empty
    Dim strProcNumber As String = String.Empty
    Dim ulngVMLimit As ULong = 0
    Dim ulngVMReserve As ULong = 0
    Dim intWeight As UInt32 = 0
    Dim strReportInstanceName As String
    Dim intReportInstanceIndex As UInt16
    Dim objHostScope As System.Management.ManagementScope

    Try
      Dim objHostPath As System.Management.ManagementPath
      objHostScope = Nothing
      objHostPath = Nothing

      Dim strHostComputer As String
      Dim strDomainName As String

      Dim i64Res As Int64
      Dim blnIsHostAlive As Boolean
      Dim blnIsHostAccessible As Boolean


      strHostComputer = mstrHostName
      strDomainName = mstrDomainName

      i64Res = 0

      'check if the host server is pinging... 
      blnIsHostAlive = Common_Tasks.IsHostPinging(strHostComputer, i64Res)

      'If pinging
      If blnIsHostAlive = True Then
        'check if it is qualified as a HOST SERVER
        blnIsHostAccessible = Common_Tasks.IsHostingComputerSystem(strHostComputer, mstrUserName, mstrPassword, strDomainName)
        If blnIsHostAccessible = True Then
          strWindowsVersion = Common_Tasks.GetWindowsVersion(strHostComputer, mstrUserName, mstrPassword)

          ' Versions starting with "6.0" or "6.1" use root\virtualization; any other, such as
          ' "6.3", uses root\virtualization\v2.
          If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
            objHostScope = New System.Management.ManagementScope("\\" & strHostComputer & "\root\virtualization")
            bIsWOW64Environment = False
          Else
            objHostScope = New System.Management.ManagementScope("\\" & strHostComputer & "\root\virtualization\v2")
            bIsWOW64Environment = True
          End If

          ' Credentials are set only when both user name and password are non-empty and the target
          ' is not the local machine, because WMI rejects explicit credentials on local
          ' connections.
          If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (strHostComputer.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False)) Then
            objHostScope.Options.Username = mstrUserName
            objHostScope.Options.Password = mstrPassword
          End If

          objHostScope.Connect()

          If (objHostScope.IsConnected) Then

            ' Keys are VM names and values are state strings; the loop below compares the value
            ' with "Running". A Nothing or empty result is logged and the method leaves before
            ' opening the database.
            colVMInfo = Common_Tasks.GetVMState(strHostComputer, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
            If (colVMInfo IsNot Nothing) AndAlso (colVMInfo.Count > 0) Then
              iTotalItems = colVMInfo.Count
            Else
              WriteToLog(Err.Number, "Unable to get VM for -" & strHostComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
              Exit Sub
            End If
          End If
        End If
      Else
        WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
        Exit Sub
      End If
      ' If the host pings but is not accessible, or the scope fails to connect, iTotalItems stays
      ' 0 and colVMInfo stays empty, so the database is still opened but the loop writes no rows.
      objProcessingDlg.SetMaxProgressBarValue(iTotalItems)
      objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
      objProcessingDlg.SetProgress(iLoopCounter, iTotalItems)

      ' The same backend check selects the matching close helpers further down and in Finally.
      If ADConnectionManager.BackEndDatabase = AccessType.ADO Then
        'Open a connection to the hyper-V reporter MDB
        blnError = OpenConnection(objDB, vstrConnectionString)

        ' The "where 1=2" filter returns no rows, giving an empty recordset with the table's
        ' columns for AddNew. The table name is prefixed by GetSQLTablesPrefixName using
        ' "Snapshots" and TimeStamp.
        blnReportOpen = OpenRecordSet(objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                                           "tblSnapshotProcessorInfo where 1=2", objDB, CursorTypeEnum.adOpenForwardOnly, _
                                           LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
      Else
        blnError = OpenDBConnectionEx(objDB, vstrConnectionString)
        blnReportOpen = OpenRecordsetEx(objDB, objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                                 "tblSnapshotProcessorInfo where 1=2")
      End If

      ' Rows are written only when both the connection call and the recordset call returned True.
      If blnError Then
        If blnReportOpen Then
          Try
            For Each VMInfo In colVMInfo
              ' Pending input is processed once per VM so the progress dialog stays
              ' responsive.
              If User32.GetInputState <> 0 Then
                System.Windows.Forms.Application.DoEvents()
              End If
              strVMName = VMInfo.Key
              ' An entry whose key equals the host name gets no row but is still counted toward
              ' progress below.
              If Not String.Equals(strVMName, strHostComputer, StringComparison.InvariantCultureIgnoreCase) Then
                Dim objSSCollection As System.Management.ManagementBaseObject() = Nothing
                strCurrentVMName = ""
                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, strVMName))
                Try
                  ' A failure here is logged and leaves objSSCollection as Nothing, which sends
                  ' this VM to the placeholder-row branch.
                  VMSummaryInformation.GetSnapshotsInformation(strVMName, objHostScope, objSSCollection)
                Catch ex As Exception
                  WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
                End Try
                strReportInstanceName = ""
                intReportInstanceIndex = 0
                If IsNothing(objSSCollection) = False Then
                  For Each objResults As System.Management.ManagementBaseObject In objSSCollection
                    objRs.AddNew()
                    objRs("DomainName") = strDomainName
                    objRs("Host Name") = strHostComputer
                    objRs("VM Name") = strVMName
                    objRs("Snapshot Name") = objResults("ElementName")
                    strInstanceName = objResults("ElementName")
                    ' GetSnapshotProcessInfo takes an array, so the single snapshot name is
                    ' wrapped in a one-element array, and GetSnapShotProcessorInformation receives
                    ' element 0 of it.
                    strSnapshotName = New String() {strInstanceName}
                    ' Reset for each snapshot so nothing from the previous snapshot's row carries
                    ' into this one.
                    strProcessorLoad = ""
                    strProcNumber = ""
                    strProcessorName = ""
                    strUpTime = ""
                    strSubscription = ""
                    intNumberOfProcessors = 0
                    intNoOfActiveProcessors = 0
                    intNoOfInactiveProcessors = 0
                    iPercentageDone = 0
                    strHostName = ""
                    strMemoryAvailable = ""
                    ulngVMLimit = 0
                    ulngVMReserve = 0
                    intWeight = 0

                    ' For a VM in any other state, for example "Off", the row keeps only the
                    ' identity columns and the timestamp. Of the values gathered, only the active
                    ' processor count, limit, reserve and weight are stored.
                    If VMInfo.Value = "Running" Then
                      VMSummaryInformation.GetSnapshotProcessInfo(strSnapshotName, objHostScope, strUpTime, strSubscription, strProcessorName, strHostName, strMemoryAvailable, strProcessorLoad, intNumberOfProcessors, intNoOfActiveProcessors, iPercentageDone, strProcNumber)
                      VMSummaryInformation.GetSnapShotProcessorInformation(strSnapshotName(0), objHostScope, ulngVMLimit, ulngVMReserve, intWeight)

                      objRs("Number of Processors") = intNoOfActiveProcessors.ToString
                      objRs("Virtual machine limit (Percentage)") = ulngVMLimit.ToString
                      objRs("Virtual machine reserve (Percentage)") = ulngVMReserve.ToString
                      objRs("Relative weight") = intWeight.ToString
                    End If
                    ' Each row gets the time it was written, so rows from one run can differ
                    ' slightly.
                    objRs("Status Recorded as on") = DateTime.Now
                    objRs.Update()
                  Next
                Else
                  ' Written when no snapshot collection came back, so the VM still appears in the
                  ' report with empty processor fields.
                  objRs.AddNew()
                  objRs("DomainName") = strDomainName
                  objRs("Host Name") = strHostComputer
                  objRs("VM Name") = strVMName
                  objRs("Snapshot Name") = ""
                  objRs("Number of Processors") = ""
                  objRs("Virtual machine limit (Percentage)") = ""
                  objRs("Virtual machine reserve (Percentage)") = ""
                  objRs("Relative weight") = ""
                  objRs("Status Recorded as on") = DateTime.Now
                  objRs.Update()
                End If
              End If
              ' Incremented for every dictionary entry, including the skipped host entry, so the
              ' bar reaches iTotalItems at the end.
              iLoopCounter = iLoopCounter + 1
              objProcessingDlg.SetProgress(iLoopCounter, iTotalItems)
            Next VMInfo
          Catch ex As Exception
            ' An exception here stops processing of the remaining VMs. Rows already updated stay
            ' written, and the recordset is still closed below.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
          End Try
          If ADConnectionManager.BackEndDatabase = AccessType.ADO Then
            CloseRecordset(objRs)
          Else
            CloseRecordsetEx(objRs)
          End If
        End If
        If ADConnectionManager.BackEndDatabase = AccessType.ADO Then
          CloseConnection(objDB)
        Else
          CloseDBConnectionEx(objDB)
        End If
      End If

      ' Exit Sub still runs Finally, so the close helpers are called a second time on the same
      ' objects.
      Exit Sub
    Catch ex As Exception
      WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForHost")
    Finally
      ' Finally runs on every path, including the early returns where objRs and objDB were never
      ' opened and are still Nothing when passed to the close helpers.
      If ADConnectionManager.BackEndDatabase = AccessType.ADO Then
        CloseRecordset(objRs)
      Else
        CloseRecordsetEx(objRs)
      End If
      If ADConnectionManager.BackEndDatabase = AccessType.ADO Then
        CloseConnection(objDB)
      Else
        CloseDBConnectionEx(objDB)
      End If
    End Try
  End Sub
End Class
