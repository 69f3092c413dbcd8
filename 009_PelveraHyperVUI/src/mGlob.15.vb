' Keeps scheduled-task settings in XML files as one row per task name, records host entries from a
' connection table in an Access or SQL Server back end, and turns scan-profile domain and computer
' lists into lists or WPF tree items. The four task methods share one pattern: they read the file
' into a DataSet, key its first table on TaskName, update the matching row or add a new one, and
' then write the whole DataSet back. Database work uses either late-bound ADODB objects or the Ex
' helpers. ADConnectionManager.BackEndDatabase chooses between them at every step, so the open,
' query and close calls must all use the same back end. Errors are logged through WriteToLog
' rather than raised, except in ApplyScanProfile and LoadHostComputersForScanProfile, which have
' no handler.
Imports System.IO
Imports Microsoft.Win32

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports System.Security.Permissions

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_DomainScanner

Partial Public Module mGlob

#Region "Task Scheduler"
    ''' <summary>
    ''' Adds or updates the row for TaskName with a run-once schedule: start and end dates, start
    ''' time, repeat flag, duration, count and mode. Every column is created without a type, so
    ''' these values are stored as text; blnRepeat True is saved as "True" and a RepeatCount of 3 as
    ''' "3". On any exception the Catch logs it and the file keeps its last written content.
    ''' </summary>
    Public Sub CheckandCreateTaskSettingForRunOnce(ByVal SettingsFileName As String, ByVal TaskName As String,
                                                   ByVal ScheduleType As String, ByVal StartDate As String,
                                                   ByVal EndDate As String, ByVal StartTime As String,
                                                   ByVal blnRepeat As Boolean, ByVal RepeatCount As Integer,
                                                   ByVal IRepeatDuration As Object, ByVal strMode As String)
        ' objDS only serves to write an empty Schedules file when none exists; objNewDS holds what
        ' is read back and is the DataSet that is finally written.
        Dim objDS As New DataSet("Schedules")
        Dim objNewDS As New DataSet("Schedules")

        Try
            ' Creating the file first means ReadXml below never meets a missing path.
            If Not File.Exists(SettingsFileName) Then
                objDS.WriteXml((SettingsFileName))
            End If
            objNewDS.ReadXml((SettingsFileName))

            Dim objDataTable As DataTable
            Dim objDataRow As DataRow
            Dim objPK(0) As DataColumn
            ' Writing an empty DataSet leaves just the root element, so reading it back gives no
            ' tables and this branch defines the schema. The columns therefore come from whichever
            ' of these methods first created the file. Later calls use Tables(0) and add any column
            ' they need that it lacks.
            If objNewDS.Tables.Count <= 0 Then
                objDataTable = New DataTable("Database Details")
                objDataTable.Columns.Add("TaskName")
                objDataTable.Columns.Add("ScheduleType")
                objDataTable.Columns.Add("StartDate")
                objDataTable.Columns.Add("EndDate")
                objDataTable.Columns.Add("StartTime")
                objDataTable.Columns.Add("RepeatExist")
                objDataTable.Columns.Add("RepeatDuration")
                objDataTable.Columns.Add("RepeatCount")
                objDataTable.Columns.Add("ScheduleMode")
                ' The key makes Rows.Add reject a second row with the same name, so each task name
                ' appears once.
                objPK(0) = objDataTable.Columns("TaskName")
                objDataTable.PrimaryKey = objPK

                objDataRow = objDataTable.NewRow

                objDataRow("TaskName") = TaskName
                objDataRow("ScheduleType") = ScheduleType
                objDataRow("StartDate") = StartDate
                objDataRow("EndDate") = EndDate
                objDataRow("StartTime") = StartTime
                objDataRow("RepeatExist") = blnRepeat
                objDataRow("RepeatDuration") = IRepeatDuration
                objDataRow("RepeatCount") = RepeatCount
                objDataRow("ScheduleMode") = strMode
                objDataTable.Rows.Add(objDataRow)
                objDataRow = Nothing
                ' The table is new and the DataSet was read with no tables, so this check always
                ' passes on this branch.
                If Not objNewDS.Tables.Contains(objDataTable.TableName) Then
                    objNewDS.Tables.Add(objDataTable)
                End If
                objDataTable = Nothing
            Else

                ' WriteXml saves data without schema by default, so the key is lost between runs
                ' and must be set again here; Rows.Find throws when the table has no primary key.
                objPK(0) = objNewDS.Tables(0).Columns("TaskName")
                objNewDS.Tables(0).PrimaryKey = objPK
                ' Find follows the table's CaseSensitive setting, which is False by default, so
                ' passing "BACKUP" finds a row stored as "Backup".
                objDataRow = objNewDS.Tables(0).Rows.Find(TaskName)
                ' When the task already exists, its stored columns are updated below with the new
                ' arguments.
                If Not objDataRow Is Nothing Then
                    ' Rewriting column 0 stores the name in the caller's spelling, so in the
                    ' example above the row becomes "BACKUP". Column 0 is TaskName in tables these
                    ' methods create, because each of them adds TaskName first.
                    objDataRow(0) = TaskName

                Else
                    ' A task added to an existing file is added by name, and its other columns are
                    ' set below.
                    objDataRow = objNewDS.Tables(0).NewRow
                    objDataRow(0) = TaskName
                    objNewDS.Tables(0).Rows.Add(objDataRow)
                End If
                ' Found rows and new rows get the same updates, so a new row's other fields come
                ' only from these calls.
                SetRowValue(objDataRow, "ScheduleType", ScheduleType)
                SetRowValue(objDataRow, "StartDate", StartDate)
                SetRowValue(objDataRow, "EndDate", EndDate)
                SetRowValue(objDataRow, "StartTime", StartTime)
                SetRowValue(objDataRow, "RepeatExist", blnRepeat)
                SetRowValue(objDataRow, "RepeatDuration", IRepeatDuration)
                SetRowValue(objDataRow, "RepeatCount", RepeatCount)
                SetRowValue(objDataRow, "ScheduleMode", strMode)
                objDataRow = Nothing

            End If

            ' AcceptChanges marks all rows unchanged, and then the full DataSet, including the
            ' rows of other tasks, is rewritten to the file.
            objNewDS.AcceptChanges()
            objNewDS.WriteXml((SettingsFileName))

        Catch ex As Exception
            ' Inside a Catch, Visual Basic also fills Err, so Err.Number and Err.Description
            ' describe the exception ex.
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "CheckandCreateTaskSettingForRunOnce")
        Finally
            objDS = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Performs the same add-or-update as the run-once method, but stores only the schedule type
    ''' and mode for a logon-triggered task. A file first created here gets only the TaskName,
    ''' ScheduleType and ScheduleMode columns.
    ''' </summary>
    Public Sub CheckandCreateTaskSettingForAtlogon(ByVal SettingsFileName As String, ByVal TaskName As String,
                                                   ByVal ScheduleType As String, ByVal strMode As String)
        Dim objDS As New DataSet("Schedules")
        Dim objNewDS As New DataSet("Schedules")

        Try
            If Not File.Exists(SettingsFileName) Then
                objDS.WriteXml((SettingsFileName))
            End If
            objNewDS.ReadXml((SettingsFileName))

            Dim objDataTable As DataTable
            Dim objDataRow As DataRow
            Dim objPK(0) As DataColumn
            If objNewDS.Tables.Count <= 0 Then
                objDataTable = New DataTable("Database Details")
                objDataTable.Columns.Add("TaskName")
                objDataTable.Columns.Add("ScheduleType")
                objDataTable.Columns.Add("ScheduleMode")

                objPK(0) = objDataTable.Columns("TaskName")
                objDataTable.PrimaryKey = objPK

                objDataRow = objDataTable.NewRow

                objDataRow("TaskName") = TaskName
                objDataRow("ScheduleType") = ScheduleType
                objDataRow("ScheduleMode") = strMode
                objDataTable.Rows.Add(objDataRow)
                objDataRow = Nothing
                If Not objNewDS.Tables.Contains(objDataTable.TableName) Then
                    objNewDS.Tables.Add(objDataTable)
                End If
                objDataTable = Nothing
            Else

                ' The key is set again after each read so that Rows.Find works, as in the run-once
                ' method.
                objPK(0) = objNewDS.Tables(0).Columns("TaskName")
                objNewDS.Tables(0).PrimaryKey = objPK
                objDataRow = objNewDS.Tables(0).Rows.Find(TaskName)
                If Not objDataRow Is Nothing Then
                    objDataRow(0) = TaskName
                Else
                    objDataRow = objNewDS.Tables(0).NewRow
                    objDataRow(0) = TaskName
                    objNewDS.Tables(0).Rows.Add(objDataRow)
                End If
                SetRowValue(objDataRow, "ScheduleType", ScheduleType)
                SetRowValue(objDataRow, "ScheduleMode", strMode)
                objDataRow = Nothing

            End If

            objNewDS.AcceptChanges()
            objNewDS.WriteXml((SettingsFileName))


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "CheckandCreateTaskSettingForAtlogon")
        Finally
            objDS = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Performs the same add-or-update again, adding IdleInterval, which is stored as text like the
    ''' other values; an interval of 10 is written as "10".
    ''' </summary>
    Public Sub CheckandCreateTaskSettingForIdle(ByVal SettingsFileName As String, ByVal TaskName As String,
                                                ByVal ScheduleType As String, ByVal IdleInterval As Integer, ByVal strMode As String)
        Dim objDS As New DataSet("Schedules")
        Dim objNewDS As New DataSet("Schedules")


        Try

            If Not File.Exists(SettingsFileName) Then
                objDS.WriteXml((SettingsFileName))
            End If

            objNewDS.ReadXml((SettingsFileName))

            Dim objDataTable As DataTable
            Dim objDataRow As DataRow
            Dim objPK(0) As DataColumn
            If objNewDS.Tables.Count <= 0 Then
                objDataTable = New DataTable("Database Details")
                objDataTable.Columns.Add("TaskName")
                objDataTable.Columns.Add("ScheduleType")
                objDataTable.Columns.Add("IdleInterval")
                objDataTable.Columns.Add("ScheduleMode")

                objPK(0) = objDataTable.Columns("TaskName")
                objDataTable.PrimaryKey = objPK

                objDataRow = objDataTable.NewRow

                objDataRow("TaskName") = TaskName
                objDataRow("ScheduleType") = ScheduleType
                objDataRow("IdleInterval") = IdleInterval
                objDataRow("ScheduleMode") = strMode
                objDataTable.Rows.Add(objDataRow)
                objDataRow = Nothing
                If Not objNewDS.Tables.Contains(objDataTable.TableName) Then
                    objNewDS.Tables.Add(objDataTable)
                End If
                objDataTable = Nothing
            Else

                objPK(0) = objNewDS.Tables(0).Columns("TaskName")
                objNewDS.Tables(0).PrimaryKey = objPK
                objDataRow = objNewDS.Tables(0).Rows.Find(TaskName)
                If Not objDataRow Is Nothing Then
                    objDataRow(0) = TaskName
                Else
                    objDataRow = objNewDS.Tables(0).NewRow
                    objDataRow(0) = TaskName
                    objNewDS.Tables(0).Rows.Add(objDataRow)
                End If
                SetRowValue(objDataRow, "ScheduleType", ScheduleType)
                SetRowValue(objDataRow, "IdleInterval", IdleInterval)
                SetRowValue(objDataRow, "ScheduleMode", strMode)
                objDataRow = Nothing

            End If

            objNewDS.AcceptChanges()
            objNewDS.WriteXml((SettingsFileName))


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "CheckandCreateTaskSettingForIdle")
        Finally
            objDS = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Adds or updates only the task's dates and start time in FilePath. Unlike the three methods
    ''' above, it does not create the file, so FilePath must already exist: ReadXml on a missing
    ''' path throws, the Catch logs it and nothing is written.
    ''' </summary>
    Public Sub CreateTaskXMLFile(ByVal FilePath As String, ByVal TaskName As String, ByVal StartDate As String, ByVal EndDate As String, ByVal startTime As String)
        Dim objDS As New DataSet("Schedules")
        Try

            objDS.ReadXml((FilePath))

            Dim objDataTable As DataTable
            Dim objDataRow As DataRow
            Dim objPK(0) As DataColumn
            If objDS.Tables.Count <= 0 Then
                objDataTable = New DataTable("Database Details")
                objDataTable.Columns.Add("TaskName")
                objDataTable.Columns.Add("StartDate")
                objDataTable.Columns.Add("EndDate")
                objDataTable.Columns.Add("StartTime")

                objPK(0) = objDataTable.Columns("TaskName")
                objDataTable.PrimaryKey = objPK

                objDataRow = objDataTable.NewRow

                ' These positional writes match the four columns added just above, in the same
                ' order.
                objDataRow(0) = TaskName
                objDataRow(1) = StartDate
                objDataRow(2) = EndDate
                objDataRow(3) = startTime
                objDataTable.Rows.Add(objDataRow)
                objDataRow = Nothing
                If Not objDS.Tables.Contains(objDataTable.TableName) Then
                    objDS.Tables.Add(objDataTable)
                End If
                objDataTable = Nothing
            Else

                ' When the file was created by one of the other methods, Tables(0) is their table,
                ' so these dates go into the same row as that task's schedule.
                objPK(0) = objDS.Tables(0).Columns("TaskName")
                objDS.Tables(0).PrimaryKey = objPK
                objDataRow = objDS.Tables(0).Rows.Find(TaskName)
                If Not objDataRow Is Nothing Then
                    objDataRow(0) = TaskName

                Else
                    objDataRow = objDS.Tables(0).NewRow
                    objDataRow(0) = TaskName
                    objDS.Tables(0).Rows.Add(objDataRow)

                End If
                SetRowValue(objDataRow, "StartDate", StartDate)
                SetRowValue(objDataRow, "EndDate", EndDate)
                SetRowValue(objDataRow, "StartTime", startTime)
                objDataRow = Nothing
            End If
            objDS.AcceptChanges()
            objDS.WriteXml((FilePath))

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "CreateTaskXMLFile")
        Finally
            objDS = Nothing
        End Try
    End Sub
