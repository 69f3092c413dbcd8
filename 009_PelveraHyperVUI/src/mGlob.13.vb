' Shared helpers for the Hyper-V UI. They fill a WPF ListView from an OLE DB query, check whether
' tables exist in a Jet database or SQL Server catalog, and check whether task names are already
' in use with the scheduler. They also validate a day of the month against a pipe-separated month
' list and return month and weekday name arrays. Most helpers bind late to COM objects (ADOX,
' ADODB, Task Scheduler, the suite's job scheduler). Each one opens and releases its own objects,
' so they share no state and need no call order.
Imports System.Management
Imports System.Management.Automation
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.DialogResult
Imports Microsoft.Reporting.WinForms
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Hyper_V_Suite_Common.CommonUtilities
Imports Hyper_V_Suite_Common
Imports System.Timers
Imports Pelvera.Hyper_V.SharedData
Imports System.Xml.XPath
Imports System.Windows.Forms
Imports System.DirectoryServices
Imports System.Xml.Serialization
Imports System.Windows.Controls

Partial Public Module mGlob

    Public Sub FillDGridEx(ByRef lstReport As System.Windows.Controls.ListView, ByRef objGrd As GridView, ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, _
       Optional ByRef blnClearGrid As Boolean = True, Optional ByVal frmVmSetting As Boolean = False)
        ' Every error jumps to L0, which logs it and resumes at the statement after the failing
        ' one, so a failed query still reaches the cleanup code below.
        On Error GoTo L0

        Dim objCn As System.Data.OleDb.OleDbConnection = Nothing
        Dim objCmd As OleDbDataAdapter = Nothing
        Dim strData As String = String.Empty
        Dim objDs As DataSet = Nothing
        Dim obj As Object = Nothing
        Dim objTimer As Object = New Object
        Dim objWs As String() = Nothing

        ' The query only runs if the connection opens; otherwise the grid is left untouched.
        If OpenOLEDBConnection(objCn, AStr_DbFullPath) Then 'Open the Connection Object
            objCmd = New OleDbDataAdapter(AStr_Query, objCn) 'Generate the Select Query
            objDs = New DataSet
            objCmd.Fill(objDs, "ResultTable") 'Fill the Dataset

            ' With blnClearGrid False the existing columns stay, and the new columns are appended
            ' after them.
            If blnClearGrid = True Then 'Clear the Grid 
                lstReport.ItemsSource = Nothing
                objGrd.Columns.Clear()
            End If

            ' An empty result adds no columns and sets no ItemsSource, so a cleared grid stays
            ' blank.
            If objDs.Tables("ResultTable").Rows.Count > 0 Then
                Dim gridCol As GridViewColumn
                For Each objCol As DataColumn In objDs.Tables("ResultTable").Columns
                    gridCol = New GridViewColumn
                    gridCol.Header = objCol.Caption
                    ' The binding path indexes each DataRowView by name; Caption defaults to
                    ' ColumnName in ADO.NET, so "[Name]" reads the Name column of each row.
                    gridCol.DisplayMemberBinding = New System.Windows.Data.Binding("[" & objCol.Caption & "]")
                    If frmVmSetting = True Then
                        gridCol.Width = 100
                    End If
                    objGrd.Columns.Add(gridCol)
                Next
                lstReport.ItemsSource = objDs.Tables("ResultTable").DefaultView
            End If

            objCmd = Nothing
            CloseOLEDBConnection(objCn)
            LockWindowUpdate(0)
        End If

        ' This runs even after the close above; CloseOLEDBConnection swallows the exception from
        ' the Nothing reference that the first close left behind.
        CloseOLEDBConnection(objCn)

        If objCmd IsNot Nothing Then
            objCmd.Dispose()
            objCmd = Nothing
        End If

        If objDs IsNot Nothing Then
            objDs.Dispose()
            objDs = Nothing
        End If

        If objWs IsNot Nothing Then
            objWs = Nothing
        End If

        Exit Sub
