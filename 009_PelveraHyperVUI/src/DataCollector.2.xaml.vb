' Saves the settings of a monitoring-task wizard and handles its Previous button. Host passwords
' go to the Windows credential store through CredWrite. The schedule interval, host credentials,
' selected counters, scan profile and task name are written to either the OLDMDB or the SQLDB
' backend, whichever ADConnectionManager.BackEndDatabase selects. Each save method follows the
' same pattern: open a connection, open an empty recordset to get the table layout, delete the
' rows already stored under the task name, then add fresh rows. The host and counter saves read
' the shared hostCredential, hostTasks and Gbl_DtData fields, so these must be filled before they
' run; the save methods that complete clear GloBPropData.IsDirty.
Imports System.IO
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Text
Imports System.Runtime.InteropServices.Marshal
Imports System.Management.Automation

Imports System.Windows
Imports System.Windows.Shapes


Imports Pelvera.Hyper_V
Imports Pelvera.Hyper_V.Licensing

Imports WF = System.Windows.Forms


Imports Pelvera.Hyper_V.Wmi
Imports Pelvera.Hyper_V.Reports
Imports Pelvera.Hyper_V.VmTasks
Imports System.Data.SqlClient
Imports Pelvera.Hyper_V.Win32.Win32_API
Imports System.Security.AccessControl

Imports Pelvera.Hyper_V.Common
Imports System.ComponentModel
Imports Pelvera.Hyper_V.Wmi.WmiManager
Imports Pelvera.Hyper_V.EnvironmentSettings
Imports Pelvera.Hyper_V.Tasks
Imports Pelvera.Hyper_V.Models
Imports Pelvera.Hyper_V.TaskScheduler
Imports Hyper_V_Suite_Common
Partial Public Class DataCollector
    Inherits System.Windows.Window

#Region "Wizard Variables"

    ''' <summary>
    ''' PropertyGrid object to set the counter path thresold value
    ''' </summary>
    ''' <remarks></remarks>
    Dim GloBPropData As New DeliverySettings
    ''' <summary>
    ''' Variable for change host panel
    ''' </summary>
    ''' <remarks></remarks>
    Dim gobjhostselect As PgHostSelection
    ''' <summary>
    ''' Variable used to hold the value of the current step in the wizard
    ''' </summary>
    ''' <remarks></remarks>
    Dim gintstep As Int16
    ''' <summary>
    ''' Variables to hold the value of the host value during the monitring 
    ''' </summary>
    ''' <remarks></remarks>
    Dim Gbl_DtData As DataTable
    ''' <summary>
    ''' When the wizard steps back to step 2, btnprev_Click copies this value into the host
    ''' selection panel's password box.
    ''' </summary>
    Dim mgstrped As String
    ''' <summary>
    ''' Keyed by host name. SaveHostToDB splits each value at its last '|' into a "user|password"
    ''' part and a trailing Y/N local flag.
    ''' </summary>
    Private hostCredential As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a host name to its domain string. Both SaveHostToDB and SaveCounterToDB look hosts up
    ''' here by the same host name.
    ''' </summary>
    Private hostTasks As Dictionary(Of String, String)
#End Region

