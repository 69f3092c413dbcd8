Partial Public Class PerformanceWindow

    ''' <summary>
    ''' The hosts and VMs the data collector tasks monitor, each once, into the host and VM lists
    ''' (from the tasks' rows in ScheduleMonitor.lst, or the MonitorSchedule database).
    ''' </summary>
    Private Sub LoadTaskHostsAndVMs(ByVal lstTasks As List(Of String))
        Dim strDatabase As String = CStr(IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")))
        Try
            cboHost.Items.Clear()
            cboVM.Items.Clear()
            For Each strTask As String In lstTasks
                Dim dictHosts As New Dictionary(Of String, String)
                Dim dictVMs As New Dictionary(Of String, String)
                Dim strHostResource As String = ""
                mGloblive.GetSelectedHosts(strDatabase, strTask, dictHosts, dictVMs, strHostResource)
                For Each strHost As String In dictHosts.Keys
                    If Not cboHost.Items.Cast(Of SettingHost)().Any(Function(h) String.Equals(h.HostName, strHost, StringComparison.InvariantCultureIgnoreCase)) Then
                        cboHost.Items.Add(New SettingHost With {.HostName = strHost})
                    End If
                Next
                For Each strVM As String In dictVMs.Keys
                    If Not cboVM.Items.Contains(strVM) Then cboVM.Items.Add(strVM)
                Next
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadTaskHostsAndVMs")
        End Try
    End Sub

End Class