L0:
        ' Err.Number is always non-zero here, so both branches below resume; error 3265 is logged
        ' once and any other error twice.
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGolb", "FillDGrid")
        LockWindowUpdate(System.IntPtr.Zero)

        If Err.Number <> 0 Then
            If Err.Number = 3265 Then
                Resume Next
            End If
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "FillGrid")
            Resume Next
        End If

        LockWindowUpdate(0)

        CloseOLEDBConnection(objCn)
    End Sub

    '*** This function Close the OleDbConnection Object.
    Public Sub CloseOLEDBConnection(ByRef dbConnection As System.Data.OleDb.OleDbConnection)
        Try
            ' The connection is ByRef and is set to Nothing, so the caller's variable is cleared.
            ' A closed connection skips this block but is still disposed by the next one. A
            ' Nothing argument throws, and the Catch below swallows it.
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

            If dbConnection IsNot Nothing Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    'Set Selected ListBox Item
    Public Sub SetSelected(ByRef ListBox As Object, ByRef blnSelect As Boolean)
        ' ListBox is late bound, so any object with Items and SetItemChecked (such as a
        ' CheckedListBox) works; each item is checked or unchecked.
        Dim i As Int16
        For i = 0 To ListBox.Items.Count - 1
            ListBox.SetItemChecked(i, blnSelect)
        Next
    End Sub

    Public Function TableExists(strDBName As String, ByRef AStr_Table As String) As Boolean
        Dim objCatalog As Object
        Dim objTable As Object
        Dim blnTableExists As Boolean
        Dim objCn As Object

        objCn = Nothing
        blnTableExists = False

        ' A zero-length path returns False without opening anything.
        If Len(strDBName) Then

            objCatalog = CreateObject("ADOX.Catalog")
            objTable = CreateObject("ADOX.Table")
            objCn = CreateObject("ADODB.Connection")
            ' The file is opened through the Jet 4.0 provider, so the path must point to a
            ' Jet/Access database.
            objCn.Open("Provider=Microsoft.Jet.OLEDB.4.0" & ";Data Source=" & strDBName)
            objCatalog.ActiveConnection = objCn

            For Each objTable In objCatalog.Tables
                ' Only Type "TABLE" entries count, so views and system tables are skipped. The
                ' name comparison is an ordinary string equality, and the loop keeps going after a
                ' match.
                If objTable.Type = "TABLE" Then
                    If objTable.Name = AStr_Table Then blnTableExists = True
                End If
            Next

            objCatalog = Nothing
            objTable = Nothing

            CloseConnection(objCn)

            objCn = Nothing
        End If

        TableExists = blnTableExists
    End Function

    Public Function TableExistsScheduleSQL(ByVal Lobj_Cn As Object, ByRef AStr_Table As String) As Boolean
        Dim obj As Object = Nothing
        Dim strSQL As String
        Dim blntableexist As Boolean = False
        obj = CreateObject("ADODB.Recordset")
        ' sys.objects lists every object kind, so a view or procedure with this name also returns
        ' True.
        strSQL = "Select count(*) as FldCount from sys.objects where name = " & Quotes(AStr_Table)
        obj = Lobj_Cn.Execute(strSQL)

        ' A closed recordset (state 0) leaves the result False.
        If obj.state Then
            If obj("FldCount").Value = 0 Then
                blntableexist = False
            ElseIf obj("FldCount").Value > 0 Then
                blntableexist = True
            End If
        End If

        CloseRecordsetEx(obj)

        Return blntableexist
    End Function

    'IsTaskExist
    Public Function IsTaskExist(strTaskName As String) As Boolean

        Dim objService As Object
        Dim objFolder As Object
        Dim objJob As Object

        Try
            objService = Nothing
            ' This uses the Task Scheduler COM service on the local machine and only looks in the
            ' root folder. GetTask throws when the task is missing, and the Catch turns that into
            ' False.
            objService = CreateObject("Schedule.Service")
            objService.Connect()
            objFolder = objService.GetFolder("\")
            objJob = objFolder.GetTask("\" & strTaskName)

            IsTaskExist = True

        Catch ex As Exception
            IsTaskExist = False
        End Try
    End Function

    Public Function IsTaskNameValid(ByRef strTaskName As Object, Optional ByVal strMode As String = "Create") As Boolean
        ' Resume Next means any failure while loading settings just skips the duplicate check, and
        ' the name is then treated as valid.
        On Error Resume Next

        Dim strScheduleTasks As Object
        Dim strSchedule As Object
        Dim strTaskNames As Object

        IsTaskNameValid = True
        'If Task name is Empty then return False
        If Len(strTaskName) = 0 Then
            IsTaskNameValid = False
            MsgBox("Enter a name for the Task.", MsgBoxStyle.Exclamation, "SELLETO")
            Exit Function
        End If

        'In Edit Mode don't check whether taskname is already exist or not.
        If strMode <> "Edit" Then
            'If this task is a previously created task with same name, prompt the user
            Dim objSettings As New PelveraTaskScheduler.ScheduleTaskSettings

            If Err.Number Then
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "IsTaskNameValid")
                Err.Clear()
            End If

            Err.Clear()
            objSettings = objSettings.LoadScheduleSettings(strTaskName)
            If Err.Number = 0 Then
                If objSettings.IsTaskExists(strTaskName) Then
                    IsTaskNameValid = False
                    MsgBox("The Task Name that you have specified already exists.", MsgBoxStyle.Exclamation)
                    Exit Function
                End If
            End If

        End If

        strScheduleTasks = Nothing
        strSchedule = Nothing
    End Function

    Public Function CheckTaskName(ByRef strtaskname As Object) As Boolean
        Dim objTasks As Object = Nothing
        Dim objArrayTasks() As Object = Nothing
        Dim Ite As Object
        CheckTaskName = False
        Dim objTask As Object = New Object
        Dim jobName As String = String.Empty
        Try
            ' True is set before the lookup, so any exception inside the Try leaves the result
            ' True, meaning the name counts as available.
            CheckTaskName = True
            objTasks = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
            objTasks.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
            objArrayTasks = objTasks.GetTasks(objTask)
            jobName = strtaskname.ToString()
            For Each Ite In objArrayTasks
                Dim strJobName = String.Empty
                strJobName = CType(Ite, String)
                ' ".job" is removed wherever it appears before trimming and lowercasing. For
                ' example, " Backup.job" becomes "backup" and matches a requested name "BACKUP".
                strJobName = Trim(strJobName.Replace(".job", ""))
                strJobName = strJobName.ToLower()
                jobName = jobName.ToLower()
                Dim comres As Integer = 0
                comres = [String].Compare(jobName, strJobName, True)
                If comres = 0 Then
                    CheckTaskName = False
                    Exit For
                End If
            Next
        Catch ex As Exception

        Finally
            objTasks = Nothing
        End Try
    End Function

    'ValidDayofMonth
    Public Function ValidDayofMonth(ByRef strMonthsSel As String, ByRef strDayofMonth As Int16) As Boolean
        Dim intIndex As Int16
        Dim arrMonths() As String

        ValidDayofMonth = False

        ' An empty or all-blank month list returns False without a message.
        If Len(Trim(strMonthsSel)) Then
            ValidDayofMonth = True
            arrMonths = Split(strMonthsSel, "|")

            For intIndex = 0 To UBound(arrMonths)
                ' A date string such as day 31 with "February" and the current year fails IsDate,
                ' so that month is skipped. A 29 February passes only in a leap year. Parsing
                ' follows IsDate's culture-dependent rules.
                If IsDate(strDayofMonth & "/" & Trim(arrMonths(intIndex)) & "/" & Year(Now)) Then Exit For 'Exit at first "Complete" date.
            Next

            ' The loop only runs past the last index when no month accepted the day. For example,
            ' 31 with "February|April" fails both and shows the message, while "February|March"
            ' exits at March and returns True.
            If intIndex > UBound(arrMonths) Then 'Condition to Check whether the day of the month occurs in any of the months selected.
                ValidDayofMonth = False
                MsgBox("The day of the month specified does not occur in any of the months specified.", MsgBoxStyle.Exclamation, "SELLETO")
            End If
        End If
    End Function

    Public Function IsTaskExists(ByRef strTaskName As String) As Boolean
        On Error Resume Next

        IsTaskExists = False

        ' An empty name returns False without creating the settings object.
        If Len(strTaskName) = 0 Then
            Exit Function
        End If

        Err.Clear()
        Dim objSettings As New PelveraTaskScheduler.ScheduleTaskSettings
        ' If this call throws, the assignment is skipped and the result stays False; the error is
        ' logged below.
        IsTaskExists = objSettings.IsTaskExists(strTaskName)
        If Err.Number Then
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "IsTaskExists")
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' The function has no declared type, so it returns the cloned String array as Object, with
    ''' January at index 0.
    ''' </summary>
    Public Function GetMonthNames()
        Dim arrMonths(11) As String
        arrMonths(0) = "January"
        arrMonths(1) = "February"
        arrMonths(2) = "March"
        arrMonths(3) = "April"
        arrMonths(4) = "May"
        arrMonths(5) = "June"
        arrMonths(6) = "July"
        arrMonths(7) = "August"
        arrMonths(8) = "September"
        arrMonths(9) = "October"
        arrMonths(10) = "November"
        arrMonths(11) = "December"

        GetMonthNames = arrMonths.Clone()
    End Function

    ''' <summary>
    ''' Index 0 is Monday, unlike .NET DayOfWeek, where Sunday is 0.
    ''' </summary>
    Public Function GetWeekDayNames()
        Dim arrWeekDays(6) As String
        arrWeekDays(0) = "Monday"
        arrWeekDays(1) = "Tuesday"
        arrWeekDays(2) = "Wednesday"
        arrWeekDays(3) = "Thursday"
        arrWeekDays(4) = "Friday"
        arrWeekDays(5) = "Saturday"
        arrWeekDays(6) = "Sunday"
        GetWeekDayNames = arrWeekDays.Clone()
    End Function

End Module
