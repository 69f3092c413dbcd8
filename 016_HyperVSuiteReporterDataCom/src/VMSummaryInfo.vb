Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

''' <summary>
''' Collects the VM summary (Summary tab: tblSummaryInfo) and the management actions (Management
''' tab: tblManagementInfo) of a domain, a host or one VM.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMSummaryInfo")>
Public Class VMSummaryInfo
    Inherits VMStatusCollector

    Protected Overrides ReadOnly Property ReportName As String
        Get
            Return "Summary"
        End Get
    End Property

    Protected Overrides ReadOnly Property ModuleName As String
        Get
            Return "DataCollection-VMSummaryInfo"
        End Get
    End Property

    Protected Overrides Function TableName(ByVal strTabName As String) As String
        Select Case strTabName
            Case "Summary"
                Return "tblSummaryInfo"
            Case "Management"
                Return "tblManagementInfo"
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub FillRow(ByVal objRecordset As Object, ByVal objScope As ManagementScope, ByVal strHostName As String, ByVal strWindowsVersion As String, ByVal strVMName As String, ByVal strState As String)
        If mstrTabName.Trim = "Management" Then
            Dim strStartAction As String = "", strStopAction As String = "", strSnapshotRoot As String = "", strSmartPaging As String = "", strSystemType As String = ""
            Dim tsStartDelay As TimeSpan
            ' 2008 R2 hosts keep the actions in root\virtualization's global settings.
            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                VMSummaryInformation.GetManagementActionsForV(strVMName, objScope, strStartAction, tsStartDelay, strStopAction, strSnapshotRoot, strSmartPaging, strSystemType)
            Else
                VMSummaryInformation.GetManagementActions(strVMName, objScope, strStartAction, tsStartDelay, strStopAction, strSnapshotRoot, strSmartPaging, strSystemType)
            End If
            objRecordset("Automatic Start Action") = strStartAction
            objRecordset("Automatic Start Delay") = tsStartDelay.TotalSeconds & " Seconds"
            objRecordset("Automatic Stop Action") = strStopAction
            objRecordset("Smart Paging File Location") = strSmartPaging
            objRecordset("Snapshot File Location") = strSnapshotRoot
            objRecordset("System Type") = strSystemType
        Else
            Dim strUpTime As String = "", strCreationTime As String = "", strHeartbeat As String = "", strMemoryUsage As String = "", strMemoryAvailable As String = "", strGuestOS As String = "", strNotes As String = ""
            Dim intMemoryBuffer As Integer
            Dim intProcessors As UShort, intProcessorLoad As UShort
            VMSummaryInformation.GetSummaryInformation(New String() {strVMName}, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOS, intMemoryBuffer, intProcessors, intProcessorLoad, strNotes)
            If Not String.IsNullOrEmpty(strCreationTime) Then
                objRecordset("Created Date") = WMIDateToString(strCreationTime).ToString
            End If
            objRecordset("Clustered") = IsClusteredVM(strHostName, strVMName)
            objRecordset("Notes") = strNotes
            objRecordset("Heartbeat") = strHeartbeat
            objRecordset("Number of Processors") = intProcessors.ToString
            objRecordset("Guest Operating System") = strGuestOS
            objRecordset("DNS Name") = GetVirtualSystemDNS(strVMName, strHostName, mstrUserName, mstrPassword)
        End If
    End Sub

    ''' <summary>
    ''' "Yes" when the host's failover cluster has a virtual machine resource of the VM's group;
    ''' a host without a cluster (no root\MSCluster) gives "No".
    ''' </summary>
    Private Function IsClusteredVM(ByVal strHostName As String, ByVal strVMName As String) As String
        Try
            Dim objScope As New ManagementScope("\\" & strHostName & "\root\MSCluster")
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objScope.Options.Username = mstrUserName
                objScope.Options.Password = mstrPassword
            End If
            objScope.Connect()
            Using objSearcher As New ManagementObjectSearcher(objScope, New ObjectQuery("SELECT * FROM MSCluster_Resource WHERE Type = 'Virtual Machine'"))
                For Each objResource As ManagementObject In objSearcher.Get()
                    If String.Equals(CStr(objResource("OwnerGroup")), strVMName, StringComparison.CurrentCultureIgnoreCase) Then Return "Yes"
                Next
            End Using
        Catch ex As ManagementException
        End Try
        Return "No"
    End Function
End Class
