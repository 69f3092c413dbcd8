' Reads and writes the scheduled-task report rows in tblScheduleTaskDetails, fills the schedule
' settings page with default values, and shows the selected performance counters in the summary
' page's list. Each database method branches on ADConnectionManager.BackEndDatabase: with 0 it
' opens ADODB objects through mGloblive and the plain mGlob helpers, and with 1 it uses the mGlob
' "Ex" helpers and a prefixed table name. GetDefaultSchedule depends on
' SetDefaultsForSchedulingInfo filling the ScheduleInfo first, because it copies that object's
' start time into the page. The counter list is built from _DtSelectedCounters, which must already
' hold rows before the parameterless AddCounterToListViewFromDataTable is called.
Imports System.Collections.ObjectModel

Partial Public Class DataCollector
    Inherits System.Windows.Window

    ''' <summary>
    ''' Its IsDirty flag is cleared once UpdateSelectedReportInfo has written a report row.
    ''' </summary>
    Private _objGeneralInfo_SelectLog As GeneralInfo
    Private PgDataCollectorSettingsinsta As PgDataCollectorSettings
    Private pgCollectorSummary As pgCollectorSummary
    ''' <summary>
    ''' Holds the counters read by the parameterless AddCounterToListViewFromDataTable; column 0 or
    ''' 1 gives the host, column 2 the counter name and column 3 the counter variable.
    ''' </summary>
    Private _DtSelectedCounters As DataTable

    ''' <summary>
    ''' Appends the report names stored for one task to the caller's list without clearing it first.
    ''' Any runtime error jumps to ErrorHandler and then to CleanUp, so a failure is not reported,
    ''' and the list keeps whatever rows were added before it happened.
    ''' </summary>
    Public Sub GetSelectedReports(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef lstReports As List(Of String))
        On Error GoTo ErrorHandler
        Dim GObj_Connection As Object = Nothing
        Dim GObj_Recordset As Object = Nothing
        Dim GObj_Connection1 As Object = Nothing
        Dim GObj_Recordset1 As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnRecordsetOpenSuccess As Boolean = False
        Dim strSQL As String
        Dim strFilter As String
        Dim strTableName As String
        Dim strTableresName As String = String.Empty
        ' Only the BackEndDatabase = 1 store puts "MonitorInfo" between the table prefix and the
        ' table name.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
            strTableresName = "MonitorInfo"
        End If
        ' For example, if GetSQLTablesName returns "X_" and BackEndDatabase is 1, this gives
        ' "[X_MonitorInfotblScheduleTaskDetails]"; if BackEndDatabase is 0, it gives
        ' "[X_tblScheduleTaskDetails]".
        strTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strTableresName & "tblScheduleTaskDetails]"
        strFilter = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
            GObj_Connection = CreateObject("ADODB.Connection")
            blnReturn = mGloblive.OpenConnection(GObj_Connection, strDatabaseName)
        Else
            blnReturn = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(GObj_Connection, strDatabaseName)
        End If
        ' If the connection fails to open, no query runs and the list is left as the caller passed
        ' it.
        If blnReturn = True Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                GObj_Recordset = CreateObject("ADODB.Recordset")
                blnRecordsetOpenSuccess = Hyper_V_Suite_Common.mGlob.OpenRecordSet(GObj_Recordset, "SELECT [Report Name] FROM " & strTableName & strFilter, GObj_Connection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRecordsetOpenSuccess = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(GObj_Connection, GObj_Recordset, "SELECT [Report Name] FROM " & strTableName & strFilter)
            End If
            If blnRecordsetOpenSuccess = True Then
                ' Reads forward only, adding each [Report Name] value in the order the recordset
                ' returns it.
                Do While Not GObj_Recordset.EOF()
                    lstReports.Add(GObj_Recordset("Report Name").Value)
                    GObj_Recordset.MoveNext()
                Loop
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_Recordset, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_Recordset)
            End If
        End If

        ' The normal path then falls through into CleanUp, so the close helpers are also reached
        ' when no error occurred.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(GObj_Connection)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(GObj_Connection)
        End If

CleanUp:
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_Recordset, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_Recordset)
        End If

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(GObj_Connection)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(GObj_Connection)
        End If
        Exit Sub

