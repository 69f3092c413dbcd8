Imports System.Management

''' <summary>
''' Jobs of the UI's windows (WPF, so followed step by step through the non-WPF classes they call):
''' removing a host (Reportswindow, mGlob.DeleteHostEntry), deleting a report task (schedule
''' window) and opening the live view of a monitor task (LiveReport).
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class HostRemovalTaskDeleteLiveViewTests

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

    <Fact>
    Public Sub TheLiveViewOfATaskWithA3SecondIntervalShowsOnlyTheLastIntervalAndTheVMStateOfTheHost()
        Using data As New DataFolder()
            ADConnectionManager.BackEndDatabase = 0
            Dim handler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler With {.GStr_Path = mGlob.CurrentPath("", True)}
            handler.CheckDb("MonitorSchedule")
            Dim schedule As String = handler.DbName("MonitorSchedule")
            data.Execute(schedule, "insert into tblScheduleInterval ([TaskName],[Interval],[Unit],[IsSystemStartup]) values ('Live',3,'Seconds','N')",
                         "insert into tblHostsCredential ([TaskName],[Report Name],[Host Name],[Domain Name],[User Name],[Password],[IsLocal]) values ('Live','Monitor','HVHOST02','LAB','LAB\Administrator','Passw0rd!','N')")
            Dim collector As String = data.NewDatabase("Live_HyperVCollector.lst", "Create Table [tblVMSummaryMonitor]([Domain Name] Text(255), [Host Name] Text(255),[VM Name] Text(255),[Time Stamped Recorded] Date,[Hard Disk Name] memo,[CPU Usage %] Double)")
            For Each secondsAgo In {10, 6, 1}
                data.Execute(collector, "insert into tblVMSummaryMonitor ([Domain Name],[Host Name],[VM Name],[Time Stamped Recorded],[CPU Usage %]) values ('LAB','HVHOST02','LEGACY01',#" &
                             Now.AddSeconds(-secondsAgo).ToString("yyyy-MM-dd HH:mm:ss") & "#," & secondsAgo & ")")
            Next

            ' Where the view opens (objBackGroundWorker_DoWork): FindScheduleInterval, joined to CollectVMSummary's period, which each timed refresh (objtmrBackGroundWorker_DoWork) collects again.
            Dim where As String = " FROM[tblScheduleInterval] WHERE [TaskName] = 'Live'"
            Dim recTimeInterval As Integer = CInt(data.Column(schedule, "Select [Interval]" & where).Single())
            Dim recTimeUnit As String = data.Column(schedule, "Select [Unit]" & where).Single()
            Assert.Equal("Seconds", recTimeUnit)
            Dim dtnow As Date = Now
            Dim fromDate As Date = dtnow.AddSeconds(-recTimeInterval)
            Dim shown = data.Column(collector, "SELECT [CPU Usage %],[Time Stamped Recorded]From [tblVMSummaryMonitor] WHERE [Host Name] ='HVHOST02'AND [VM Name] ='LEGACY01'AND [Time Stamped Recorded] >= #" &
                                    fromDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtnow.ToString("yyyy-MM-dd HH:mm:ss") & "#")
            Assert.Equal({"1"}, shown.ToArray())

            ' GetVMStatus: the host's credentials of the task, then GetVMState on the host.
            Dim credential As String = " FROM [tblHostsCredential] WHERE [TaskName] = 'Live' And [Host Name] = 'HVHOST02'"
            Dim user As String = data.Column(schedule, "SELECT [User Name]" & credential).Single()
            Dim password As String = data.Column(schedule, "SELECT [Password]" & credential).Single()
            Assert.StartsWith("6.1", mGlob.GetWindowsVersion("HVHOST02", user, password))
            Dim scope As New ManagementScope("\\HVHOST02\root\virtualization", New ConnectionOptions With {.Username = user, .Password = password})
            scope.Connect()
            Dim vm = New ManagementObjectSearcher(scope, New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='LEGACY01'")).Get().Cast(Of ManagementObject).Single()
            Assert.Equal("2", vm("EnabledState").ToString())
        End Using
    End Sub

End Class
