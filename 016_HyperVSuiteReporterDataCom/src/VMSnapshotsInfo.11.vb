' Collects Hyper-V snapshot details for one host and appends them as rows to a snapshots table.
' The host is first pinged and checked as a Hyper-V host over WMI. Its OS version picks the WMI
' virtualization namespace, and the VM-name-to-state dictionary is read from that connection. A
' database connection and an empty recordset are then opened. Each guest VM yields one row per
' snapshot, or one blank-snapshot row, while the shared progress dialog advances once per
' dictionary entry. The recordset and connection are closed on every exit path.
Imports System.Management
Imports System.Windows.Forms
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports CommonUtilities


Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Runs the whole collection for the host named in mstrHostName. It uses the mstrUserName and
    ''' mstrPassword credentials and writes through strConnectionString. Errors are logged rather
    ''' than thrown, so a failing host never stops the caller.
    ''' </summary>
    Private Sub GetSnapshotsReportForHost(ByVal strConnectionString As String)
        Dim adcSnapshotsInfoRS As Object = Nothing
        Dim adcConnection As Object = Nothing
        Dim blnConnSuccess As Boolean = False
        Dim blnSnapshotsInfoRSOpen As Boolean = False
        Dim objMgmtPath As ManagementPath = Nothing
        Dim objMgmtScope As ManagementScope = Nothing
        Dim VMsDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim HostName As String
        Dim VMName As String = String.Empty
        Dim State As String
        Dim DomainName As String
        Dim compObjects() As ManagementBaseObject
        Dim CompObj As ManagementBaseObject
        Dim SnapshotDic As Dictionary(Of String, LoggedOnUsersDetails)
        Dim VMConfigPath As String = ""
        Dim ConnectionState As ConnectionStatus = ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim Ping As Long = 0
        Dim WithinClusterOrDomain As Boolean = False
        Dim WMINameSpace As String = ""
        Dim osVersion As String = ""
        ' Holds the number of VMs found, which becomes both the progress maximum and the total
        ' passed with each progress update.
        Dim ErrorCount As Integer
        Dim MyIntCounter As Integer
        Dim objVM As ManagementObject
        Try
            HostName = Me.mstrHostName
            DomainName = Me.mstrDomainName
            If HyperVHelper.IsHostPinging(HostName, Ping) Then
                If HyperVHelper.IsHostingComputerSystem(HostName, Me.mstrUserName, Me.mstrPassword, DomainName) Then
                    osVersion = HyperVHelper.GetWindowsVersion(HostName, Me.mstrUserName, Me.mstrPassword)
                    ' Versions 6.0 and 6.1 use the root\virtualization namespace. Any later
                    ' version uses root\virtualization\v2 and also sets WithinClusterOrDomain,
                    ' which later picks the v2 snapshot-root lookup.
                    If osVersion.StartsWith("6.0") Or osVersion.StartsWith("6.1") Then
                        objMgmtScope = New ManagementScope("\\" & HostName & "\root\virtualization")
                    Else
                        objMgmtScope = New ManagementScope("\\" & HostName & "\root\virtualization\v2")
                        WithinClusterOrDomain = True
                    End If
                    ' Credentials are set only when both user name and password are present and
                    ' the target is not this machine, because local WMI connections reject
                    ' explicit credentials.
                    If Not (String.IsNullOrEmpty(Me.mstrUserName)) And Not (String.IsNullOrEmpty(Me.mstrPassword)) And Not (HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objMgmtScope.Options.Username = Me.mstrUserName
                        objMgmtScope.Options.Password = Me.mstrPassword
                    End If
                    objMgmtScope.Connect()
                    If objMgmtScope.IsConnected Then
                        VMsDic = HyperVHelper.GetVMState(HostName, Me.mstrUserName, Me.mstrPassword, osVersion, "", Nothing)
                        ' A Nothing or empty dictionary ends collection for this host after
                        ' logging, so no database work is done.
                        If VMsDic IsNot Nothing AndAlso VMsDic.Count > 0 Then
                            ErrorCount = VMsDic.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & HostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
                            Return
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & HostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
                Return
            End If
            ' If the host is not a Hyper-V host or the scope fails to connect, execution still
            ' reaches here. ErrorCount is then 0 and VMsDic is the empty dictionary created above,
            ' so the loop below writes nothing.
            objProcessingDlg.SetMaxProgressBarValue(ErrorCount)
            objProcessingDlg.SetReportDescription("Collecting " & Me.mstrTabName & " Information for " & mGlob.Quotes(Me.mstrHostName) & "...")
            objProcessingDlg.SetProgress(MyIntCounter, ErrorCount)
            ' A BackEndDatabase of 0 selects the plain mGlob open helpers and any other value
            ' selects the Ex variants. The same test must be repeated at every close so each
            ' object is released by its matching helper.
            If (BackEndDatabase = 0) Then
                blnConnSuccess = mGlob.OpenConnection(adcConnection, strConnectionString)
                ' The where 1=2 filter returns no rows, giving an empty recordset with the table's
                ' columns that is used only for AddNew. The table name is prefixed per TimeStamp
                ' by GetSQLTablesPrefixName.
                blnSnapshotsInfoRSOpen = mGlob.OpenRecordSet(adcSnapshotsInfoRS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", adcConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnSuccess = mGlob.OpenDBConnectionEx(adcConnection, strConnectionString)
                blnSnapshotsInfoRSOpen = mGlob.OpenRecordsetEx(adcConnection, adcSnapshotsInfoRS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")
            End If
            If blnConnSuccess Then
                If blnSnapshotsInfoRSOpen Then
                    Try
                        SnapshotDic = Nothing
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, HostName))
                        For Each VM As KeyValuePair(Of String, String) In VMsDic
                            ' Pending input is pumped once per machine so the progress dialog can
                            ' repaint.
                            If NativeMethods.GetInputState() <> 0 Then
                                Application.DoEvents()
                            End If
                            VMName = VM.Key
                            ' An entry keyed by the host's own name is skipped, so only guests get
                            ' rows. The progress counter still advances for it.
                            If Not String.Equals(VMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Both values are reset for each VM so a failed lookup cannot
                                ' reuse the previous VM's snapshots or path.
                                compObjects = Nothing
                                VMConfigPath = ""
                                ' A lookup failure is logged for that VM alone. compObjects then
                                ' stays Nothing and the VM gets the blank row below.
                                Try
                                    VMSummaryInformation.GetSnapshotsInformation(VMName, objMgmtScope, compObjects)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & VMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                End Try
                                If Not IsNothing(compObjects) Then
                                    For j = 0 To compObjects.Length - 1
                                        CompObj = compObjects(j)
                                        adcSnapshotsInfoRS.AddNew()
                                        adcSnapshotsInfoRS("DomainName") = DomainName
                                        adcSnapshotsInfoRS("Host Name") = HostName
                                        adcSnapshotsInfoRS("VM Name") = VMName
                                        adcSnapshotsInfoRS("State") = VM.Value
                                        adcSnapshotsInfoRS("Snapshot Name") = CompObj("ElementName")
                                        ' Or does not short-circuit, so WMIDateToString also runs
                                        ' on blank values. A result equal to the 1/1/1601 FILETIME
                                        ' epoch means no real time and is stored as an empty
                                        ' string.
                                        If String.IsNullOrWhiteSpace(CompObj("CreationTime")) Or (HyperVHelper.WMIDateToString(CompObj("CreationTime")) = "#1/1/1601#") Then
                                            adcSnapshotsInfoRS("Creation Time") = ""
                                        Else
                                            adcSnapshotsInfoRS("Creation Time") = HyperVHelper.WMIDateToString(CompObj("CreationTime"))
                                        End If
                                        ' The root is fetched again for each snapshot of the same
                                        ' VM, so every row of one VM carries the same Snapshot
                                        ' Path.
                                        If WithinClusterOrDomain Then
                                            VMSummaryInformation.GetVMSnapshotRootForV2(VMName, objMgmtScope, VMConfigPath)
                                        Else
                                            VMSummaryInformation.GetVMSnapshotRoot(VMName, objMgmtScope, VMConfigPath)
                                        End If
                                        adcSnapshotsInfoRS("Snapshot Path") = VMConfigPath
                                        adcSnapshotsInfoRS("Status Recorded as on") = Date.Now()
                                        ' Each row is committed individually, so rows already
                                        ' updated remain if a later VM throws.
                                        adcSnapshotsInfoRS.Update()
                                    Next
                                Else
                                    ' When the lookup left compObjects as Nothing, the VM still
                                    ' gets one row with its state and empty snapshot fields. An
                                    ' empty array instead produces no rows.
                                    adcSnapshotsInfoRS.AddNew()
                                    adcSnapshotsInfoRS("DomainName") = DomainName
                                    adcSnapshotsInfoRS("Host Name") = HostName
                                    adcSnapshotsInfoRS("VM Name") = VMName
                                    adcSnapshotsInfoRS("State") = VM.Value
                                    adcSnapshotsInfoRS("Snapshot Name") = ""
                                    adcSnapshotsInfoRS("Creation Time") = ""
                                    adcSnapshotsInfoRS("Snapshot Path") = ""
                                    adcSnapshotsInfoRS("Status Recorded as on") = Date.Now()
                                    adcSnapshotsInfoRS.Update()
                                End If
                            End If
                            MyIntCounter = MyIntCounter + 1
                            objProcessingDlg.SetProgress(MyIntCounter, ErrorCount)
                        Next
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
                    End Try
                    If (BackEndDatabase = 0) Then mGlob.CloseRecordset(adcSnapshotsInfoRS, True) Else mGlob.CloseRecordsetEx(adcSnapshotsInfoRS)
                End If
                If (BackEndDatabase = 0) Then mGlob.CloseConnection(adcConnection) Else mGlob.CloseDBConnectionEx(adcConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForHost")
        Finally
            ' Finally runs on every exit, including the early Returns, so these helpers are
            ' reached with objects that may still be Nothing or were already closed above.
            If (BackEndDatabase = 0) Then mGlob.CloseRecordset(adcSnapshotsInfoRS, True) Else mGlob.CloseRecordsetEx(adcSnapshotsInfoRS)
            If (BackEndDatabase = 0) Then mGlob.CloseConnection(adcConnection) Else mGlob.CloseDBConnectionEx(adcConnection)
        End Try
    End Sub


End Class