#End Region

#Region "Save Domain Into DB"
    ''' <summary>
    ''' For each row of connectionTable with a non-empty Domain Name and IsHost True, inserts a host
    ''' record unless HasData finds one with that name in upper case. The Access path uses ADODB
    ''' objects made with CreateObject and the file from CurrentPath; the SQL Server path uses the
    ''' Ex helpers with the database name and table prefix from ADConnectionManager. An exception is
    ''' logged and ends the loop, so rows after a failing one are skipped.
    ''' </summary>
    Public Sub SaveConnectionIntoDB(ByRef connectionTable As DataTable)
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing

        Dim blnIsOpen As Boolean = False

        Dim blnOpen As Boolean = False
        Dim strsql As String = String.Empty
        Dim blnHides As Boolean
        Dim strDomainName, strForestName As String
        Dim strDataBaseName As String
        Try

            If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                objCn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                strDataBaseName = CurrentPath("HyperVMain.lst", True)
                blnIsOpen = OpenConnection(objCn, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDBType.SQLServer Then
                blnIsOpen = OpenDBConnectionEx(objCn, ADConnectionManager.GetSQLDBName())
            End If

            If blnIsOpen = True Then
                If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                    ' The always-false 1=2 filter returns no rows but opens a recordset with the
                    ' table's columns, to which AddNew then appends.
                    blnOpen = OpenRecordSet(objRs, "select * from [tblHosts] where 1=2", objCn, CursorTypeEnum.ForwardOnly, LockTypeEnum.Optimistic, CursorLocationEnum.[Client])
                ElseIf ADConnectionManager.BackEndDatabase = BackEndDBType.SQLServer Then
                    blnOpen = OpenRecordsetEx(objCn, objRs, "select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblHosts] where 1=2")
                End If
                If blnOpen = True Then

                    Dim dr() As DataRow = connectionTable.Select("[Domain Name] <>''")
                    For Each currentRow As DataRow In dr
                        ' Boolean.Parse accepts only text such as "True" or "False" in any case;
                        ' anything else, including an empty cell, throws and sends control to the
                        ' Catch.
                        blnHides = Boolean.Parse(currentRow("IsHost").ToString())
                        If blnHides = True Then
                            strDomainName = currentRow("Domain Name")
                            strForestName = currentRow("Forest Name")

                            If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                                ' The lookup uses the upper-cased name while the insert below
                                ' keeps the original spelling, so "host1" is checked as "HOST1"
                                ' and stored as "host1".
                                strsql = "Select * from [tblHosts] where [Host Name]=" & Quotes(strDomainName.ToUpper())
                            Else
                                strsql = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblHosts] where [Host Name]=" & Quotes(strDomainName.ToUpper())

                            End If
                            ' IIf evaluates both of its arguments, so CurrentPath and GetSQLDBName
                            ' are both called whichever back end is active.
                            If HasData(strsql, CStr(IIf(ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName()))) = False AndAlso Not String.IsNullOrEmpty(strDomainName) Then
                                objRs.Addnew()
                                objRs("Host Name") = strDomainName
                                If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                                    ' The forest name goes into a column whose name differs by
                                    ' back end: "Domain Name" in Access and "DomainName" in SQL
                                    ' Server.
                                    objRs("Domain Name") = strForestName
                                Else
                                    objRs("DomainName") = strForestName
                                End If

                                objRs.Update()
                            End If
                        End If
                    Next
                End If

                If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "mGlob", "SaveConnectionIntoDB")
        Finally
            ' The Finally block runs these close helpers on every exit, including after an
            ' exception has skipped the closes above.
            If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDBType.MicrosoftAccess Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
        End Try

    End Sub
#End Region

#Region "Scan Profile"

    ''' <summary>
    ''' Appends each domain of the named scan profile to lstdomain and returns that same list
    ''' object. An empty or Nothing name, a failed Initialize or a failed GetProfileDomainList
    ''' leaves the list as it was passed in. Existing entries are kept, duplicates are not filtered,
    ''' and any exception reaches the caller.
    ''' </summary>
    Public Function ApplyScanProfile(ByRef lstdomain As List(Of String), ByVal strCurrentScanProfileName As String) As Object
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing

        Dim blnOpen As Boolean = False

        Dim objScanProfile As ScanProfile
        Dim strDomainList As String
        Dim lngCount As Integer
        Dim strDomain As String
        Dim objDomains As Object = Nothing
        Dim objInputString As Object = Nothing
        Dim objDomain As Object = Nothing
        Dim intposition As Integer

        objScanProfile = New ScanProfile

        If Not String.IsNullOrEmpty(strCurrentScanProfileName) Then

            ' Initialize receives the application folder from CurrentPath, the error log path and
            ' the string "2.0"; the profile is read only when Initialize returns True.
            If objScanProfile.Initialize((CurrentPath("", True)), (CurrentPath("ARKWEHyperVErrorLog.Log", True)), "2.0") Then
                If objScanProfile.GetProfileDomainList(strCurrentScanProfileName, objDomains, objInputString) Then
                    If Not IsNothing(objDomains) Then
                        ' objDomains comes back as an array, and UBound gives its last index, so a
                        ' three-item array yields indexes 0 to 2.
                        For lngCount = 0 To UBound(objDomains)
                            lstdomain.Add(objDomains(lngCount))
                        Next
                    End If
                End If
            End If
        End If

        Return lstdomain

    End Function

    ''' <summary>
    ''' Adds one top-level tree item to ATRee for each computer that GetComputerListForScanProfile
    ''' returns for the given profile and domain.
    ''' </summary>
    Public Function LoadHostComputersForScanProfile(ByRef ATRee As TreeViewItem, ByVal scanProfileName As String, ByVal strDomain As String) As Object

        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing

        Dim blnOpen As Boolean = False

        Dim objScanProfile As ScanProfile
        Dim strDomainList As String
        Dim lngCount As Integer
        Dim strDomain1 As String
        Dim objDomains As Object = Nothing
        Dim objInputString As Object = Nothing
        Dim objDomain As Object = Nothing
        Dim intposition As Integer
        Dim objDomainNode As New TreeViewItem
        Dim objHostNode, objSubDomain As TreeViewItem
        Dim objStackPanel As StackPanel
        Dim objTextBlock As TextBlock
        Dim objSubHostNode As TreeViewItem
        objDomains = New List(Of String)
        objScanProfile = New ScanProfile

        If objScanProfile.Initialize((CurrentPath("", True)), (CurrentPath("ARKWEHyperVErrorLog.Log", True)), "2.0") Then
            Call GetComputerListForScanProfile(scanProfileName, strDomain, objDomains, objInputString)
            If Not IsNothing(objDomains) Then
                For lngCount = 0 To UBound(objDomains) Step 1

                    objStackPanel = New StackPanel()
                    objStackPanel.Orientation = Orientation.Horizontal
                    objTextBlock = New TextBlock()

                    objStackPanel = New StackPanel()
                    objStackPanel.Orientation = Orientation.Horizontal
                    objTextBlock = New TextBlock()

                    ' Each header is a horizontal panel holding a 15-unit-high computers.png image
                    ' followed by the computer name.
                    Dim objImage As Image = New Image()
                    objImage.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    objImage.Height = 15

                    objStackPanel.Children.Add(objImage)
                    objTextBlock.Text = objDomains(lngCount)
                    objStackPanel.Children.Add(objTextBlock)
                    objDomainNode = New TreeViewItem
                    objSubDomain = New TreeViewItem
                    objDomainNode.Header = objStackPanel
                    objDomainNode.Tag = "HOST"

                    ' The empty child item gives the node an expander arrow even though it has no
                    ' real children yet.
                    objDomainNode.Items.Add(objSubDomain)
                    objDomainNode.Margin = New Thickness(4)
                    ' Items are appended, so items already in ATRee stay, and repeated calls add
                    ' the same computers again.
                    ATRee.Items.Add(objDomainNode)

                Next
            End If
        End If

        If Not IsNothing(objDomains) Then
            objDomains = Nothing
        End If
        LoadHostComputersForScanProfile = blnOpen
    End Function

    ''' <summary>
    ''' Records a new scan profile on objSourceWindow when its name differs from the current one,
    ''' ignoring case, or when blnForceRefreshProfile is True. For example, a current name of
    ''' "Default" and a new name of "DEFAULT" without force apply nothing and leave
    ''' strAppliedProfileName empty.
    ''' </summary>
    Public Function ApplyScanProfileToTree(ByRef objSourceWindow As Object, ByRef objTreeview As TreeView, ByVal strCurrentScanProfileName As String, ByVal strNewScanProfileName As String, ByVal blnForceRefreshProfile As Boolean, ByRef strAppliedProfileName As String) As Boolean
        On Error GoTo L1
        strAppliedProfileName = ""
        Dim blnApplied As Boolean = False
        Dim blnDataLoad As Boolean = Nothing
        If Not objTreeview Is Nothing Then

            If UCase(strCurrentScanProfileName) <> UCase(strNewScanProfileName) Or blnForceRefreshProfile = True Then
                strAppliedProfileName = strNewScanProfileName
                ' objSourceWindow is late-bound, so a window without a settable ScanProfileName
                ' fails here at run time, after strAppliedProfileName has already been set.
                objSourceWindow.ScanProfileName = strAppliedProfileName
                blnApplied = True

            End If

        End If

        ' Reaching this line means no error occurred, even when objTreeview is Nothing; on the
        ' error path blnDataLoad keeps its initial False, and that is what the caller receives.
        blnDataLoad = True
L0:
        ApplyScanProfileToTree = blnDataLoad
        Exit Function
L1:
        Call WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "ApplyScanProfileToTree")

        ' Resume L0 clears the error and returns through the normal exit.
        Resume L0

    End Function

    ''' <summary>
    ''' Clears objTreeview, asks LoadProfileDomainList to load the profile's domains and returns its
    ''' result. While it runs, it shows the wait cursor and sets Processing to True; both are
    ''' restored at L0 on success and on error alike.
    ''' </summary>
    Public Function LoadDomainsForProfile(ByVal strProfileName As String, ByRef objTreeview As TreeView, ByVal blnLoadOnlyDomains As Boolean, Optional ByVal blnAddRootNode As Boolean = True, Optional ByVal strNodeImage As String = "computers") As Boolean

        On Error GoTo L1

        Dim blnReturn, blnAddProfile As Boolean

        Const FUNCTION_NAME As String = "LoadDomainsForProfile"

        Dim tCurrentNode As System.Windows.Forms.TreeNode = Nothing

        blnReturn = False


        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Processing = True

        ' Clearing happens before the load, so the tree stays empty when the profile yields
        ' nothing or an error occurs.
        objTreeview.Items.Clear()

        ' blnReturn is True when LoadProfileDomainList found the profile's domains.
        blnReturn = LoadProfileDomainList(strProfileName, objTreeview, blnLoadOnlyDomains, blnAddRootNode, strNodeImage)

