' Collects Hyper-V snapshot report data for a domain, a host or a single VM, and exposes the class
' to COM under a ProgId. Callers set the connection and path properties, which mostly write fields
' of DataCollectionBase, then call CollectData. CollectData stores the report parameters in shared
' base fields and shows a modal progress dialog that holds a reference back to this object.
' PrepareReport reads those same fields, runs the collector matching the tab and resource kind,
' closes the dialog and records a completed or cancelled status. Cancellation reaches it through
' the dialog's event, which sets a flag that PrepareReport checks after the collectors return.
Imports System.Management
Imports Hyper_V_Suite_Common

<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")>
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Variables"
    ''' <summary>
    ''' Passed as the component name to WriteToLog, so every error logged here carries this label
    ''' plus the method name.
    ''' </summary>
    Private Const components As String = "DataCollection-VMSnapshotsInfo"
    ''' <summary>
    ''' Declared WithEvents so the handler at the end of the class receives the dialog's cancel
    ''' event. A new dialog is created on each CollectData call, which rewires the handler to that
    ''' instance.
    ''' </summary>
    Private WithEvents objProcessingDlg As frmReportProcessingMsg
    Private objConnectionMGR As Object
    Private mlngCertificateDays As Integer
    Private mobjQueryObj As Object
    Private _EnumMode As Integer
    ''' <summary>
    ''' Starts as an empty list. When it has at least one entry, host-level collection is done once
    ''' per listed VM instead of once for the whole host.
    ''' </summary>
    Private HyperV_ClusterScheduledVMCollection As New List(Of String)
    Private _strScanProfileName As String

#End Region

#Region "New"
    Public Sub New()

    End Sub
#End Region

#Region "Properties"
    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the list outright rather than copying items into it. Passing Nothing or an empty
    ''' list makes PrepareReport fall back to the host-wide collectors.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            HyperV_ClusterScheduledVMCollection = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            objConnectionMGR = value
        End Set
    End Property

    ''' <summary>
    ''' The setter also writes the global application path, so code that reads mAppGlobals sees the
    ''' same value as this collector.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            mAppGlobals.gstrAppPath = value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property

    Public WriteOnly Property HostName() As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    Public WriteOnly Property VMName() As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    Public Function CurrentPath(ByRef strFileName As String) As String
        ' Adds a backslash only when the path does not already end in one. For example, "C:\App"
        ' and "C:\App\" both give "C:\App\x.log" for "x.log". With an empty path, Right returns
        ' "", so the result is "\x.log".
        Return CStr(mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName)
    End Function
#End Region

#Region "Data Collectors"
    ''' <summary>
    ''' Stores every argument in shared fields before showing the dialog, because PrepareReport
    ''' takes no parameters and reads only these fields. The call does not return until the modal
    ''' dialog closes.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
                           ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
                           ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        ' Any runtime error is logged and the sub returns normally, so callers get no exception.
        On Error GoTo FatalError

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        ' Setting the WithEvents field here attaches the cancel handler to this dialog instance
        ' before it is shown.
        objProcessingDlg = New frmReportProcessingMsg

        Dim objDialog As New clsProgressDialog
        objProcessingDlg.ProgressDialog = objDialog
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of 0 means no client window was passed, and that case is treated as
        ' scheduled mode.
        objProcessingDlg.IsScheduleMode = CBool(IIf(mClientWndHandle = 0, True, False))
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        ' Blocks until the dialog is closed; PrepareReport closes it both on success and in its
        ' error path.
        objProcessingDlg.ShowDialog()
        ' The progress helper is released only after the modal dialog has returned.
        objDialog.Dispose()

        Exit Sub
FatalError:
        Call WriteToLog(Err.Number, Err.Description, components, "CollectData")
    End Sub

    ''' <summary>
    ''' The branch is chosen by the trimmed tab name first and then by resource kind. The resource
    ''' flags are tested in the order domain, host, VM, and the first true one wins. If none is
    ''' true, or the tab name matches no case, no collector runs, but the dialog is still closed and
    ''' a status is still recorded.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo FatalError

        Dim strTime As String = String.Empty
        Dim strStatus As String

        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Select Case mstrTabName.Trim
            Case "Summary"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then

                    ' Three host cases exist. A list with one or more names runs the VM-level
                    ' collector per name. An empty list or Nothing runs the single host-level
                    ' collector.
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            ' Using the inherited field as the loop variable assigns each name to
                            ' mstrVMName in turn, which is how the per-VM collector learns which
                            ' VM to query. After the loop the field keeps the last name.
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsReportForHost(mstrReportDBName)
                    End If

                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsReportForVM(mstrReportDBName)
                End If
            Case "Memory"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsMemoryReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsMemoryReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsMemoryReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsMemoryReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsMemoryReportForVM(mstrReportDBName)
                End If
            Case "Network"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsNetworkReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsNetworkReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsNetworkReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsNetworkReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsNetworkReportForVM(mstrReportDBName)
                End If
            Case "Processor"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsProcessorReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsProcessorReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsProcessorReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsProcessorReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsProcessorReportForVM(mstrReportDBName)
                End If
            Case "Replication"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsReplicationReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsReplicationReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsReplicationReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsReplicationReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsReplicationReportForVM(mstrReportDBName)
                End If
            Case "Integration Services"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsIntegrationReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsIntegrationReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsIntegrationReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsIntegrationReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsIntegrationReportForVM(mstrReportDBName)
                End If
            Case "Management Actions"

                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsManagementReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsManagementReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsManagementReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsManagementReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsManagementReportForVM(mstrReportDBName)
                End If

            ' The host-wide path for this tab is ShowAllMode_Host rather than a
            ' GetSnapshots…ForHost method, unlike the other tabs.
            Case "Show All"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSnapshotsAllInfo(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsAllInfoForVM(mstrReportDBName)
                            Next
                        Else
                            ShowAllMode_Host(mstrReportDBName)
                        End If
                    Else
                        ShowAllMode_Host(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsAllInfoForVM(mstrReportDBName)
                End If

            ' At domain level this tab calls GetVMSnapshotInformation, while host and VM levels
            ' use the ACL collectors.
            Case "Permissions"
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetVMSnapshotInformation(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(HyperV_ClusterScheduledVMCollection) Then
                        If HyperV_ClusterScheduledVMCollection.Count >= 1 Then
                            For Each Me.mstrVMName In HyperV_ClusterScheduledVMCollection
                                GetSnapshotsACLReportForVM(mstrReportDBName)
                            Next
                        Else
                            GetSnapshotsACLReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetSnapshotsACLReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetSnapshotsACLReportForVM(mstrReportDBName)
                End If
        End Select

        ' Closing the dialog lets the ShowDialog call in CollectData return. The status is written
        ' afterwards, while CollectData is still unwinding.
        objProcessingDlg.CloseDialog()

        ' A cancel raised during collection leaves the complete flag as it was, so the status
        ' computed below becomes "C" unless the flag was already true.
        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If

        strStatus = "D" 'Default to completed status
        If mblnReportCollectionComplete = False Then
            strStatus = "C" 'Show as cancelled status
        End If

        ' Local time is formatted as a two-digit day, abbreviated month, four-digit year and a
        ' 12-hour clock with AM/PM designator. It is stored alongside the base TimeStamp value.
        strTime = Format(Now, "dd MMM, yyyy, hh:mm:ss tt")


        ' The status row is keyed by the name of the resource kind that drove collection: domain
        ' name, host name or VM name. In host mode the VM loop has already overwritten mstrVMName,
        ' but it is not used here.
        If mVariables.IS_RESOURCE_DOMAIN = True Then

            mReportStatus.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, _
                                         strStatus, "Snapshots", TimeStamp, strTime)
        ElseIf mVariables.IS_RESOURCE_HOST = True Then

            mReportStatus.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, _
                                         strStatus, "Snapshots", TimeStamp, strTime)
        ElseIf mVariables.IS_RESOURCE_VM = True Then

            mReportStatus.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, _
                                            strStatus, "Snapshots", TimeStamp, strTime)
        End If


' Reached directly on success and through Resume after an error, so the cursor is reset to the
' wait cursor on both paths.
CleanUp:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Exit Sub
FatalError:
        Call WriteToLog(Err.Number, Err.Description, components, "PrepareReport")
        ' An error skips the close above; the modal dialog must still close so CollectData returns.
        objProcessingDlg.CloseDialog()
        Resume CleanUp
    End Sub

#End Region


    ''' <summary>
    ''' Only records the request in the shared flag. PrepareReport reads it once all collectors have
    ''' returned, to choose between "D" and "C".
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub


End Class
