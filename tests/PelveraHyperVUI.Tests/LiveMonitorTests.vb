Imports System.Management

''' <summary>
''' The live monitor (MointorReport, opened from MainForm's "Live Monitor" button; WPF, so followed
''' through the classes it calls): each reading of its worker gives every chosen VM of the host its
''' "Processor Load" and "Memory Usage" cards (GetVMSummary). The host's own counters come from
''' PowerShell's Get-Counter, which this machine does not have.
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class LiveMonitorTests

    <Fact>
    Public Sub AReadingGivesEachChosenVMOfTheHostItsProcessorLoadAndMemoryInUse()
        ' mGloblive.EstablishVirtualV2Connection, with the empty credentials of this machine.
        Dim msc As New ManagementScope(New ManagementPath("\\" & Environment.MachineName & "\root\virtualization\v2"), New ConnectionOptions With {.Username = "", .Password = ""})
        msc.Connect()
        Assert.True(msc.IsConnected)
        Dim shown As New List(Of String)
        For Each vm As String In {"WEB01", "SQL01"}
            Dim upTime, created, heartbeat, memoryUsage, memoryAvailable, guestOS, notes As String
            Dim buffer As Integer, processors, load As UShort
            HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(New String() {vm}, msc, upTime, created, heartbeat, memoryUsage, memoryAvailable, guestOS, buffer, processors, load, notes)
            shown.Add(vm & " " & CDbl(load) & " " & Val(memoryUsage))
        Next
        ' SQL01 is off: nothing in use.
        Assert.Equal({"WEB01 12 3072", "SQL01 0 0"}, shown.ToArray())
    End Sub

End Class
