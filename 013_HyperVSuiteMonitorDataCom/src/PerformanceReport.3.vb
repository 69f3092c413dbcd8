' Builds a per-half-hour summary table of performance counter averages for a set of hosts or
' virtual machines, then hands the result to a half-hour-of-day aggregation step. A single routine
' snaps the class-level reporting window to half-hour boundaries and creates the destination table
' with one numeric column per counter. For each host or VM it finds the distinct counter instances
' recorded in the window. It then walks the window slot by slot, asking the source table for the
' average of every counter in each slot and storing each non-null average. The routine also builds
' a shared list of slot labels and records each newly seen instance in the class-level
' CounterInstance list, and both are passed to AggregateByHalfanHourofDay once every host has been
' processed.
Imports OleDb
Imports System.Management
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Performance and Resource Optimization"

#Region "Variable Declaration "
#End Region

    ''' <summary>
    ''' Reads from the report's source table and writes into tblPerformanceHalfanHour in
    ''' PerformanceDB. IsFromVM switches between host and VM layouts, both in the table columns and
    ''' in the filter values. Any exception is written to the log and not rethrown, so the caller
    ''' cannot tell a failed run from an empty one.
    ''' </summary>
    Private Sub CollectHalfanHourofDay(ByVal MainTableName As String, ByVal strReport As String, ByVal IsFromVM As Boolean, ByVal DHostlst As List(Of PerformanceCollection))
        Dim strSourceTableName As String = ""
        Dim OLEObj As Object = Nothing
        Dim B2Ods As Object = Nothing
        Dim blnReportDbExists As Boolean = False
        Dim blnReportTableExists As Boolean = False
        Dim strSql As String = String.Empty
        Dim dt As New DataTable
        Dim intRecCount As Integer = 0
        Dim TmpQueryStr As String = ""
        Dim StartTimeEndTime As String = ""
        Dim strEndTimeText As String = ""
        Dim StrCtrList As String = ""
        Dim strTableName As String = ""
        Dim DHourlst As New List(Of String)
        Dim i As Integer = 0
        Dim blnAddNewRec As Boolean = False
        Dim strVMName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strTaskName As String = String.Empty
        Dim InstanceNamelst As List(Of String) = Nothing
        Dim InstanceHLst As New List(Of String)
        Try


            ' Start is moved back to the top of its hour. End is moved forward to the next half
            ' past: 14:10 gets +20 giving 14:30, and 14:45 gets +45 giving 15:30. Seconds are left
            ' unchanged in both values.
            Dim intMinVal As Integer = dtStartDate.Minute
            ' dtStartDate and dtEndDate are class fields, so this rounding changes them for every
            ' later use in the class, not only for this method.
            dtStartDate = dtStartDate.AddMinutes(-intMinVal)
            intMinVal = dtEndDate.Minute
            ' Two more edge cases: an end minute of 30 gives (90-30) Mod 60 = 0, so the end stays
            ' put, while a minute of 0 gives 90 Mod 60 = 30, so 14:00 becomes 14:30.
            intMinVal = (90 - intMinVal) Mod 60
            dtEndDate = dtEndDate.AddMinutes(intMinVal)
            ' Worked example: start 09:17 becomes 09:00 and end 14:10 becomes 14:30. DateDiff
            ' counts hour boundaries crossed, which gives 5, so there are 11 half-hour slots
            ' running from 09:00 to 14:30.
            intRecCount = DateDiff(DateInterval.Hour, dtStartDate, dtEndDate)
            Dim dtTempStartTime As Date = dtStartDate
            ' Two slots per hour counted by DateDiff plus one extra. For example, start 09:00 and
            ' end 15:30 give DateDiff 6 and therefore 13 slots, with the last slot running
            ' 15:00-15:30. This count also sets the progress bar maximum.
            Dim intMaxPrgCount As Integer = (intRecCount * 2) + 1
            For Each strCounter As String In Counters.Keys
                If strCounter.Contains("\") Or strCounter.Contains(".") Or strCounter.Contains("/") Then
                    strCounter = strCounter.Replace("\", " ")
                    strCounter = strCounter.Replace(".", " ")
                    strCounter = strCounter.Replace("/", " ")
                End If
                ' BackEndDatabase 0 uses the Access type name Double and 1 uses the SQL Server
                ' type Float. Each column definition ends with a comma, which the fixed columns
                ' appended below complete.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strSql = strSql & "[" & strCounter & "] " & "Double" & ","
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strSql = strSql & "[" & strCounter & "] " & "Float" & ","
                End If
            Next strCounter

            ' The table is created once, before any host is processed, and its column set depends
            ' on IsFromVM: the VM layout adds a [VM Name] column. Every value is later stored
            ' under a [HalfanHour] text label rather than a timestamp.
            If ADConnectionManager.BackEndDatabase = 0 Then


                strTableName = "tblPerformanceHalfanHour"
                If IsFromVM Then
                    strSql = strSql & "[Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[HalfanHour] Text(255)"
                Else
                    strSql = strSql & "[Host Name] Text(255),[Instance Name] Text(255),[HalfanHour] Text(255)"
                End If
                CreateTableForMDB(PerformanceDB, strTableName, strSql)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strTableName = ADConnectionManager.GetSQLTablesName() & "tblPerformanceHalfanHour"
                If IsFromVM Then
                    strSql = strSql & "[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[HalfanHour] nvarchar(255)"
                Else
                    strSql = strSql & "[Host Name] nvarchar(255),[Instance Name] nvarchar(255),[HalfanHour] nvarchar(255)"
                End If
                ' For SQL Server, the table name gets the prefix returned by GetSQLTablesName.
                CreateTableForSQL(PerformanceDB, strTableName, strSql)
            End If


            ' Each entry in DHostlst is one host or VM, and each runs through the full slot walk
            ' independently.
            For Each objDHostLst As PerformanceCollection In DHostlst

                ' Cancellation stops the host loop, but execution still falls through to the
                ' aggregation call, so whatever was stored before the cancel is still aggregated.
                If mblnReportCollectionCanceled = True Then

                    Exit For
                End If
                ' The slot cursor goes back to the rounded start for every host, so each host
                ' covers the same set of slots.
                dtTempStartTime = dtStartDate

                ' Counts completed slots for the current host and drives the progress bar.
                Dim RecInsertedCnt As Integer = 0
                If IsFromVM = True Then
                    strVMName = objDHostLst.VMName
                    strHostName = objDHostLst.HostName
                    strTaskName = objDHostLst.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Selected VM " + mGlob.Quotes(strVMName) + Space(1) + "in" + Space(1) + mGlob.Quotes(strHostName) + "...")
                Else
                    strHostName = objDHostLst.HostName
                    strTaskName = objDHostLst.TaskName

                    objProcessingDlg.SetReportDescription("Collecting Every Half hour of the day summarize report for Selected Host " + mGlob.Quotes(strHostName) + Space(1) + "...")
                End If
                objProcessingDlg.SetMaxProgressBarValue(intMaxPrgCount)

                Dim InstanceSql As String = ""
                ' The source table depends on the report and the task. For Access, CollectDB is
                ' also pointed at the task's data collector database before the instance query
                ' uses it.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    strSourceTableName = DbTableName(strReport)
                    CollectDB = GetDBName(strTaskName, "DataCollector", mGlob.CurrentPath("", True))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strSourceTableName = SQLTableName(strReport, strTaskName)
                End If
                InstanceNamelst = New List(Of String)
                If blnFromVM = True Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        InstanceSql = "Select Distinct [Instance Name]  From " & strSourceTableName & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        InstanceSql = "Select Distinct [Instance Name]  From " & strSourceTableName & " Where [Host Name] =? AND [VM Name]= ? AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                    End If
                Else
                    ' The host form narrows instances by the selected counter category, which is
                    ' written into the SQL text rather than passed as a value.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        InstanceSql = "Select Distinct [Instance Name]  From " & strSourceTableName & " Where [Host Name] =? AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= #" & dtStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] <= #" & dtEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        InstanceSql = "Select Distinct [Instance Name]  From " & strSourceTableName & " Where [Host Name] =? AND [Counter Category]= " & mGlob.Quotes(SelectedCounterCategory) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtStartDate.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] <= " & mGlob.Quotes(dtEndDate.ToString("yyyy-MM-dd HH:mm:ss")) & ""

                    End If
                End If

                GetCounterInstanceFromDB(CollectDB, InstanceSql, InstanceNamelst, If(blnFromVM, {strHostName, strVMName}, {strHostName}))
                ' IsInstanceExist keeps CounterInstance free of repeats across hosts. VM entries
                ' record the VM name and host entries record the host name, which the aggregation
                ' step later receives.
                For Each InstanceName As String In InstanceNamelst
                    If IsInstanceExist(InstanceName, strVMName, strHostName) = False Then
                        If blnFromVM = True Then
                            CounterInstance.Add(New CounterInstance With {.InstanceName = InstanceName, .VMName = strVMName})

                        Else
                            CounterInstance.Add(New CounterInstance With {.InstanceName = InstanceName, .HostName = strHostName})

                        End If
                    End If
                Next

                For j As Integer = 1 To intMaxPrgCount

                    If mblnReportCollectionCanceled = True Then
                        Exit For
                    End If
                    ' The slot label uses ToShortTimeString, so its text follows the current
                    ' culture, for example "09:00" under a 24-hour format.
                    StartTimeEndTime = dtTempStartTime.ToShortTimeString
                    Dim dtTempEndTime As Date = dtTempStartTime.AddMinutes(30)

                    ' Progress is reported before the slot's work, so it shows slots already
                    ' finished out of intMaxPrgCount.
                    objProcessingDlg.SetProgress(RecInsertedCnt, intMaxPrgCount)


                    ' With no named instances, the Else branch averages only rows whose Instance
                    ' Name equals the literal built from an empty string.
                    If InstanceNamelst.Count > 0 Then
                        For Each InstanceName As String In InstanceNamelst
                            For Each strCounter As String In Counters.Keys
                                Dim strcntr As String = strCounter
                                If strCounter.Contains(".") Then
                                    strCounter = strCounter.Replace(".", "")
                                End If
                                If strcntr.Contains(".") Or strcntr.Contains("\") Or strcntr.Contains("/") Then
                                    strcntr = strcntr.Replace(".", " ")
                                    strcntr = strcntr.Replace("\", " ")
                                    strcntr = strcntr.Replace("/", " ")
                                End If
                                ' A fresh DataTable for each query stops rows from one counter's
                                ' average being read again for the next counter.
                                dt = New DataTable

                                If IsFromVM = True Then
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        ' The start bound is inclusive and the end bound is
                                        ' exclusive, so a sample stamped exactly on a boundary such
                                        ' as 09:30:00 is averaged into the 09:30-10:00 slot only.
                                        TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From " & strSourceTableName & "  Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= #" & dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From " & strSourceTableName & "  Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =@P2 AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                Else
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From " & strSourceTableName & "  Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= #" & dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                        TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From " & strSourceTableName & "  Where [Host Name] =@P0 AND [Instance Name] =@P1 AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                    End If
                                End If

                                strEndTimeText = dtTempEndTime.ToShortTimeString
                                ' The values array follows the order of the placeholders: @P0 is
                                ' the host, then the VM if present, then the instance.
                                FillChartDataFromDB(dt, TmpQueryStr, HostName, If(IsFromVM, {strHostName, strVMName, InstanceName}, {strHostName, InstanceName}))
                                If dt.Rows.Count > 0 Then
                                    For Each dr As DataRow In dt.Rows
                                        ' AVG returns a single row, which holds null when the slot
                                        ' has no samples. Nothing is stored in that case and the
                                        ' slot label is not added.
                                        If IsDBNull(dr(0)) = False Then
                                            Dim dvalue As Double = dr(0)
                                            ' The label has the form start-end, for example
                                            ' "09:00-09:30". DHourlst keeps each label once, in
                                            ' the order it was first seen across all hosts, so a
                                            ' slot seen first for a later host is appended after
                                            ' the earlier ones.
                                            Dim tmpHalfanHourkey As String = StartTimeEndTime & "-" & strEndTimeText
                                            If DHourlst.Contains(tmpHalfanHourkey) = False Then
                                                DHourlst.Add(tmpHalfanHourkey)
                                            End If
                                            ' strVMName holds whatever was last assigned to it;
                                            ' for host runs it stays empty unless an earlier VM
                                            ' entry set it.
                                            StoreHalfanHourPropertiesIntoDB(strHostName, strVMName, strcntr, dvalue, InstanceName, tmpHalfanHourkey, PerformanceDB, strTableName, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next

                    Else
                        ' This mirrors the instance loop above, but without an instance parameter,
                        ' and the stored instance name is an empty string.
                        For Each strCounter As String In Counters.Keys
                            Dim strcntr As String = strCounter
                            If strCounter.Contains(".") Then
                                strCounter = strCounter.Replace(".", "")
                            End If
                            If strcntr.Contains(".") Or strcntr.Contains("\") Or strcntr.Contains("/") Then
                                strcntr = strcntr.Replace(".", " ")
                                strcntr = strcntr.Replace("\", " ")
                                strcntr = strcntr.Replace("/", " ")
                            End If
                            dt = New DataTable
                            If IsFromVM = True Then
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From  " & strSourceTableName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From  " & strSourceTableName & " Where [Host Name] =@P0 AND [VM Name]= @P1 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            Else
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From  " & strSourceTableName & " Where [Host Name] =@P0 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= #" & dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss") & "# AND [Time Stamped Recorded] < #" & dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    TmpQueryStr = "Select AVG([" & strCounter & "]) AS TEST From  " & strSourceTableName & " Where [Host Name] =@P0 AND [Instance Name] =" & mGlob.Quotes(String.Empty) & " AND [Time Stamped Recorded] >= " & mGlob.Quotes(dtTempStartTime.ToString("yyyy-MM-dd HH:mm:ss")) & " AND [Time Stamped Recorded] < " & mGlob.Quotes(dtTempEndTime.ToString("yyyy-MM-dd HH:mm:ss")) & ""
                                End If
                            End If

                            strEndTimeText = dtTempEndTime.ToShortTimeString
                            ' Only the host, and the VM when IsFromVM is set, are passed as
                            ' values, because the instance filter is written directly into the SQL
                            ' text.
                            FillChartDataFromDB(dt, TmpQueryStr, HostName, If(IsFromVM, {strHostName, strVMName}, {strHostName}))
                            If dt.Rows.Count > 0 Then
                                For Each dr As DataRow In dt.Rows
                                    If IsDBNull(dr(0)) = False Then
                                        Dim dvalue As Double = dr(0)
                                        Dim tmpHalfanHourkey As String = StartTimeEndTime & "-" & strEndTimeText
                                        If DHourlst.Contains(tmpHalfanHourkey) = False Then
                                            DHourlst.Add(tmpHalfanHourkey)
                                        End If
                                        StoreHalfanHourPropertiesIntoDB(strHostName, strVMName, strcntr, dvalue, "", tmpHalfanHourkey, PerformanceDB, strTableName, False)
                                    End If
                                Next
                            End If
                        Next
                    End If


                    ' Each slot begins where the previous one ended, so the slots tile the window
                    ' with no gaps or overlaps.
                    dtTempStartTime = dtTempEndTime
                    RecInsertedCnt = RecInsertedCnt + 1
                Next

            Next

            ' Receives the slot labels gathered from every host together with the shared
            ' CounterInstance list. It runs even after a cancel, but not when an exception has
            ' already reached the Catch block.
            AggregateByHalfanHourofDay(DHostlst, CounterInstance, IsFromVM, MainTableName, strTableName, DHourlst)


        Catch ex As Exception
            ' The error is logged and swallowed, so any rows stored before the failure remain in
            ' the half-hour table.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectHourofDay")
        End Try
    End Sub


#End Region

End Class
