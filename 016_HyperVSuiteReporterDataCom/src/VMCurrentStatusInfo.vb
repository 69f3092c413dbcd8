Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

''' <summary>
''' Collects the current status of VMs (Summary tab: tblCurrentStatus): state, CPU and memory use,
''' up time, the user logged on in the guest and the replication health.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMCurrentStatusInfo")>
Public Class VMCurrentStatusInfo
    Inherits VMStatusCollector

    Protected Overrides ReadOnly Property ReportName As String
        Get
            Return "CurrentStatus"
        End Get
    End Property

    Protected Overrides ReadOnly Property ModuleName As String
        Get
            Return "DataCollection-VMCurrentStatusInfo"
        End Get
    End Property

    Protected Overrides Function TableName(ByVal strTabName As String) As String
        If strTabName = "Summary" Then Return "tblCurrentStatus"
        Return Nothing
    End Function

    Protected Overrides Sub FillRow(ByVal objRecordset As Object, ByVal objScope As ManagementScope, ByVal strHostName As String, ByVal strWindowsVersion As String, ByVal strVMName As String, ByVal strState As String)
        Dim strUpTime As String = "", strCreationTime As String = "", strHeartbeat As String = "", strMemoryUsage As String = "", strMemoryAvailable As String = "", strGuestOS As String = "", strNotes As String = ""
        Dim intMemoryBuffer As Integer
        Dim intProcessors As UShort, intProcessorLoad As UShort
        Dim strReplicationHealth As String = ""

        ' Use figures, the guest's users and its up time exist only while the VM runs.
        If strState = "Running" Then
            VMSummaryInformation.GetSummaryInformation(New String() {strVMName}, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOS, intMemoryBuffer, intProcessors, intProcessorLoad, strNotes)
            objRecordset("CPU Usage (%)") = intProcessorLoad
            If IsNumeric(strMemoryUsage) Then objRecordset("Memory Usage (MB)") = CDbl(strMemoryUsage)
            objRecordset("Up Time") = strUpTime
            ' The most recent interactive session of the guest.
            For Each objUser As LoggedOnUsersDetails In GetCurrentUsers(strVMName, mstrUserName, mstrPassword).Values.OrderBy(Function(u) u.sessionStartTime)
                objRecordset("Currently Logged on User") = objUser.userName
                objRecordset("User Logged on Since") = objUser.sessionStartTime.ToString
            Next
        End If
        GetReplicationHealth(strHostName, strVMName, mstrUserName, mstrPassword, strReplicationHealth)
        objRecordset("Replication Health") = strReplicationHealth
    End Sub
End Class