L0:
        ' LockWindowUpdate(0) releases any drawing lock held through that Win32 call, so the
        ' window can redraw.
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        LoadDomainsForProfile = blnReturn

        Processing = False
        Exit Function

L1:

        Call WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "LoadDomainsForProfile")
        ' Resuming at L0 runs the same cursor, lock and Processing cleanup as the success path,
        ' and blnReturn stays False if the error came before it was assigned.
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True when the profile's domain list was found, otherwise False.
    ''' </summary>
    Private Function LoadProfileDomainList(ByVal strProfileName As String, ByRef objTreeview As TreeView, ByVal blnLoadOnlyDomains As Boolean, ByVal blnAddRootNode As Boolean, ByVal strNodeImage As String) As Boolean

        ' The result is True once a non-Nothing domain list comes back, even an empty one, and
        ' objTreeview is not changed here.
        On Error GoTo L1

        Const FUNCTION_NAME As String = "LoadProfileDomainList"

        Dim blnDataFound As Boolean
        Dim lngCount, lngCount1 As Integer
        Dim objScanProfile As ScanProfile
        Dim objDomains As Object = Nothing
        Dim objInputString As Object = Nothing

        Dim objDomain As Object = Nothing
        Dim intposition As Integer

        blnDataFound = False

        objScanProfile = New ScanProfile

        With objScanProfile
            If .Initialize((CurrentPath("", True)), (CurrentPath("ARKWEHyperVErrorLog.Log", True)), "2.0") Then

                If objScanProfile.GetProfileDomainList(strProfileName, objDomains, objInputString) Then
                    If Not IsNothing(objDomains) Then

                        For lngCount = 0 To UBound(objDomains, 1)

                        Next

                        blnDataFound = True

                    End If
                End If
            End If
        End With
' The normal path and the error handler both end here, so the ScanProfile and the list are
' released on every exit.
L0:
        LoadProfileDomainList = blnDataFound
        If Not IsNothing(objDomains) Then
            objDomains = Nothing
        End If
        objScanProfile = Nothing
        Exit Function

L1:
        Call WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", FUNCTION_NAME)
        ' An error raised after blnDataFound was set to True still makes the result False.
        blnDataFound = False
        Resume L0
    End Function


    Partial Public Class GetDomainsData
        ''' <summary>
        ''' WithEvents lets methods of this class handle the dialog's events through Handles clauses
        ''' on this field.
        ''' </summary>
        Private WithEvents objProcessingDlg As ProgressDialog
        Private objSourceNode As TreeViewItem
        Private strCurrentDomain As String
    End Class

#End Region

End Module
