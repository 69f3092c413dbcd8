Imports System.Management
Imports Hyper_V_Suite_Common

''' <summary>
''' Collects the replication of VMs (Summary tab: tblReplicationInfo): type, state and health, the
''' primary and replica servers and the last synchronization.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMReplicationStatusInfo")>
Public Class VMReplicationStatusInfo
    Inherits VMStatusCollector

    Protected Overrides ReadOnly Property ReportName As String
        Get
            Return "Replication"
        End Get
    End Property

    Protected Overrides ReadOnly Property ModuleName As String
        Get
            Return "DataCollection-VMReplicationStatusInfo"
        End Get
    End Property

    Protected Overrides Function TableName(ByVal strTabName As String) As String
        If strTabName = "Summary" Then Return "tblReplicationInfo"
        Return Nothing
    End Function

    Protected Overrides Sub FillRow(ByVal objRecordset As Object, ByVal objScope As ManagementScope, ByVal strHostName As String, ByVal strWindowsVersion As String, ByVal strVMName As String, ByVal strState As String)
        Dim strRepState As String = "", strRepHealth As String = "", strRepMode As String = "", strLastRepTime As String = ""
        Dim strPrimaryServer As String = "", strReplicaServer As String = ""
        GetReplicationInfo(strHostName, strVMName, mstrUserName, mstrPassword, strRepState, strRepHealth, strRepMode, strLastRepTime)
        GetReplicationSettings(strHostName, strVMName, mstrUserName, mstrPassword, strPrimaryServer, strReplicaServer)
        objRecordset("Replication Type") = strRepMode
        objRecordset("Replication State") = strRepState
        objRecordset("Replication Health") = strRepHealth
        objRecordset("Current Primary Server") = strPrimaryServer
        objRecordset("Current Replica Server") = strReplicaServer
        objRecordset("Last synchronized at") = strLastRepTime
    End Sub
End Class
