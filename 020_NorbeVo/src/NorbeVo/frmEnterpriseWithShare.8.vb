' Builds tree views of scan-profile computers and domains for the form, and stores one host input
' option per report in the schedule database. FillTreeWithScanProfileComputers walks three levels
' (saved profiles, each profile's domains, each domain's computers) and adds keyed nodes under a
' SCANROOT node. AddDomainsToTree reads the domain table and adds one node per row. It first
' refetches the domain list if the table is empty. SaveReportHostInputOption clears a report's
' stored option and calls SetReportHostInputOption, which deletes and reinserts the row. Every
' database step branches on BackEndDatabase, which chooses Access file paths or SQL Server
' database and prefixed table names.
Imports System.Data.SqlClient
Imports System.Data.SqlDBtype
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Imports System.DirectoryServices
Imports WelraTor
Imports ARKWECommon.ADConnectionManager
Namespace NorbeVo
Partial Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Nodes are added only when ABWithRoot is False. With True the lookups still run but add
    ''' nothing. Every node is added by key after a ContainsKey check, so a rerun without AB_Forced
    ''' keeps existing nodes and adds only new profiles and computers.
    ''' </summary>
    Public Sub FillTreeWithScanProfileComputers(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
        ' These arrays are untyped so the Get helpers can fill them ByRef. Nothing means the
        ' helper returned no entries.
        Dim aryProfiles
        Dim strScanProfile As String
        Dim aryDomains
        Dim aryDomainServers
        Dim aryDBServers
        Dim arySharedFolder
        ' i is a Short, so the profile loop only reaches indices up to 32767.
        Dim i As Short
        Dim j As Integer
        Dim z As Integer
        Dim RootNode As New TreeNode
        Dim RootProfileNode As New TreeNode
        Dim ComputerNode As TreeNode

        ' The wait cursor covers the database reads and is restored at the end.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ATTreeView.Refresh()
        ' Redrawing of the owning form is locked while many nodes are added. The call with 0 at
        ' the end releases it, so the two calls must stay paired.
        mGlob.LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

        aryProfiles = Nothing
        ' The shared processing flag stays True for the whole fill and is reset below.
        ARKWECommon.mGlob.Processing = True

        ' Without AB_Forced, existing nodes are kept and the key checks skip duplicates. With it,
        ' the tree is rebuilt from scratch.
        If AB_Forced = True Then
            ATTreeView.Nodes.Clear()
        End If

        ' GetSavedProfiles fills aryProfiles with profile names. When it returns False nothing is
        ' added, and a forced call leaves the tree empty.
        If GetSavedProfiles(aryProfiles, ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log"), ARKWECommon.mGlob.CurrentPathNew("")) Then
            For i = 0 To UBound(aryProfiles)

                ' These are reset for each profile, so a profile whose lookups return nothing does
                ' not reuse the previous profile's arrays.
                arySharedFolder = Nothing
                aryDomains = Nothing
                aryDomainServers = Nothing
                aryDBServers = Nothing

                strScanProfile = String.Empty
                strScanProfile = aryProfiles(i)


                ' This is the second level: the domains attached to this profile.
                If GetDomainListForScanProfile(strScanProfile, aryDomains, aryDomainServers) Then
                    If Not IsNothing(aryDomains) Then
                        For j = 0 To UBound(aryDomains)

                            ' This is the third level: the computer names for one domain come back
                            ' in arySharedFolder.
                            If GetComputerListForScanProfile(strScanProfile, aryDomains(j), arySharedFolder, aryDBServers) Then
                                If Not IsNothing(arySharedFolder) Then

                                    For z = 0 To UBound(arySharedFolder)
                                        '#9 create root profile node if it does not exist in the treeview
                                        If ABWithRoot = False Then
                                            If Not ATTreeView.Nodes.ContainsKey("SCANROOT") Then
                                                ' SCANROOT is keyed so that later profiles and later
                                                ' calls find the same root instead of adding
                                                ' another.
                                                ATTreeView.Nodes.Add("SCANROOT", "Scan Profile (Computers)")
                                            End If

                                            '#9 now add the profiles under the root node
                                            If Not ATTreeView.Nodes("SCANROOT").Nodes.ContainsKey(aryProfiles(i)) Then
                                                ' The profile node uses the profile name as both key
                                                ' and text, and AStr_SelPict as both the normal and
                                                ' the selected image.
                                                RootProfileNode = ATTreeView.Nodes("SCANROOT").Nodes.Add(aryProfiles(i), aryProfiles(i), AStr_SelPict, AStr_SelPict)
                                            End If

                                            '#9 add children (here computer)
                                            If Not ATTreeView.Nodes("SCANROOT").Nodes(aryProfiles(i)).Nodes.ContainsKey(arySharedFolder(z)) Then
                                                ' Computers are keyed by name under their profile,
                                                ' so the same computer listed by two domains of one
                                                ' profile appears once. For example, profile P with
                                                ' domains A and B both returning PC1 gives a single
                                                ' P > PC1 node.
                                                ComputerNode = New TreeNode
                                                ComputerNode = ATTreeView.Nodes("SCANROOT").Nodes(aryProfiles(i)).Nodes.Add(arySharedFolder(z), arySharedFolder(z))


                                                ' The "scanserver" tag marks this node as a
                                                ' scan-profile computer for code that reads node
                                                ' tags.
                                                ComputerNode.Tag = "scanserver"
                                                ' The placeholder child gives the node an expand
                                                ' glyph before its shares are known.
                                                ComputerNode.Nodes.Add("#SHARE#", "Searching for shares.....")
                                            End If
                                        End If

                                        '#9 nothing to do here for servers (computers)
                                        '#9 ignore aryDBServers now !!

                                    Next z

                                End If 'not IsNothing(arySharedFolder)
                            End If 'If GetComputerListForScanProfile(strScanProfile, aryDomains(j), arySharedFolder, aryDBServers) Then
                        Next j
                    End If 'if not IsNothing(aryDomains)
                End If 'if GetDomainListForScanProfile(strScanProfile, aryDomains, aryDomainServers)
            Next i
        End If

        If ABWithRoot = True Then
            If Not RootNode Is Nothing Then
                RootNode.Expand()
                ATTreeView.SelectedNode = RootNode
            End If
        End If

        ARKWECommon.mGlob.Processing = False

        ' This releases the redraw lock taken at the start.
        mGlob.LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' Adds one node per domain row, under the first root node when ABWithRoot is True or at top
    ''' level otherwise. The result is True on every path, including the error path, so failures
    ''' show only in the log.
    ''' </summary>
    Private Function AddDomainsToTree(ByRef TTreeView As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        'Turn On Error Trap
        On Error GoTo LocalError

        Dim SqlStr As String


        ' These are late-bound ADO objects created with CreateObject.
        Dim ado_Conn, ado_Rs
        Dim subF_Dom As New TreeNode

        'Database Relates Variables

        Dim blnOkMaindb As Boolean, blnOkResultdb As Boolean

        'Initialize Variables

        SqlStr = String.Empty

        ado_Conn = Nothing
        ado_Rs = Nothing

        blnOkMaindb = False
        blnOkResultdb = False
        AddDomainsToTree = True

        ' A forced refresh empties both the domain table and the server table, so the check below
        ' finds no data and the list is fetched again.
        If ABForced = True Then

            'Clear the DomainList
            If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
                ' The Access backend keeps both tables in the ARKMain.lst file.
                ARKWECommon.mGlob.Zap("tblDomains", ARKWECommon.mGlob.CurrentPath("ARKMain.lst"), "")

                'Clear the Exchange Servers List
                ARKWECommon.mGlob.Zap("tblServers", ARKWECommon.mGlob.CurrentPath("ARKMain.lst"), "")

                SqlStr = "Select * from [tblDomains]"
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer Then
                'Clear the DomainList
                ARKWECommon.mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblDomains]", GetSQLDBName, "")

                'Clear the Exchange Servers List
                ARKWECommon.mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblServers]", GetSQLDBName, "")

                ' SQL Server table names carry the GetSQLTablesName prefix. For example, prefix X
                ' gives [XMainDBtblDomains].
                SqlStr = "Select * from [" & GetSQLTablesName() & "MainDBtblDomains]"
            End If
        Else
            If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
                SqlStr = "Select * from [tblDomains]"
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer Then
                SqlStr = "Select * from [" & GetSQLTablesName() & "MainDBtblDomains]"
            End If
        End If

        'Checking Domainlist
        If ARKWECommon.mGlob.HasData(SqlStr, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer, GetSQLDBName(), ARKWECommon.mGlob.CurrentPath("ARKMain.lst"))) = False Then
            ' This runs when the domain table is empty, as it is after a forced clear. IIf
            ' evaluates both of its arguments, so GetSQLDBName and CurrentPath are both called
            ' whatever the backend.
            If AStr_SelPict = "greencomputer" Then
                ' Only the "greencomputer" tree records the refresh time.
                ARKWECommon.mGlob.TreeLastRefreshed = Now
            End If
            ' GetDomainList is given the ARKMain.lst path for both backends.
            ARKWECommon.Utilities.GetDomainList(ARKWECommon.mGlob.CurrentPath("ARKMain.lst"))
        End If

        ' The objects are created here for both backends. The Access branch then replaces them
        ' with new instances.
        ado_Conn = CreateObject("ADODB.Connection")
        'Initializing the ADO Recordset Object
        ado_Rs = CreateObject("ADODB.Recordset")

        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then

            ado_Conn = CreateObject("ADODB.Connection")
            'Initializing the ADO Recordset Object
            ado_Rs = CreateObject("ADODB.Recordset")

            ' DbName("DomainList") resolves the Access file that is read for tblDomains.
            blnOkMaindb = ARKWECommon.mGlob.OpenConnection(ado_Conn, objDbHandler.DbName("DomainList"))

            If blnOkMaindb = True Then
                'get Domain List from the Global DB
                blnOkResultdb = ARKWECommon.mGlob.OpenRecordSet(ado_Rs, "Select * from [tblDomains]", ado_Conn, 0, 1, 3)
            End If
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer Then
            ' For SQL Server, the connection target comes from SingleSQLDbName instead of a file
            ' path.
            blnOkMaindb = ARKWECommon.mGlob.OpenDBConnectionEx(ado_Conn, objDbHandler.SingleSQLDbName("DomainList"))

            If blnOkMaindb = True Then
                'get Domain List from the Global DB
                blnOkResultdb = ARKWECommon.mGlob.OpenRecordsetEx(ado_Conn, ado_Rs, "Select * from [" & GetSQLTablesName() & "MainDBtblDomains]")
            End If
        End If


        ' Rows are read only when both the connection and the recordset opened. Otherwise the tree
        ' is left unchanged and the function still returns True.
        If blnOkMaindb = True Then

            If blnOkResultdb = True Then
                Do While Not ado_Rs.EOF
                    If ABWithRoot = True Then
                        If ABWithRoot = True Then
                            'COMMON- please see if -Scan Windows Domain option was selected previously (it does remember last selected option during reopen)..-if yes.. expand the provided list (domains)

                            If Not TTreeView.Nodes(0).Nodes.ContainsKey(ado_Rs("DomainName").Value) Then
                                ' The domain node is keyed and labelled by DomainName under
                                ' Nodes(0). When ABWithRoot is True, a root node must already
                                ' exist.
                                subF_Dom = TTreeView.Nodes(0).Nodes.Add(ado_Rs("DomainName").Value, ado_Rs("DomainName").Value, AStr_SelPict, AStr_SelPict)

                            Else
                                ' An existing domain node is reused, so a refresh adds children to
                                ' it instead of creating a duplicate.
                                subF_Dom = TTreeView.Nodes(0).Nodes(CStr(ado_Rs("DomainName").Value))
                            End If
                        Else

                            If Not TTreeView.Nodes.ContainsKey(ado_Rs("DomainName").Value) Then
                                subF_Dom = TTreeView.Nodes.Add("", ado_Rs("DomainName").Value, AStr_SelPict, AStr_SelPict)
                            End If
                        End If
                    Else
                        If Not TTreeView.Nodes.ContainsKey(ado_Rs("DomainName").Value) Then
                            ' Without a root, domains become top-level nodes keyed by name.
                            subF_Dom = TTreeView.Nodes.Add(ado_Rs("DomainName").Value, ado_Rs("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            subF_Dom = TTreeView.Nodes(CStr(ado_Rs("DomainName").Value))
                        End If
                    End If

                    ' Unless only domains are wanted, each domain gets one "Searching
                    ' computers..." placeholder with the torch image. The key check stops a second
                    ' placeholder on refresh.
                    If ABOnlyDomains = False Then
                        If Not subF_Dom.Nodes.ContainsKey("Searching computers...") Then
                            subF_Dom.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        If TTreeView.FindForm.Name = "frmChooseComputers" Then
                            ' On frmChooseComputers the key becomes "D" plus the domain text. For
                            ' example, CORP is keyed DCORP.
                            subF_Dom.Name = "D" & subF_Dom.Text
                        End If
                    Else
                        ' When only domains are wanted, the key is set to the domain text.
                        subF_Dom.Name = subF_Dom.Text
                    End If

                    ado_Rs.MoveNext()
                Loop
            End If
        End If
' Execution reaches here on success and through Resume from LocalError, so the recordset and
' connection are closed on both paths with the helpers that match the backend.
ExitPoint:
        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            ARKWECommon.mGlob.CloseRecordset(ado_Rs, True)
            ARKWECommon.mGlob.CloseConnection(ado_Conn)
        Else
            ARKWECommon.mGlob.CloseRecordsetEx(ado_Rs)
            ARKWECommon.mGlob.CloseDBConnectionEx(ado_Conn)
        End If

        Exit Function

LocalError:
        ' The error is logged under the "mGlob" and "GetDomainEx" labels, and then cleanup runs.
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainEx")
        Resume ExitPoint
    End Function

    ''' <summary>
    ''' Clears the stored host input option for one report, then writes a new row only for
    ''' IncludeAdditionalHostInExcludeHost. Any other option leaves the report with no stored row.
    ''' </summary>
    Public Sub SaveReportHostInputOption(ByRef strReportName As String, ByRef strTaskName As String, ByRef blnFromSchedule As Boolean, ByRef ReportHostInputOption As ARKWECommon.mVariables.ReportHostInputOptionEnum, ByRef strProfileName As String, ByRef ScanProfileType As ARKWECommon.mVariables.ScanProfileTypeEnum)

        Dim StrWhere As String, strADODB As String

        Dim strADOdbase As String

        Dim strTableResName As String = String.Empty

        ' Access chooses a database file. SQL Server chooses a database name plus a table name
        ' part, which stays empty for Access.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            'Save/Update the Schedule database for Name of the Report to generate
            'Setting file and db file and subkey name for INI file
            If blnFromSchedule = True Then
                strADOdbase = objDbHandler.DbName("TempScheduleInfo")
            Else
                strADOdbase = objDbHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule = True Then
                strTableResName = objDbHandler.GetTableResName("TempScheduleInfo")
                strADOdbase = objDbHandler.SingleSQLDbName("TempScheduleInfo")
            Else
                strTableResName = objDbHandler.GetTableResName("Schedule")
                strADOdbase = objDbHandler.SingleSQLDbName("Schedule")
            End If
        End If


        ' Both backends use the same table name shape. For example, prefix P and part S give
        ' [PStblReportHostInputSettings].
        strADODB = "[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableResName & "tblReportHostInputSettings]"

        StrWhere = "[Report Name] = " & mGlob.Quotes((strReportName))

        ' Scheduled settings match the given task, or every task of the report when the task name
        ' is empty. Interactive settings are the rows stored with a null TaskName.
        If blnFromSchedule = True Then
            If Not (mGlob.ISEmpty((strTaskName))) Then
                StrWhere = StrWhere & " And [TaskName] = " & mGlob.Quotes((strTaskName))
            End If
        Else
            StrWhere = StrWhere & " AND [TaskName] IS NULL"
        End If

        ' Zap and ZapSQLTable delete the rows matching StrWhere in the chosen database.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            ARKWECommon.mGlob.Zap(strADODB, strADOdbase, StrWhere)
        Else
            ARKWECommon.mGlob.ZapSQLTable(strADODB, strADOdbase, StrWhere)
        End If

        If ReportHostInputOption = ARKWECommon.mVariables.ReportHostInputOptionEnum.IncludeAdditionalHostInExcludeHost Then
            SetReportHostInputOption(strReportName, strTaskName, blnFromSchedule, ReportHostInputOption, strProfileName, ScanProfileType)
        End If


    End Sub

    ''' <summary>
    ''' Replaces the host input row for a report by deleting matching rows and inserting one row
    ''' with the report, option, task, profile name and profile type. Errors are logged and the
    ''' connection is closed.
    ''' </summary>
    Public Sub SetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByVal HostInputOption As ARKWECommon.mVariables.ReportHostInputOptionEnum, ByVal strProfileName As String, ByVal ProfileType As ARKWECommon.mVariables.ScanProfileTypeEnum)
        On Error GoTo LocalError

        'Save/Update the Schedule database for Name of the Report to generate

        '    Set up Db connection and recordset
        Dim ado_Con As Object = Nothing
        Dim ado_Rs As Object = Nothing
        Dim blngrantDbAdministration As Boolean = False
        Dim blnOk As Boolean = False
        Dim strSQL As String
        Dim strADODB As String

        Dim strADOdbase As String
        Dim strTableResName As String = String.Empty

        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            'Save/Update the Schedule database for Name of the Report to generate
            'Setting file and db file and subkey name for INI file
            If blnFromSchedule = True Then
                strADOdbase = objDbHandler.DbName("TempScheduleInfo")
            Else
                strADOdbase = objDbHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule = True Then
                strADOdbase = objDbHandler.SingleSQLDbName("TempScheduleInfo")
                strTableResName = objDbHandler.GetTableResName("TempScheduleInfo")
            Else
                strADOdbase = objDbHandler.SingleSQLDbName("Schedule")
                strTableResName = objDbHandler.GetTableResName("Schedule")
            End If

        End If

        strADODB = "[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableResName & "tblReportHostInputSettings]"
        ' An empty task name adds no TaskName condition here, so the delete covers every row of
        ' the report. For example, rows for task T1 and for no task are both removed.
        strSQL = "Delete from " & strADODB & " WHERE [Report Name] = " & mGlob.Quotes((strReportName))

        If Not (mGlob.ISEmpty((strTaskName))) Then
            strSQL = strSQL & " And [TaskName] = " & mGlob.Quotes((strTaskName))
        End If


        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            ado_Con = CreateObject("ADODB.Connection")
            blnOk = ARKWECommon.mGlob.OpenConnection(ado_Con, strADOdbase)

            If blnOk = True Then
                'scan db is opened for writing result
                ado_Rs = CreateObject("ADODB.Recordset")

                ' WHERE 1=2 opens an empty recordset that has the table's columns. It is used only
                ' to append the new row.
                blngrantDbAdministration = ARKWECommon.mGlob.OpenRecordSet(ado_Rs, "SELECT * FROM " & strADODB & " WHERE 1=2", ado_Con, 0, 3, 3)

            End If
        Else
            'For SQL server
            blnOk = ARKWECommon.mGlob.OpenDBConnectionEx(ado_Con, strADOdbase)
            If blnOk = True Then
                ' The SQL Server path opens the same empty recordset, through the Ex helpers.
                blngrantDbAdministration = ARKWECommon.mGlob.OpenRecordsetEx(ado_Con, ado_Rs, "SELECT * FROM " & strADODB & " WHERE 1=2")
            End If
        End If

        'Zap the Scan Db table List
        If blnOk = True Then
            'empty the table
            ado_Con.Execute(strSQL, , adExecuteNoRecords)

            ' The delete above runs whenever the connection opened, but the insert also needs the
            ' recordset. If the recordset failed to open, the report is left with no row.
            If blngrantDbAdministration = True Then
                ado_Rs.AddNew()
                ado_Rs("Report Name") = strReportName
                ado_Rs("Host Input Option") = HostInputOption
                ' TaskName is written only when a task is given, so interactive settings are
                ' stored without a task value.
                If Not (mGlob.ISEmpty((strTaskName))) Then
                    ado_Rs("TaskName") = strTaskName
                End If

                ado_Rs("Profile Name") = strProfileName
                ado_Rs("Profile Type") = ProfileType

                ' Update writes the appended row to the table.
                ado_Rs.Update()
                If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
                    ARKWECommon.mGlob.CloseRecordset(ado_Rs, True)
                Else
                    ARKWECommon.mGlob.CloseRecordsetEx(ado_Rs)
                End If

            End If

            If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
                ARKWECommon.mGlob.CloseConnection(ado_Con)
            Else
                ARKWECommon.mGlob.CloseDBConnectionEx(ado_Con)
            End If
        End If

' Execution reaches here both after success and through Resume from LocalError, and the close
' helpers run on both paths.
ExitPoint:
        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            ARKWECommon.mGlob.CloseRecordset(ado_Rs, True)
        Else
            ARKWECommon.mGlob.CloseRecordsetEx(ado_Rs)
        End If

        If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
            ARKWECommon.mGlob.CloseConnection(ado_Con)
        Else
            ARKWECommon.mGlob.CloseDBConnectionEx(ado_Con)
        End If
        Exit Sub

LocalError:
        ' The error is logged under the "mGlob" label with this method's name, and then cleanup
        ' runs.
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetReportHostInputOption")
        Resume ExitPoint
    End Sub

End Class
End Namespace
