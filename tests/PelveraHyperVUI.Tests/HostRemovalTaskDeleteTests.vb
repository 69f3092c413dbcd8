''' <summary>
''' Jobs of the UI's windows (WPF, so followed step by step through the non-WPF classes they call):
''' removing a host (Reportswindow, mGlob.DeleteHostEntry) and deleting a report task (schedule
''' window).
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class HostRemovalTaskDeleteTests

    <Fact>
    Public Sub ARemovedHostIsNotListedAgainWhenTheNextStartReadsConnectionDetails()
        Using data As New DataFolder()
            Dim file As String = Path.Combine(mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml")
            Directory.CreateDirectory(mGlob.CurrentPath("Settings", True))
            ADConnectionManager.ConnectionTable = New DataTable("Profile Details")
            For Each host In {"HVHOST01", "HVHOST02"}
                ADConnectionManager.SaveInConnectionTableForEnumDomains(host, "", 0, False, "LAB\Administrator", True, "Connected", "", False, True)
            Next
            ADConnectionManager.ConnectionTable.WriteXml(file)
            ' DeleteHostEntry("HVHOST02"): the in-memory row, tblHosts, then WriteExistingConnection.
            For Each row As DataRow In ADConnectionManager.ConnectionTable.Select("[Domain Name]='HVHOST02'")
                ADConnectionManager.ConnectionTable.Rows.Remove(row)
            Next
            ADConnectionManager.DeleteHostEntryInDB("HVHOST02")
            ADConnectionManager.ConnectionTable.WriteXml(file)

            ARKWECommon.mGlob.ReadExistingConnection(file)

            Assert.Equal({"HVHOST01"}, ADConnectionManager.ConnectionTable.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Domain Name"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ADeletedReportTaskLeavesNoRowInSchedulesXml()
        Using data As New DataFolder()
            Dim file As String = mGlob.CurrentPath("Schedules.XML", True)
            mGlob.CheckandCreateTaskSettings(file, "Nightly", "MDB", False, 0)
            mGlob.CheckandCreateTaskSettings(file, "Weekly", "MDB", False, 0)

            ' btnDelete_Click / cmdDelete_Click, with the task being deleted.
            mGlob.RemoveFromTaskXML(file, "Nightly")

            Dim schedules As New DataSet
            schedules.ReadXml(file)
            Assert.Equal({"Weekly"}, schedules.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TaskName"))).ToArray())
        End Using
    End Sub

End Class
