' Writes per-report host lists into the tblHostsListForObjectEnum table, and reads scan-profile
' computer and domain lists. Each writer opens a connection for the backend set in
' ADConnectionManager.BackEndDatabase: 0 uses OpenConnection with DbName, and 1 uses
' OpenDBConnectionEx with SingleSQLDbName plus a table-name part from GetTableResName. It then
' deletes the existing rows for a report and object type and appends new rows through an empty
' recordset. After closing the connection, each writer records the report's host input option as
' coming from the network. The two readers wrap NorbeVo.ScanProfile and return its lists through
' ByRef arguments, logging any error and returning False.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ARKWECommon
Imports ReportSelection

Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
	Inherits System.Windows.Forms.Form
	
	
    ''' <summary>
    ''' Rewrites the host rows of every report named in trvComputers, so that each report gets one
    ''' row per node of trvShareServer. Example: 2 report nodes and 3 share nodes give 2 deletes, 6
    ''' inserted rows and then 2 SaveReportHostInputOption calls.
    ''' </summary>
    Private Sub RebuildHostListFromNodes(ByRef trvComputers As Object, ByRef trvShareServer As Object, ByRef strEnumObjectType As String)
        'Thios functioin is used to add the information in tblhostsListForobjectEnum table using TreeView Arguments.

        Dim intLoop As Short
        Dim rsaddReports As Object = Nothing
        Dim cnaddReports As Object = Nothing
        Dim booResult As Boolean
        Dim booCreateRecordSet As Boolean = False
        Dim strReportName As String = String.Empty
        Dim strPath As String
        Dim strTemp As String
        Dim strTime As String

        Try
            booResult = False

            ' strTime is assigned only on backend 1, where it becomes part of the bracketed table
            ' name used by the delete and by the SQL select.
            If ADConnectionManager.BackEndDatabase = 0 Then
                cnaddReports = CreateObject("ADODB.Connection")
                booResult = OpenConnection(cnaddReports, GObj_DataHandler.DbName("TempScheduleInfo"))
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                booResult = OpenDBConnectionEx(cnaddReports, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                strTime = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If

            ' If the connection does not open, nothing is deleted, written or saved, and no error
            ' is raised.
            If booResult Then

                ' The counter is a Short, so more than 32767 nodes raises an overflow. The Catch
                ' hands it on to the caller, which logs it and leaves the dialog open.
                For intLoop = 0 To trvComputers.Nodes.Count - 1
                    ' The delete comes before the inserts, so saving twice replaces a report's
                    ' rows instead of duplicating them. Only rows that match both this report and
                    ' strEnumObjectType are removed, so rows for other object types stay.
                    strReportName = trvComputers.Nodes(intLoop).name

                    'Instead of deleting all data from tblhostlistforobjectenum delete on the base of report name  
                    cnaddReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReportName) & " and [Enum Object Type] = " & Quotes(strEnumObjectType), , CShort(128))

                    ' The where 1=2 clause matches no row, so the recordset opens empty but still
                    ' carries the table's columns for AddNew to fill. A fresh recordset is opened
                    ' and closed for each report.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        rsaddReports = CreateObject("ADODB.Recordset")
                        booCreateRecordSet = OpenRecordSet(rsaddReports, "Select * from tblHostsListForObjectEnum where 1=2", cnaddReports, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        booCreateRecordSet = OpenRecordsetEx(cnaddReports, rsaddReports, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where 1=2")
                    End If
                    ' If the recordset fails to open, this report's old rows are already deleted,
                    ' so it is left with no hosts.
                    If booCreateRecordSet Then


                        For intLoop1 As Short = 0 To trvShareServer.Nodes.Count - 1
                            strTemp = vbNullString
                            ' The share node's full Name is stored as Host Name. Every report
                            ' receives the same host list, and each Update writes one row.
                            strPath = CStr(trvShareServer.Nodes(intLoop1).Name)
                            strTemp = Mid(strPath, InStr(strPath, "\") + 1)
                            rsaddReports.AddNew()
                            rsaddReports("Host Name") = strPath
                            rsaddReports("Report Name") = strReportName
                            rsaddReports("Enum Object Type") = strEnumObjectType
                            rsaddReports.Update()
                        Next intLoop1

                        ' Each backend is closed with the helper that matches the one that opened
                        ' it.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(rsaddReports, True)
                        Else
                            CloseRecordsetEx(rsaddReports)
                        End If
                    End If
                Next intLoop

                ' The connection is closed only after every report's rows are written, and before
                ' the input-option loop begins.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnaddReports)
                Else
                    CloseDBConnectionEx(cnaddReports)
                End If
                ' Each report's name in trvComputers is passed on in turn.
                For intLoop = 0 To trvComputers.Nodes.Count - 1
                    strReportName = trvComputers.Nodes(intLoop).name
                    ' Marks the report's host input as HostInputOptionFromNetwork, with scan
                    ' profile type 0 and no profile name.
                    SaveReportHostInputOption(strReportName, Nothing, True, AppConstants.HostInputOption2.HostInputOptionFromNetwork, Nothing, CType(0, AppConstants.ScanProfileType2))
                Next intLoop
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' This works like RebuildHostListFromNodes, but the hosts come from strServerList. An empty
    ''' list only clears each report's rows, and a Nothing list makes For Each fail, which the Catch
    ''' hands on to the caller.
    ''' </summary>
    Private Sub SaveHostListForReport(ByRef trvComputers As Object, ByRef strEnumObjectType As String, ByRef strServerList As List(Of String))
        'Thios functioin is used to add the information in tblhostsListForobjectEnum table using TreeView Arguments.

        Dim intLoop As Short
        Dim rsaddReports As Object = Nothing
        Dim cnaddReports As Object = Nothing
        Dim booResult As Boolean = False
        Dim booCreateRecordSet As Boolean = False
        Dim strReportName As String = String.Empty
        Dim strPath As String
        Dim strTemp As String
        Dim strTime As String

        Try

            If ADConnectionManager.BackEndDatabase = 0 Then
                cnaddReports = CreateObject("ADODB.Connection")
                booResult = OpenConnection(cnaddReports, GObj_DataHandler.DbName("TempScheduleInfo"))
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                booResult = OpenDBConnectionEx(cnaddReports, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                strTime = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If
            If booResult Then

                ' The report names come from trvComputers as before, but the host rows are taken
                ' from strServerList. Example: 3 reports and a list of 2 servers give 6 rows.
                For intLoop = 0 To trvComputers.Nodes.Count - 1
                    strReportName = trvComputers.Nodes(intLoop).name

                    'Instead of deleting all data from tblhostlistforobjectenum delete on the base of report name  
                    cnaddReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReportName) & " and [Enum Object Type] = " & Quotes(strEnumObjectType), , CShort(128))

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        rsaddReports = CreateObject("ADODB.Recordset")
                        booCreateRecordSet = OpenRecordSet(rsaddReports, "Select * from tblHostsListForObjectEnum where 1=2", cnaddReports, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        booCreateRecordSet = OpenRecordsetEx(cnaddReports, rsaddReports, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where 1=2")
                    End If
                    If booCreateRecordSet Then

                        ' Each string is stored whole as Host Name, in list order, under the
                        ' current report.
                        For Each strServer As String In strServerList
                            strTemp = vbNullString
                            strPath = strServer
                            strTemp = Mid(strPath, InStr(strPath, "\") + 1)
                            rsaddReports.AddNew()
                            rsaddReports("Host Name") = strPath
                            rsaddReports("Report Name") = strReportName
                            rsaddReports("Enum Object Type") = strEnumObjectType
                            rsaddReports.Update()
                        Next

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(rsaddReports, True)
                        Else
                            CloseRecordsetEx(rsaddReports)
                        End If
                    End If
                Next intLoop

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnaddReports)
                Else
                    CloseDBConnectionEx(cnaddReports)
                End If
                ' This runs once, after the loop, so strReportName holds the last report node's
                ' name. If trvComputers has no nodes, it is still String.Empty.
                SaveReportHostInputOption(strReportName, Nothing, True, AppConstants.HostInputOption2.HostInputOptionFromNetwork, Nothing, CType(0, AppConstants.ScanProfileType2))
            End If
        Catch
            ' Errors go to the caller unchanged, as in RebuildHostListFromNodes.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills varComputerList and varEntriesRead with the computers of strProfileName in
    ''' strDomainName. It returns True only when Initialize succeeds and GetProfileComputerList
    ''' returns True.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo ErrHandler

        Dim booResult As Boolean

        Dim ObjScanProfile As New NorbeVo.ScanProfile
        With ObjScanProfile
            ' Initialize receives the application folder and the error-log path. If it fails, the
            ' function returns False and the ByRef arguments are left untouched.
            If .Initialize(mGlob.CurrentPath(Nothing, True), mGlob.CurrentPath("ARKWEErrorLog.Log", True), "") Then
                booResult = .GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
            End If
        End With

ErrHandlerExit:
        ' Both the normal path and the error path end here, so the profile object is released and
        ' booResult is returned either way.
        ObjScanProfile = Nothing
        GetComputerListForScanProfile = booResult
        Exit Function

ErrHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "GetComputerListForScanProfile")
        ' Resume clears the error and jumps to the shared exit, so a failure gives False (unless
        ' booResult was already set) instead of raising an error.
        Resume ErrHandlerExit

    End Function

    ''' <summary>
    ''' This mirrors GetComputerListForScanProfile, but returns the profile's domains and takes no
    ''' domain argument.
    ''' </summary>
    Public Function GetDomainListForScanProfile(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo ErrHandler

        Dim booResult As Boolean

        Dim ObjScanProfile As New NorbeVo.ScanProfile
        With ObjScanProfile
            If .Initialize(mGlob.CurrentPath(Nothing, True), mGlob.CurrentPath("ARKWEErrorLog.Log", True), "") Then
                booResult = .GetProfileDomainList(strProfileName, varDomainList, varEntriesRead)
            End If
        End With

ErrHandlerExit:
        ObjScanProfile = Nothing
        GetDomainListForScanProfile = booResult
        Exit Function

ErrHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "GetDomainListForScanProfile")
        Resume ErrHandlerExit

    End Function
    ''' <summary>
    ''' Stores one permission report's hosts, with one row per trvComputers node under the report
    ''' name strTaskName. Search reports use the Power Search database and are also keyed by
    ''' gobjReportInfo.TempReportName.
    ''' </summary>
    Private Sub SavePermissionReportHosts(ByRef trvComputers As Object, ByRef strEnumObjectType As String, ByVal strTaskName As String)
        'This functioin is used to add the information in tblhostsListForobjectEnum table using TreeView Arguments.

        Dim intLoop As Short
        Dim rsaddReports As Object = Nothing
        Dim cnaddReports As Object = Nothing
        Dim booResult As Boolean = False
        Dim booCreateRecordSet As Boolean = False
        Dim strReportName As String = String.Empty
        Dim strPath, strTemp, strTime As String
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                cnaddReports = CreateObject("ADODB.Connection")
                ' IsSearchReport chooses the database here. The same flag later chooses the delete
                ' key and whether TaskName is filled, so the choices stay consistent.
                If Not gobjReportInfo.IsSearchReport Then
                    booResult = OpenConnection(cnaddReports, GObj_DataHandler.DbName("Reports"))
                Else
                    booResult = OpenConnection(cnaddReports, GObj_DataHandler.DbName("Power Search"))
                End If

            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                If Not gobjReportInfo.IsSearchReport Then
                    booResult = OpenDBConnectionEx(cnaddReports, GObj_DataHandler.SingleSQLDbName("Reports"))
                    strTime = GObj_DataHandler.GetTableResName("Reports")
                Else
                    booResult = OpenDBConnectionEx(cnaddReports, GObj_DataHandler.SingleSQLDbName("Power Search"))
                    strTime = GObj_DataHandler.GetTableResName("Power Search")
                End If


            End If

            ' Unlike the other writers, this handles a single report, so there is exactly one
            ' delete and one input-option save.
            If booResult = True Then
                strReportName = strTaskName
                ' Non-search reports are cleared by Report Name. Search reports are cleared by
                ' TaskName = TempReportName, so all rows of that temporary report are replaced
                ' whatever their Report Name.
                If Not gobjReportInfo.IsSearchReport Then
                    cnaddReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReportName) & " and [Enum Object Type] = " & Quotes(strEnumObjectType), , CShort(128))
                Else
                    cnaddReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where [TaskName] = " & Quotes(gobjReportInfo.TempReportName) & " and [Enum Object Type] = " & Quotes(strEnumObjectType), , CShort(128))
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    rsaddReports = CreateObject("ADODB.Recordset")
                    ' This backend-0 query uses the same bracketed table name as the delete, with
                    ' strTime adding nothing because it is set only on backend 1.
                    booCreateRecordSet = OpenRecordSet(rsaddReports, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where 1=2", cnaddReports, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    booCreateRecordSet = OpenRecordsetEx(cnaddReports, rsaddReports, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTime & "tblHostsListForObjectEnum] where 1=2")
                End If
                If booCreateRecordSet = True Then
                    For intLoop = 0 To trvComputers.Nodes.Count - 1
                        strTemp = vbNullString
                        strPath = CStr(trvComputers.Nodes(intLoop).Name)
                        strTemp = Mid(strPath, InStr(strPath, "\") + 1)
                        rsaddReports.AddNew()
                        ' TaskName is filled only for search reports, which matches the delete key
                        ' so that the next save finds and replaces these rows.
                        If gobjReportInfo.IsSearchReport Then
                            rsaddReports("TaskName") = gobjReportInfo.TempReportName
                        End If
                        rsaddReports("Host Name") = strPath
                        rsaddReports("Report Name") = strReportName
                        rsaddReports("Enum Object Type") = strEnumObjectType
                        rsaddReports.Update()

                    Next intLoop

                    ' Each backend is closed with the helper that matches the one that opened it.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(rsaddReports, True)
                    Else
                        CloseRecordsetEx(rsaddReports)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnaddReports)
                Else
                    CloseDBConnectionEx(cnaddReports)
                End If
                ' IsSearchReport and TempReportName are passed on, so the input option is stored
                ' under the same keys as the host rows.
                SavePermissionReportHostInputOption(strReportName, AppConstants.HostInputOption2.HostInputOptionFromNetwork, Nothing, CType(0, AppConstants.ScanProfileType2), 0, gobjReportInfo.IsSearchReport, gobjReportInfo.TempReportName)
            End If

        Catch ex As Exception

            ' Errors are logged here and not rethrown, so the caller continues as though the save
            ' had succeeded.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "AddServerForPermissreportindb_interactive")
        End Try
    End Sub
    
End Class
End Namespace