ErrorHandler:
        Resume CleanUp
    End Sub


    ''' <summary>
    ''' Sets default values in the GUI components. Calls a function
    ''' that places basic data in the objSchedule object.
    ''' </summary>
    ''' <param name="objSchedule">A schedule object to be loaded with schedule attributes.</param>
    ''' <returns>Type Boolean indicating success or failure.</returns>
    ''' <remarks></remarks>
    Private Function GetDefaultSchedule(ByRef objSchedule As ScheduleInfo) As Boolean

        ' The Boolean result comes only from SetDefaultsForSchedulingInfo; the control assignments
        ' below run whether that call succeeded or not.
        GetDefaultSchedule = SetDefaultsForSchedulingInfo(objSchedule)

        'Set other default values into the GUI
        PgDataCollectorSettingsinsta.dtpStartTime.Value = objSchedule.m_strStartTime
        PgDataCollectorSettingsinsta.cboMonth.SelectedIndex = 0
        PgDataCollectorSettingsinsta.cboDay.SelectedIndex = 0
        PgDataCollectorSettingsinsta.udDay.SelectedItem = "5"
        PgDataCollectorSettingsinsta.clbMonthsForSchedule.Text = CStr(1)
        PgDataCollectorSettingsinsta.cboPickWeekDay.Text = CStr(1)
        PgDataCollectorSettingsinsta.chkWeekdays.IsChecked = True
        PgDataCollectorSettingsinsta.chkRepeat.IsChecked = True
        PgDataCollectorSettingsinsta.clbRepeat.Text = CStr(1)
        PgDataCollectorSettingsinsta.cboExpiration.SelectedIndex = 0
        PgDataCollectorSettingsinsta.udMinutes.SelectedIndex = 0
        PgDataCollectorSettingsinsta.udStartTimeOut.Text = CStr(10)

    End Function


    ''' <summary>
    ''' Returns True only after the ScheduleInfo fields are set and a
    ''' PelveraTaskScheduler.ScheduleTaskSettings object can be created. It returns False if that
    ''' object cannot be created, and also when objSchedule is Nothing, because the function then
    ''' exits before any result is assigned.
    ''' </summary>
    Private Function SetDefaultsForSchedulingInfo(ByRef objSchedule As ScheduleInfo) As Boolean

        ' Resume Next lets errors in the field assignments pass silently; only the scheduler
        ' creation below is checked.
        On Error Resume Next
        Dim intCount As Short
        Dim intUbound As Short
        Dim varMonths As Object

        'if this schedule object does not exist then exit the function
        If objSchedule Is Nothing Then Exit Function


        With objSchedule
            .m_strRunAs = Environ("USERDOMAIN") & "\" & Environ("USERNAME")
            ' Adds 300 seconds, so a schedule created at 10:00:00 defaults to starting at
            ' 10:05:00.
            .m_strStartTime = DateAdd(DateInterval.Second, 300, Now)
            .m_strStartDate = FormatDateTime(Today, DateFormat.GeneralDate)

            .m_blnEndDate = False
            .m_blnRepeat = False
            .m_varMonthsSel = ""

            .m_lScheduleType = 0
            'Set up months variable for kernel monthly schedule
            varMonths = mGlob.GetMonthNames
            If Not IsNothing(varMonths) Then
                intUbound = UBound(varMonths)
                ' Joins the upper-cased month names with " | " between entries only, so
                ' {"Jan","Feb"} becomes "JAN | FEB"; if GetMonthNames returns Nothing,
                ' m_varMonthsSel stays empty.
                For intCount = 0 To intUbound
                    .m_varMonthsSel = .m_varMonthsSel & UCase(varMonths(intCount))
                    'If current month is not the last month, append the separator
                    If intCount < intUbound Then
                        .m_varMonthsSel = .m_varMonthsSel & " | "
                    End If
                Next intCount
            End If
            .m_strPassword = "."
        End With

        ' Clears errors left over from the With block so that the check below reflects only the
        ' creation of the scheduler object.
        Err.Clear()

        'create schedule object to be used by the scheduling component
        Dim objScheduler As Object = New PelveraTaskScheduler.ScheduleTaskSettings

        If Err.Number <> 0 Then
            MsgBox("Unable to create schedule component.", MsgBoxStyle.Critical, "SELLETO")
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "GetDefaultSchedule")
            Err.Clear()
            SetDefaultsForSchedulingInfo = False
            Exit Function
        End If

        Err.Clear()

        objScheduler = Nothing

        SetDefaultsForSchedulingInfo = True


    End Function

    ''' <summary>
    ''' Rebuilds the list only when _DtSelectedCounters exists and has at least one row; otherwise
    ''' the list already shown is left as it is.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataTable()
        Dim lstview As New ObservableCollection(Of CollectorSummaryItem)()
        If Not IsNothing(_DtSelectedCounters) Then
            If _DtSelectedCounters.Rows.Count > 0 Then
                AddCounterToListViewFromDataTable(_DtSelectedCounters)
            End If
        End If

    End Sub

    Private Sub AddCounterToListViewFromDataTable(ByVal dtTable As DataTable)
        Dim lstCollector As New List(Of CounterClass)
        Try
            ' Detaching the source first means the list stays empty if an exception occurs before
            ' the new list is assigned.
            pgCollectorSummary.lstSelectedCounters.ItemsSource = Nothing

            For Each row As DataRow In dtTable.Rows
                Dim CollectorItem As New CounterClass

                ' When column 1 is empty, the host name falls back to column 0; otherwise column 1
                ' is used. Columns 2 and 3 are read the same way in both cases.
                If String.IsNullOrEmpty(row(1).ToString) Then
                    CollectorItem.HostName = row(0).ToString
                    CollectorItem.CounterName = row(2).ToString
                    CollectorItem.CounterVariable = row(3).ToString
                    lstCollector.Add(CollectorItem)
                Else
                    CollectorItem.HostName = row(1).ToString
                    CollectorItem.CounterName = row(2).ToString
                    CollectorItem.CounterVariable = row(3).ToString
                    lstCollector.Add(CollectorItem)
                End If
            Next

            ' A plain List is assigned, so later changes to lstCollector would not refresh the
            ' view; the method replaces the ItemsSource instead.
            pgCollectorSummary.lstSelectedCounters.ItemsSource = lstCollector

        Catch ex As Exception
            ' Exceptions are only logged, so the caller cannot tell that the list was not filled.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "AddCounterToListViewFromDataTable")
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the row for one task, report and VM: any matching row is deleted, then a new row is
    ''' added through an empty recordset. If BackEndDatabase is neither 0 nor 1, no connection is
    ''' opened and nothing is written.
    ''' </summary>
    Private Sub UpdateSelectedReportInfo(ByVal strTaskName As String, ByVal strReportName As String, ByVal strDomain As String, ByVal strHostName As String, ByVal strVMName As String, ByVal blnIsHostResource As Boolean, ByVal blnIsScanProfile As Boolean)

        Dim GObj_Connection1 As Object = Nothing
        Dim GObj_Recordset1 As Object = Nothing
        Dim blnRecordsetOpenSuccess As Boolean = False
        Dim blnReturn As Boolean = False
        Dim strTableresName As String = String.Empty

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
            GObj_Connection1 = CreateObject("ADODB.Connection")
            blnReturn = mGloblive.OpenConnection(GObj_Connection1, mGlob.GObj_Monitor_DataHandler.DbName("MonitorSchedule"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
            blnReturn = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(GObj_Connection1, mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
            ' The resource-name prefix is used only in the BackEndDatabase = 1 table names,
            ' matching the naming in GetSelectedReports.
            strTableresName = mGlob.GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
        End If

        If blnReturn = True Then
            Try
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                GObj_Recordset1 = CreateObject("ADODB.Recordset")
                ' The condition "1=2" returns no rows, so the recordset only supplies the table's
                ' columns and gives AddNew somewhere to write.
                blnRecordsetOpenSuccess = Hyper_V_Suite_Common.mGlob.OpenRecordSet(GObj_Recordset1, "Select * from tblScheduleTaskDetails where 1=2", GObj_Connection1, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                blnRecordsetOpenSuccess = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(GObj_Connection1, GObj_Recordset1, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & strTableresName & "tblScheduleTaskDetails] where 1=2")
            End If

            If blnRecordsetOpenSuccess = True Then
                Dim lstReports As New List(Of String)
                Dim strEnabled As String = String.Empty

                ' The delete runs on the connection before the insert, so calling this method
                ' twice with the same task, report and VM leaves only one row.
                GObj_Connection1.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & strTableresName & "tblScheduleTaskDetails] where [Report Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strReportName) & "AND [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName) & "AND [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strVMName))

                ' The two branches write the same fields; the host-resource branch differs only in
                ' passing the VM name through ISEmpty and writing "" when that check is true.
                If blnIsHostResource Then
                    GObj_Recordset1.AddNew()
                    GObj_Recordset1("TaskName") = strTaskName
                    GObj_Recordset1("Report Name") = strReportName
                    GObj_Recordset1("Host Name") = strHostName
                    GObj_Recordset1("Domain Name") = strDomain

                    If Hyper_V_Suite_Common.mGlob.ISEmpty(strVMName) Then
                        GObj_Recordset1("VM Name") = ""
                    Else
                        GObj_Recordset1("VM Name") = strVMName
                    End If

                    ' Flags are stored as "Y" or "N" text rather than as Boolean values.
                    GObj_Recordset1("IsHostResource") = IIf(blnIsHostResource, "Y", "N")
                    GObj_Recordset1("IsScanProfile") = IIf(blnIsScanProfile, "Y", "N")
                    GObj_Recordset1.Update()
                Else
                    GObj_Recordset1.AddNew()
                    GObj_Recordset1("TaskName") = strTaskName
                    GObj_Recordset1("Report Name") = strReportName
                    GObj_Recordset1("Host Name") = strHostName
                    GObj_Recordset1("Domain Name") = strDomain
                    GObj_Recordset1("VM Name") = strVMName
                    GObj_Recordset1("IsHostResource") = IIf(blnIsHostResource, "Y", "N")
                    GObj_Recordset1("IsScanProfile") = IIf(blnIsScanProfile, "Y", "N")
                    GObj_Recordset1.Update()
                End If

                ' Marks the log selection as saved only after the new row's Update call has
                ' returned.
                _objGeneralInfo_SelectLog.IsDirty = False

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_Recordset1, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_Recordset1)
                End If

            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(GObj_Connection1)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(GObj_Connection1)

            End If

            Finally
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_Recordset1, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_Recordset1)
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(GObj_Connection1)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(GObj_Connection1)
                End If
            End Try

        End If

    End Sub

End Class