#Region "User Validation"
    ''' <summary>
    ''' Writes one domain-password credential under TargetName with enterprise persistence. When
    ''' UserName is Nothing, the current Windows user name is stored instead. Failures are only
    ''' logged and never thrown to the caller.
    ''' </summary>
    Private Sub AddCredentialsIntoWindowsCredentials(ByVal TargetName As String, ByVal UserName As String, ByVal Password As String)
        Try
            Dim bPassword As [Byte]()
            bPassword = Encoding.Unicode.GetBytes(Password)
            'here TargetName may be a virtual host name e.g. ServerA:211 or virtualhostABC:112
            Dim userCredential As New CREDENTIALS()
            userCredential.AttributeCount = 0
            userCredential.Attributes = IntPtr.Zero
            userCredential.Comment = IntPtr.Zero
            userCredential.TargetAlias = IntPtr.Zero
            userCredential.Type = CredentialType.DomainPassword
            userCredential.Persist = CredentialsPersistence.CRED_PERSIST_ENTERPRISE
            ' The blob size is the UTF-16 byte count without a terminator, so a password "abc"
            ' gives 6. StringToCoTaskMemUni adds a terminator that this size leaves out.
            userCredential.CredentialBlobSize = CUInt(Encoding.Unicode.GetBytes(Password).Length)
            userCredential.TargetName = Marshal.StringToCoTaskMemUni(TargetName)
            userCredential.CredentialBlob = Marshal.StringToCoTaskMemUni(Password)
            userCredential.UserName = Marshal.StringToCoTaskMemUni(If(UserName Is Nothing, Environment.UserName, UserName))

            Dim written As Boolean = CredWrite(userCredential, 0)
            ' The last Win32 error is captured right after CredWrite, before the frees below make
            ' further calls.
            Dim lastError As Integer = Marshal.GetLastWin32Error()
            Marshal.FreeCoTaskMem(userCredential.TargetName)
            ' The password buffer is zeroed before release, while the other two strings are freed
            ' normally. All three are freed whether or not the write succeeded.
            Marshal.ZeroFreeCoTaskMemUnicode(userCredential.CredentialBlob)
            Marshal.FreeCoTaskMem(userCredential.UserName)
            If written Then Return
            ' Reached only when CredWrite returned False. It logs the Win32 error code together
            ' with its system message.
            WriteToLog(lastError, New System.ComponentModel.Win32Exception(lastError).Message, "Hyper-V_Suite-Main-DataCollector", "AddCredentialsIntoWindowsCredentials")
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "AddCredentialsIntoWindowsCredentials")
        End Try
    End Sub
#End Region

#Region "Save Task Details"
    ''' <summary>
    ''' Replaces the interval row stored for taskname in tblScheduleInterval with one new row.
    ''' Errors are logged, and the Finally block closes the recordset and connection on every exit.
    ''' </summary>
    Private Sub SaveIntervalForScheduleInDB(ByVal taskname As String, ByVal time As Integer, ByVal unit As String, ByVal isStartup As Boolean)
        Dim bStatus As Boolean
        Dim ors As Object = Nothing
        Dim ocn As Object = Nothing
        bStatus = False
        Dim bStatus1 As Boolean = False
        Dim strRepName1 As String = String.Empty
        Try
            ' If the backend is neither OLDMDB nor SQLDB, bStatus stays False and nothing is
            ' written.
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ocn = CreateObject("ADODB.Connection")
                bStatus = mGloblive.OpenConnection(ocn, gobj_Monitor_DataHandler.DbName("MonitorSchedule"))
            ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
                bStatus = OpenDBConnectionEx(ocn, gobj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
                ' strRepName1 is only filled for SQLDB. It sits between the table-name prefix and
                ' the base table name in every statement below.
                strRepName1 = gobj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
            End If

            If bStatus Then
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    ors = CreateObject("ADODB.Recordset")
                    ' "Where 1=2" returns no rows but still gives a recordset with the table's
                    ' columns, ready for AddNew.
                    bStatus1 = OpenRecordSet(ors, "Select * From tblScheduleInterval Where 1=2", ocn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
                    bStatus1 = OpenRecordsetEx(ocn, ors, "Select * From " & "[" & ADConnectionManager.GetSQLTablesName() & strRepName1 & "tblScheduleInterval] where 1=2")
                End If

                If bStatus1 Then
                    ' Deleting first makes a repeated save replace the task's row instead of
                    ' adding a duplicate.
                    ocn.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strRepName1 & "tblScheduleInterval] where [TaskName] = " & Quotes(taskname))
                    ors.AddNew()
                    ors("TaskName") = taskname
                    ors("Unit") = unit
                    ors("Interval") = time
                    ' The flag is stored as text: isStartup True is saved as "Y", False as "N".
                    ors("IsSystemStartup") = IIf(isStartup, "Y", "N")
                    ors.Update()
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "SaveIntervalForScheduleInDB")
        Finally
            ' The close helper must match the backend that opened the object, so the backend is
            ' checked again here.
            If ors IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseRecordset(ors, True)
                Else
                    CloseRecordsetEx(ors)
                End If
            End If
            If ocn IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseConnection(ocn)
                Else
                    CloseDBConnectionEx(ocn)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces all tblHostsCredential rows for taskname with one row per key in hostCredential.
    ''' Only errors inside the row loop are caught; they close the recordset and connection and are
    ''' rethrown, so the caller sees them.
    ''' </summary>
    Private Sub SaveHostToDB(ByRef taskname As String)
        Dim bstatus As Boolean
        Dim ocn As Object = Nothing
        Dim ors As Object = Nothing
        bstatus = False
        Dim bstatus1 As Boolean = False
        Dim StrRepName As String = String.Empty
        If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
            ocn = CreateObject("ADODB.Connection")
            bstatus = mGloblive.OpenConnection(ocn, gobj_Monitor_DataHandler.DbName("MonitorSchedule"))
        ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
            bstatus = OpenDBConnectionEx(ocn, gobj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
            StrRepName = gobj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
        End If
        ' If the connection did not open, the method returns without touching the table.
        If bstatus Then
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ors = CreateObject("ADODB.Recordset")
                bstatus1 = OpenRecordSet(ors, "Select * from tblHostsCredential where 1=2", ocn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
                bstatus1 = OpenRecordsetEx(ocn, ors, "Select * from [" & ADConnectionManager.GetSQLTablesName() & _
                                     StrRepName & "tblHostsCredential] where 1=2")

            End If
            If bstatus1 Then
                Dim list As New List(Of String)
                Dim hostName = String.Empty
                Dim values As String()
                Dim domain As String = ""
                ocn.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & StrRepName & _
                                     "tblHostsCredential] where [TaskName] = " & Quotes(taskname))
                Dim domainName As String = String.Empty
                Try
                    ' Each host's domain comes from hostTasks. A host with no entry there gets
                    ' Nothing, because TryGetValue resets the out value.
                    For Each t As String In hostCredential.Keys
                        hostTasks.TryGetValue(t, domain)
                        hostName = String.Empty
                        hostCredential.TryGetValue(t, hostName)
                        ' For the value "admin|p|w|Y", the text before the last '|' is
                        ' "admin|p|w". Splitting it into at most 2 parts gives user "admin" and
                        ' password "p|w", so a password may contain '|'.
                        values = hostName.Substring(0, hostName.LastIndexOf("|"c)).Split(New Char() {"|"c}, 2)
                        ors.AddNew()
                        ors("TaskName") = taskname
                        ors("Domain Name") = domain
                        ors("Host Name") = t
                        ors("User Name") = values(0)
                        ors("Password") = values(1)
                        ' The flag after the last '|' sets IsLocal only when it is exactly "Y" or
                        ' "N"; any other text leaves the column unset.
                        Select Case hostName.Substring(hostName.LastIndexOf("|"c) + 1)
                            Case "Y"
                                ors("IsLocal") = "Y"
                            Case "N"
                                ors("IsLocal") = "N"
                        End Select

                        ors.Update()
                    Next
                Catch
                    If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                        CloseRecordset(ors, True)
                        CloseConnection(ocn)
                    Else
                        CloseRecordsetEx(ors)
                        CloseDBConnectionEx(ocn)
                    End If
                    Throw
                End Try
                ' The dirty flag is cleared only after every host row has been written without
                ' error.
                GloBPropData.IsDirty = False
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseRecordset(ors, True)
                Else
                    CloseRecordsetEx(ors)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                CloseConnection(ocn)
            Else
                CloseDBConnectionEx(ocn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the tblSelectedCounters rows for taskname with one row per Gbl_DtData row. Columns
    ''' 0 to 4 of that table are read as host, VM, counter object, counter variable and counters.
    ''' Errors are logged and the open objects are closed in the Catch.
    ''' </summary>
    Private Sub SaveCounterToDB(ByRef taskname As String)
        Dim bstatus As Boolean
        Dim ocn As Object = Nothing
        Dim ors As Object = Nothing
        bstatus = False
        Dim bstatus1 As Boolean = False
        Dim StrRepName As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ocn = CreateObject("ADODB.Connection")
                bstatus = mGloblive.OpenConnection(ocn, gobj_Monitor_DataHandler.DbName("MonitorSchedule"))
            ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
                bstatus = OpenDBConnectionEx(ocn, gobj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
                StrRepName = gobj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
            End If

            If bstatus Then
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    ors = CreateObject("ADODB.Recordset")
                    bstatus1 = OpenRecordSet(ors, "Select * from tblSelectedCounters where 1=2", ocn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
                    bstatus1 = OpenRecordsetEx(ocn, ors, "Select * from [" & ADConnectionManager.GetSQLTablesName() & _
                                         StrRepName & "tblSelectedCounters] where 1=2")

                End If
                If bstatus1 Then
                    Dim list As New List(Of String)
                    Dim hostName As String = String.Empty
                    Dim values As String()
                    Dim domainValue As String = ""
                    Dim domainName As String = String.Empty
                    ocn.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & StrRepName & _
                                                        "tblSelectedCounters] where [Task Name] = " & Quotes(taskname))
                    ' An empty Gbl_DtData still deletes the task's old rows but adds none.
                    If (Gbl_DtData.Rows.Count > 0) Then
                        For Each dataRow As DataRow In Gbl_DtData.Rows
                            domainName = String.Empty
                            domainValue = ""
                            ' Every host in Gbl_DtData needs an entry in hostTasks. Otherwise
                            ' domainName becomes Nothing, the Split raises, and the save stops in
                            ' the Catch below.
                            hostTasks.TryGetValue(CStr(dataRow(0)), domainName)
                            values = domainName.Split(New Char() {"|"c})
                            ' The "Memory" object gets a path without an instance, e.g. host HV1
                            ' and counter X give \\HV1\Memory\X. Any other object, such as Disk,
                            ' gets the all-instances form \\HV1\Disk(*)\X.
                            If (dataRow(2).ToString() = "Memory") Then
                                domainValue = "\\" & dataRow(0).ToString() & "\" & dataRow(2).ToString() & "\" & dataRow(3).ToString()
                            Else
                                domainValue = "\\" & dataRow(0).ToString() & "\" & dataRow(2).ToString() & "(*)\" & dataRow(3).ToString()
                            End If

                            ors.AddNew()
                            ors("Task Name") = taskname
                            ors("Domain Name") = domainName
                            ors("Host Name") = dataRow(0).ToString()
                            ors("VM Name") = dataRow(1).ToString()
                            ors("Counter Name") = dataRow(2).ToString()
                            ors("Counter Variable") = dataRow(3).ToString()
                            ors("Counters") = dataRow(4).ToString()
                            ors("Counter Path") = domainValue
                            ors.Update()
                        Next
                    End If

                    ' Only cleared once all counter rows are added. The Catch path leaves it
                    ' unchanged.
                    GloBPropData.IsDirty = False
                    If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                        CloseRecordset(ors, True)
                    Else
                        CloseRecordsetEx(ors)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseConnection(ocn)
                Else
                    CloseDBConnectionEx(ocn)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "SaveCounterToDB")
            If ors IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseRecordset(ors, True)
                Else
                    CloseRecordsetEx(ors)
                End If
            End If
            If ocn IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseConnection(ocn)
                Else
                    CloseDBConnectionEx(ocn)
                End If
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Stores one tblScanProfile row linking taskname to reportname and the scan profile pName. It
    ''' uses the "Schedule" database through gobj_DataHandler, not the monitor schedule database.
    ''' There is no handler here, so errors reach the caller.
    ''' </summary>
    Private Sub SaveScanToDB(ByVal taskname As String, ByVal reportname As String, ByVal pName As String)
        Dim bstatus As Boolean
        Dim ocn As Object = Nothing
        Dim ors As Object = Nothing
        bstatus = False
        Dim bstatus1 As Boolean = False
        Dim strrepName As String = String.Empty
        If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
            ocn = CreateObject("ADODB.Connection")
            bstatus = mGloblive.OpenConnection(ocn, gobj_DataHandler.DbName("Schedule"))
        ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
            bstatus = OpenDBConnectionEx(ocn, gobj_DataHandler.SingleSQLDbName("Schedule"))
            strrepName = gobj_DataHandler.GetTableResName("Schedule")
        End If
        If bstatus Then
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                ors = CreateObject("ADODB.Recordset")
                bstatus1 = OpenRecordSet(ors, "Select * from tblScanProfile where 1=2", ocn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
                bstatus1 = OpenRecordsetEx(ocn, ors, "Select * from [" & ADConnectionManager.GetSQLTablesName() & _
                                     strrepName & "tblScanProfile] where 1=2")

            End If
            ' The delete and the single AddNew only happen when the empty recordset opened.
            If bstatus1 Then
                Dim list As New List(Of String)
                Dim hostName As String = String.Empty

                ' Any earlier scan profile row for the task is removed first, so each task keeps
                ' at most one.
                ocn.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strrepName & _
                                                    "tblScanProfile] where [TaskName] = " & Quotes(taskname))
                ors.AddNew()
                ors("TaskName") = taskname
                ors("Report Name") = reportname
                ors("ScanProfileName") = pName
                ors.Update()
                GloBPropData.IsDirty = False
                If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                    CloseRecordset(ors, True)
                Else
                    CloseRecordsetEx(ors)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                CloseConnection(ocn)
            Else
                CloseDBConnectionEx(ocn)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Records taskname in tblScheduleMain, replacing any existing row for it. Errors jump to L1,
    ''' which logs them and resumes at L0 so the connection cleanup still runs.
    ''' </summary>
    Private Sub SaveTaskInDB(ByRef taskname As String)
        On Error GoTo L1
        Dim bstatus As Boolean
        Dim ocn As Object = Nothing
        bstatus = False
        Dim StrRepName As String = String.Empty
        Dim ors As Object = Nothing
        Dim bstatus1 As Boolean = False
        Dim sqlstr As String = String.Empty
        If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
            ocn = CreateObject("ADODB.Connection")
            bstatus = mGloblive.OpenConnection(ocn, gobj_Monitor_DataHandler.DbName("MonitorSchedule"))
            ' The select text is only needed for OLDMDB, which adds the row through a recordset.
            ' SQLDB inserts with a plain statement instead.
            sqlstr = "Select * From [tblScheduleMain] Where 1=2"
        ElseIf ADConnectionManager.BackEndDatabase = SCOMDatabase.SQLDB Then
            bstatus = OpenDBConnectionEx(ocn, gobj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
            StrRepName = gobj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
        End If
        If bstatus Then
            ocn.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & StrRepName & _
                       "tblScheduleMain] where [TaskName] = " & Quotes(taskname))
            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                bstatus1 = OpenRecordSet(ors, sqlstr, ocn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                If bstatus1 Then
                    ors.AddNew()
                    ors("TaskName") = taskname
                    ors.Update()
                End If
                CloseRecordset(ors, True)
            Else
                Dim strq As String = "Insert Into " & "[" & ADConnectionManager.GetSQLTablesName() & StrRepName & _
                "tblScheduleMain] Values (" & Quotes(taskname) & ")"
                ' The VALUES list holds only the task name, so the table must take exactly one
                ' column value. 128 is ADO's adExecuteNoRecords option, so no recordset is built
                ' for the insert.
                ocn.Execute("Insert Into " & "[" & ADConnectionManager.GetSQLTablesName() & StrRepName & _
              "tblScheduleMain] Values (" & Quotes(taskname) & ")", , 128S)
            End If

            If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
                CloseConnection(ocn)
            Else
                CloseDBConnectionEx(ocn)
            End If
        End If
' L0 is reached both by falling through after a normal run and from the error handler through
' Resume. Every exit therefore passes through this close step.
L0:
        If ADConnectionManager.BackEndDatabase = SCOMDatabase.OLDMDB Then
            CloseConnection(ocn)
        Else
            CloseDBConnectionEx(ocn)
        End If
        Exit Sub
L1:
        ' Logs the error number and description from Err, then resumes at L0 for cleanup.
        WriteToLog(Err.Number, Err.Description, "frmPowerExport", "SaveTaskInDB")
        Resume L0
    End Sub

#End Region

#Region "Previous Button Click"
    ''' <summary>
    ''' Moves the wizard back one step, then calls loadpage with gintstep already updated.
    ''' </summary>
    Private Sub btnprev_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnprev.Click
        gintstep -= 1
        If gintstep = 1 Then
            ' Step 1 is the first page, so Previous is disabled there.
            btnprev.IsEnabled = False
        ElseIf gintstep = 2 Then
            ' On returning to step 2 the host selection password box is refilled from mgstrped, so
            ' the entered password is shown again.
            gobjhostselect.txtPassword.Password = mgstrped
        End If
        loadpage()
    End Sub
#End Region

End Class
