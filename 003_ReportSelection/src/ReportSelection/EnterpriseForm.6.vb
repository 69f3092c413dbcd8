' Loads a saved schedule's node selection back into the enterprise tree, and writes per-report
' host lists for object enumeration; two more functions fetch a scan profile's computer or domain
' list. Every database method picks its path from ADConnectionManager.BackEndDatabase: an ADO
' connection with a client-side recordset for MDB, or the mGlob "Ex" helpers plus a table prefix
' for SQL. It then closes the recordset and connection with the matching pair of helpers. The
' host-saving methods replace rows rather than append them. The scan-profile functions return
' their lists through ByRef arguments and report success as a Boolean.
Imports VB = Microsoft.VisualBasic
Imports SELLETOCommon

Namespace ReportSelection
Partial Friend Class EnterpriseForm
    Inherits System.Windows.Forms.Form
#Region ""

    ''' <summary>
    ''' Reads every tblSchedules row whose STab equals strScheduleTab and replays each row as a
    ''' check toggle plus a click on the tree node keyed by its "Src Name". The objSender and
    ''' blnOption arguments are not read here.
    ''' </summary>
    Private Sub LoadScheduleSelection(ByRef objSender As Object, ByRef strScheduleTab As String, ByRef blnOption As Boolean)
        ' A failing statement is skipped rather than ending the method, so the window-lock release
        ' and cursor reset at the end still run.
        On Error Resume Next

        Dim blnConnected As Boolean
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim blnRecordsetOpened As Boolean
        Dim objNode As System.Windows.Forms.TreeNode = Nothing
        Dim strSQL As String
        Dim strTablePrefix As String = String.Empty

        blnConnected = False
        blnRecordsetOpened = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor


        ' Stops the form from redrawing while many nodes change; the matching LockWindowUpdate(0)
        ' near the end turns drawing back on.
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objConnection = VB.CreateObject("ADODB.Connection")
            blnConnected = mGlob.OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        Else
            blnConnected = mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            ' The prefix is only set on the SQL path; for MDB it stays empty, so the same
            ' table-name concatenation serves both back ends.
            strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnConnected = True Then
            ' The table name is the SQL tables name, then the prefix, then "tblSchedules". The tab
            ' value is wrapped by mGlob.Quotes before it is appended to the WHERE clause.
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTablePrefix & "tblSchedules] where [STab] = " & mGlob.Quotes(strScheduleTab)
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objRecordset = VB.CreateObject("ADODB.Recordset")
                ' A dynamic, pessimistic, client-side cursor is requested for the MDB back end,
                ' while the SQL path leaves the cursor choice to OpenRecordsetEx.
                blnRecordsetOpened = mGlob.OpenRecordSet(objRecordset, strSQL, objConnection, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRecordsetOpened = mGlob.OpenRecordsetEx(objConnection, objRecordset, strSQL)
            End If
            If blnRecordsetOpened = True Then
                ' Cleared before the simulated clicks below run OnEnterpriseNodeClick.
                _ignoreNodeSelection = False
                If Not objRecordset.EOF Then
                    While Not (objRecordset.EOF)
                        If objNode IsNot Nothing Then
                            objNode.ImageKey = "unchecked"
                            objNode.SelectedImageKey = "unchecked"
                        Else
                            ' Takes the text from the second character up to just before the first
                            ' backslash of "Src Name". For example, if the backslash is the sixth
                            ' character, characters 2 to 5 are passed to SelectNodeByText.
                            SelectNodeByText(Mid(CStr(objRecordset("Src Name").value), 2, InStr(objRecordset("Src Name").value, "\") - 2), False)
                        End If
                        ' Nodes.Find searches all levels by node Name, and the first match is
                        ' used. The IIf inverts the current Checked value, so a row listed twice
                        ' would leave its node back in its original state.
                        tvwEnterprise.Nodes.Find(Trim(objRecordset("Src Name").value), True)(0).Checked = IIf(tvwEnterprise.Nodes.Find(Trim(objRecordset("Src Name").value), True)(0).Checked, False, True)
                        ' Raises the node-click handler by hand with no mouse button and zero
                        ' coordinates, so the same logic as a user click runs for the toggled
                        ' node.
                        OnEnterpriseNodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(Trim(objRecordset("Src Name").value), True)(0), System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                        objRecordset.MoveNext()
                    End While
                End If

                ' The recordset is closed only if it opened. The connection is closed below
                ' whenever it opened, whatever happened to the recordset.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(objRecordset, True)
                Else
                    mGlob.CloseRecordsetEx(objRecordset)
                End If

            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If
        End If

        DomainTreeBuilder.LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' For each report node in objReports, replaces its tblHostsListForObjectEnum rows for
    ''' strEnumObjectType with one row per host node in objHosts. It then records a host-input
    ''' option for every report through DomainTreeBuilder.
    ''' </summary>
    Private Sub SaveHostInputOptions(ByRef objReports As Object, ByRef objHosts As Object, ByRef strEnumObjectType As String)
        Dim blnConnected As Boolean
        Dim intReportIndex, intHostIndex As Short
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim blnRecordsetOpened As Boolean
        Dim strHostName As String
        Dim strReportName As String = String.Empty
        Dim strTablePrefix As String

        blnConnected = False
        blnRecordsetOpened = False
        strTablePrefix = String.Empty
        ' If the back end is neither MDB nor SQL, blnConnected stays False and the method does
        ' nothing.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objConnection = VB.CreateObject("ADODB.Connection")
            blnConnected = mGlob.OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            blnConnected = mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If


        If blnConnected = True Then
            For intReportIndex = 0 To objReports.Nodes.Count - 1
                strReportName = objReports.Nodes(intReportIndex).name
                ' Deletes the report's previous rows for this enum object type first, so a
                ' repeated save does not duplicate hosts. adExecuteNoRecords tells ADO that no
                ' rows come back.
                objConnection.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTablePrefix & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(strReportName) & " and [Enum Object Type] = " & mGlob.Quotes(strEnumObjectType), , adExecuteNoRecords)
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRecordset = VB.CreateObject("ADODB.Recordset")
                    ' "where 1=2" matches no rows, so the recordset opens empty but carries the
                    ' table's columns, which AddNew below needs.
                    blnRecordsetOpened = mGlob.OpenRecordSet(objRecordset, "Select * from tblHostsListForObjectEnum where 1=2", objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    blnRecordsetOpened = mGlob.OpenRecordsetEx(objConnection, objRecordset, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTablePrefix & "tblHostsListForObjectEnum] where 1=2")
                End If

                If blnRecordsetOpened = True Then
                    ' With no host nodes, the report's old rows are still deleted and none are
                    ' added.
                    For intHostIndex = 0 To objHosts.Nodes.Count - 1
                        Dim strShortName As String = Nothing
                        ' Each row stores the node's full Name, backslash part included.
                        strHostName = objHosts.Nodes(intHostIndex).Name
                        strShortName = Mid(strHostName, InStr(strHostName, "\") + 1)
                        objRecordset.AddNew()
                        objRecordset("Host Name") = strHostName
                        objRecordset("Report Name") = strReportName
                        objRecordset("Enum Object Type") = strEnumObjectType
                        objRecordset.Update()
                    Next
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(objRecordset, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordset)
                    End If

                End If
            Next
            ' The connection is closed before the loop below, which passes each report on to
            ' DomainTreeBuilder.SaveReportHostInputOption.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If
            ' Each report's name in objReports is passed on in turn.
            For intReportIndex = 0 To objReports.Nodes.Count - 1
                strReportName = objReports.Nodes(intReportIndex).name
                ' Marks the report's hosts as coming from the network; the True argument and the
                ' Nothing values are passed as they stand.
                Call DomainTreeBuilder.SaveReportHostInputOption(strReportName, Nothing, True, AppConstants.HostInputOption2.HostInputOptionFromNetwork, Nothing, CType(vbNullString, AppConstants.ScanProfileType2))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Does the same delete-then-insert as SaveHostInputOptions, but takes host names from
    ''' lstHosts. Each report gets one row per list entry. Unlike that method, it makes no call to
    ''' SaveReportHostInputOption afterwards.
    ''' </summary>
    Private Sub SaveHostList(ByRef objReports As Object, ByRef strEnumObjectType As String, ByRef lstHosts As List(Of String))
        Dim blnConnected As Boolean
        Dim intReportIndex As Short
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        blnConnected = False
        Dim blnRecordsetOpened As Boolean = False
        Dim strTablePrefix As String = String.Empty
        Dim strReportName As String
        Dim strHostName As String

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objConnection = VB.CreateObject("ADODB.Connection")
            blnConnected = mGlob.OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            blnConnected = mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If


        If blnConnected = True Then
            For intReportIndex = 0 To objReports.Nodes.Count - 1
                strReportName = objReports.Nodes(intReportIndex).name

                ' Clears this report's existing rows for the enum object type before the new hosts
                ' are added.
                objConnection.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTablePrefix & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(strReportName) & " and [Enum Object Type] = " & mGlob.Quotes(strEnumObjectType), , adExecuteNoRecords)

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRecordset = VB.CreateObject("ADODB.Recordset")
                    ' The empty "where 1=2" recordset gives the column layout for AddNew without
                    ' reading any existing rows.
                    blnRecordsetOpened = mGlob.OpenRecordSet(objRecordset, "Select * from tblHostsListForObjectEnum where 1=2", objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    blnRecordsetOpened = mGlob.OpenRecordsetEx(objConnection, objRecordset, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTablePrefix & "tblHostsListForObjectEnum] where 1=2")
                End If

                If blnRecordsetOpened = True Then
                    ' Every report receives the same full set of host strings. An empty list
                    ' leaves the report with no rows for this enum object type.
                    For Each strEntry As String In lstHosts
                        Dim strShortName As String = Nothing
                        strHostName = strEntry
                        strShortName = Mid(strHostName, InStr(strHostName, "\") + 1)
                        objRecordset.AddNew()
                        objRecordset("Host Name") = strHostName
                        objRecordset("Report Name") = strReportName
                        objRecordset("Enum Object Type") = strEnumObjectType
                        objRecordset.Update()
                    Next
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(objRecordset, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordset)
                    End If

                End If
            Next
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Creates a ScanProfile object and initializes it with the current path and the error-log
    ''' path. Only if that succeeds does it ask for the profile's computers in strDomainName. The
    ''' list and count come back through the ByRef arguments.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo Error_Handler

        Dim blnReturn As Boolean = False
        Dim objScanProfile As New NorbeVo.ScanProfile

        With objScanProfile
            ' If Initialize does not return True, blnReturn stays False and the ByRef outputs are
            ' left untouched.
            If .Initialize(mGlob.CurrentPath(Nothing, True), mGlob.CurrentPath("SELLETOErrorLog.Log", True), String.Empty) = True Then
                blnReturn = objScanProfile.GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
            End If
        End With

' Both the normal path and the error path arrive here, so the object is released and blnReturn is
' returned either way. After an error the result is whatever blnReturn held before it, which is
' False unless GetProfileComputerList had already returned.
Error_Resume:
        objScanProfile = Nothing
        GetComputerListForScanProfile = blnReturn

        Exit Function

Error_Handler:
        ' Logs the error number and text with the form and function names, then resumes at
        ' Error_Resume rather than raising to the caller.
        mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-frmEnterprise", "GetComputerListForScanProfile")
        Resume Error_Resume
    End Function


    ''' <summary>
    ''' Works like GetComputerListForScanProfile, but asks the initialized profile for its domain
    ''' list and takes no domain argument.
    ''' </summary>
    Public Function GetDomainListForScanProfile(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo Error_Handler

        Dim blnReturn As Boolean = False
        Dim objScanProfile As New NorbeVo.ScanProfile

        With objScanProfile
            If .Initialize(mGlob.CurrentPath(Nothing, True), mGlob.CurrentPath("SELLETOErrorLog.Log", True), String.Empty) = True Then
                blnReturn = objScanProfile.GetProfileDomainList(strProfileName, varDomainList, varEntriesRead)
            End If
        End With


' The shared exit point for success and error: it clears the object reference and returns
' blnReturn, which stays False if Initialize failed or an error came first.
Error_Resume:
        objScanProfile = Nothing
        GetDomainListForScanProfile = blnReturn

        Exit Function

Error_Handler:
        mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-frmEnterprise", "GetDomainListForScanProfile")
        Resume Error_Resume
    End Function

#End Region


End Class
End Namespace
