Imports ARKWECommon

Namespace ReportSelection
    ''' <summary>
    ''' The Power Export scheduled tasks: every task saved in the schedule database
    ''' (tblScheduleMain) with its schedule as the Task Scheduler holds it. A task is edited in
    ''' PowerExportForm, deleted (scheduler entry and saved reports) or run at once.
    ''' </summary>
    Friend Class frmSchedule
        Inherits System.Windows.Forms.Form

        Private Const strModule As String = "ARKWE-Main-frmSchedule"
        Friend WithEvents lvwTasks As System.Windows.Forms.ListView
        Friend WithEvents cmdEdit As System.Windows.Forms.Button
        Friend WithEvents cmdDelete As System.Windows.Forms.Button
        Friend WithEvents cmdRunNow As System.Windows.Forms.Button
        Friend WithEvents cmdClose As System.Windows.Forms.Button

        Public Sub New()
            lvwTasks = New System.Windows.Forms.ListView With {.View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False, .Location = New Point(8, 8), .Size = New Size(560, 260), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
            lvwTasks.Columns.Add("Task Name", 180)
            lvwTasks.Columns.Add("Schedule", 370)
            cmdEdit = New System.Windows.Forms.Button With {.Text = "&Edit", .Location = New Point(170, 278)}
            cmdDelete = New System.Windows.Forms.Button With {.Text = "&Delete", .Location = New Point(250, 278)}
            cmdRunNow = New System.Windows.Forms.Button With {.Text = "&Run Now", .Location = New Point(330, 278)}
            cmdClose = New System.Windows.Forms.Button With {.Text = "&Close", .Location = New Point(493, 278), .DialogResult = DialogResult.Cancel}
            For Each c As Control In New Control() {cmdEdit, cmdDelete, cmdRunNow, cmdClose}
                c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            Next
            Controls.AddRange(New Control() {lvwTasks, cmdEdit, cmdDelete, cmdRunNow, cmdClose})
            CancelButton = cmdClose
            ClientSize = New Size(576, 312)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Name = "frmSchedule"
            Text = "Scheduled Tasks"
        End Sub

        Private Function ScheduleDbName() As String
            If ADConnectionManager.BackEndDatabase = 0 Then Return MainModule.GObj_DataHandler.DbName("Schedule")
            Return MainModule.GObj_DataHandler.SingleSQLDbName("Schedule")
        End Function

        Private Function ScheduleTable(ByVal strTable As String) As String
            If ADConnectionManager.BackEndDatabase = 0 Then Return "[" & strTable & "]"
            Return "[" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName("Schedule") & strTable & "]"
        End Function

        Private Function OpenScheduleDb(ByRef objConnection As Object) As Boolean
            If ADConnectionManager.BackEndDatabase = 0 Then
                objConnection = CreateObject("ADODB.Connection")
                Return mGlob.OpenConnection(objConnection, ScheduleDbName())
            End If
            Return mGlob.OpenDBConnectionEx(objConnection, ScheduleDbName())
        End Function

        ''' <summary>The task names saved in the schedule database, in name order.</summary>
        Public Function GetTaskNames() As List(Of String)
            Dim lstTasks As New List(Of String)
            Dim objConnection As Object = Nothing, rsTasks As Object = Nothing
            Try
                If OpenScheduleDb(objConnection) Then
                    rsTasks = objConnection.Execute("Select distinct [TaskName] from " & ScheduleTable("tblScheduleMain") & " order by [TaskName]")
                    Do While Not rsTasks.EOF
                        If Not IsDBNull(rsTasks.Fields("TaskName").Value) Then lstTasks.Add(CStr(rsTasks.Fields("TaskName").Value))
                        rsTasks.MoveNext()
                    Loop
                    rsTasks.Close()
                    objConnection.Close()
                End If
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, ex.Message, strModule, "GetTaskNames")
            End Try
            Return lstTasks
        End Function

        Private Sub LoadTasks()
            Dim objScheduler As New PelveraTaskScheduler.ScheduleTaskSettings
            lvwTasks.Items.Clear()
            For Each strTask As String In GetTaskNames()
                Dim strSchedule As String = "(not scheduled)"
                Try
                    If objScheduler.IsTaskExists(strTask) Then
                        Dim objTask As PelveraTaskScheduler.ScheduleTaskSettings = objScheduler.LoadScheduleSettings(strTask)
                        If objTask.Triggers.Count > 0 Then strSchedule = objTask.Triggers(0).TriggerDescription
                    End If
                Catch ex As Exception
                    mGlob.WriteToLog(Err.Number, ex.Message, strModule, "LoadTasks")
                End Try
                lvwTasks.Items.Add(strTask).SubItems.Add(strSchedule)
            Next
            UpdateButtons()
        End Sub

        Private Sub UpdateButtons()
            Dim blnSelected As Boolean = lvwTasks.SelectedItems.Count > 0
            cmdEdit.Enabled = blnSelected : cmdDelete.Enabled = blnSelected : cmdRunNow.Enabled = blnSelected
        End Sub

        ''' <summary>
        ''' The settings PowerExportForm edits a saved task with: the category and list needs of
        ''' its reports, built-in unless no report has a built-in category.
        ''' </summary>
        Public Function GetTaskSettingsForEdit(ByVal strTaskName As String) As ExportTaskSettings
            Dim objSettings As New ExportTaskSettings
            Dim vCategory As Object = PowerExportForm.ReportCategory.BuiltinReportCategory_Unknown
            Dim vUsersList As Object = False, vSharesList As Object = False
            DomainTreeBuilder.GetScheduledReportUserAndShareListSelectionProperties(strTaskName, ScheduleDbName(), MainModule.GObj_DataHandler.GetTableResName("Schedule"), vCategory, vUsersList, vSharesList)
            objSettings.Mode = "Edit"
            objSettings.TaskName = strTaskName
            objSettings.ScheduledReportCategory = CType(vCategory, PowerExportForm.ReportCategory)
            objSettings.TaskType = If(objSettings.ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_Unknown, DomainTreeBuilder.TaskType.TaskTypeStandard, DomainTreeBuilder.TaskType.TaskTypeBuiltin)
            objSettings.HasReportRequiringUsersListSelection = CBool(vUsersList)
            objSettings.HasReportRequiringSharesListSelection = CBool(vSharesList)
            Return objSettings
        End Function

        ''' <summary>Removes the task from the Task Scheduler, and it and its reports from the schedule database.</summary>
        Public Function DeleteTask(ByVal strTaskName As String) As Boolean
            Dim objConnection As Object = Nothing
            Try
                Dim objScheduler As New PelveraTaskScheduler.ScheduleTaskSettings
                If objScheduler.IsTaskExists(strTaskName) Then objScheduler.DeleteTask(strTaskName)
                If OpenScheduleDb(objConnection) Then
                    For Each strTable As String In New String() {"tblScheduledReports", "tblScheduleMain"}
                        Dim cmdDeleteRows As Object = CreateObject("ADODB.Command")
                        cmdDeleteRows.ActiveConnection = objConnection
                        cmdDeleteRows.CommandText = "Delete from " & ScheduleTable(strTable) & " where [TaskName] = ?"
                        cmdDeleteRows.Parameters.Append(cmdDeleteRows.CreateParameter("TaskName", 202, 1, 255, strTaskName))
                        cmdDeleteRows.Execute()
                    Next
                    objConnection.Close()
                End If
                Return True
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, ex.Message, strModule, "DeleteTask")
                MsgBox("The task could not be deleted." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "ARKWE")
                Return False
            End Try
        End Function

        Private Sub frmSchedule_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            LoadTasks()
        End Sub

        Private Sub lvwTasks_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvwTasks.SelectedIndexChanged
            UpdateButtons()
        End Sub

        Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click, lvwTasks.DoubleClick
            If lvwTasks.SelectedItems.Count = 0 Then Exit Sub
            Dim objSettings As ExportTaskSettings = GetTaskSettingsForEdit(lvwTasks.SelectedItems(0).Text)
            DomainTreeBuilder.MoveDataForTaskEx("Temp", objSettings)
            My.Forms.PowerExportForm.gTaskSettings = objSettings
            My.Forms.PowerExportForm.ShowDialog()
            My.Forms.PowerExportForm = Nothing
            LoadTasks()
        End Sub

        Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
            If lvwTasks.SelectedItems.Count = 0 Then Exit Sub
            Dim strTask As String = lvwTasks.SelectedItems(0).Text
            If MsgBox("Delete the task '" & strTask & "'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "ARKWE") = MsgBoxResult.Yes Then
                DeleteTask(strTask)
                LoadTasks()
            End If
        End Sub

        Private Sub cmdRunNow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRunNow.Click
            If lvwTasks.SelectedItems.Count = 0 Then Exit Sub
            Try
                Dim objService As Object = CreateObject("Schedule.Service")
                objService.Connect()
                objService.GetFolder("\").GetTask(lvwTasks.SelectedItems(0).Text).Run(Nothing)
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, ex.Message, strModule, "cmdRunNow_Click")
                MsgBox("The task could not be started." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "ARKWE")
            End Try
        End Sub

        Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
            Close()
        End Sub
    End Class
End Namespace
