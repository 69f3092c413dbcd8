' Reads domain settings and domain lists from the back-end store, which is an Access file or a SQL
' Server database depending on ADConnectionManager.BackEndDatabase. Each function first picks a
' table name and connection string for that back end, then opens a forward-only ADO recordset,
' reads rows and closes the recordset and connection on every exit path. GetDomainScanOption
' returns one stored value for a domain, and GetComputerListForScanProfile hands its work to a
' ScanProfile object. GetDomainsForBrowserService and GetDomains share the same setup: an optional
' wipe of the domain and server tables, then a rebuild through GetDomainList when the domain table
' has no rows. After that setup the first fills a string list and the second fills a TreeView.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Pelvera.Hyper_V.Windows.Management.Common
Imports Pelvera.Hyper_V.Common
Imports Pelvera.Hyper_V.Windows.Management
Imports Pelvera.Hyper_V.DomainScanner
Imports System.Collections.Generic
Partial Public Module mGlob

    ''' <summary>
    ''' Returns the "Scan Option" field of the first tblDomainScanOption row matching the domain,
    ''' narrowed by task name and report name when those are non-empty. It returns 0 when no row
    ''' matches, when the connection or recordset fails to open, or when any error is raised. Both
    ''' values of blnFromSchedule select the same table in the "Schedule" database.
    ''' </summary>
    Public Function GetDomainScanOption(ByRef strDomainName As String, Optional ByRef strReport As String = "", Optional ByVal strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False) As Int16
        ' Any error is logged at ErrEsc and control resumes at ErrHandler, which returns whatever
        ' IntScanOption holds at that moment and runs cleanup.
        On Error GoTo ErrEsc

        Dim ObjCon As Object
        Dim ObjRs As Object

        Dim IntScanOption As Int16
        Dim strConStr As String
        Dim strSQL As String
        Dim strTableName As String
        Dim blnOpenStatus As Boolean
        Dim blnStatus As Boolean
        Dim strDataBase As String = String.Empty
        ObjCon = Nothing
        ObjRs = Nothing
        blnOpenStatus = False
        blnStatus = False

        ' On Access the table name is bare. On SQL Server it is bracketed and prefixed with
        ' GetSQLTablesName followed by the "Schedule" table resource name, giving the form [prefix
        ' + resource + tblDomainScanOption].
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then

            If blnFromSchedule = True Then

                strTableName = "tblDomainScanOption"
                strConStr = GObj_DataHandler.DbName("Schedule")
            Else

                strTableName = "tblDomainScanOption"
                strConStr = GObj_DataHandler.DbName("Schedule")

            End If
        Else
            If blnFromSchedule = True Then
                strDataBase = GObj_DataHandler.GetTableResName("Schedule")
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strDataBase & "tblDomainScanOption]"
                strConStr = GObj_DataHandler.SingleSQLDbName("Schedule")
            Else
                strDataBase = GObj_DataHandler.GetTableResName("Schedule")
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strDataBase & "tblDomainScanOption]"
                strConStr = GObj_DataHandler.SingleSQLDbName("Schedule")

            End If

        End If

        ' strSQL holds only the WHERE clause, and "Select * from" plus the table name is prepended
        ' when the query runs. For example, domain corp, an empty task and report R1 give " where
        ' DomainName = " plus the quoted corp, then " And [Report Name] = " plus the quoted R1.
        strSQL = " where DomainName = " & Hyper_V_Suite_Common.mGlob.Quotes(strDomainName)
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) = False Then
            strSQL = strSQL & " And [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        End If
        If Hyper_V_Suite_Common.mGlob.ISEmpty(strReport) = False Then
            strSQL = strSQL & " And [Report Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strReport)
        End If
        'Calling DB...

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
            ' The Access path creates late-bound ADODB objects here and opens the recordset
            ' forward-only, read-only and client-side. The SQL Server path instead passes ObjRs,
            ' still Nothing, to OpenRecordsetEx.
            ObjCon = CreateObject("ADODB.Connection")
            blnOpenStatus = (mGloblive.OpenConnection(ObjCon, strConStr))
            If (blnOpenStatus) Then

                ObjRs = CreateObject("ADODB.Recordset")

                blnStatus = Hyper_V_Suite_Common.mGlob.OpenRecordSet(ObjRs, "Select * from " & _
                          strTableName & strSQL, ObjCon, _
                          Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, _
                          Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, _
                          Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

            End If
        Else
            blnOpenStatus = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(ObjCon, strConStr)
            If blnOpenStatus Then

                blnStatus = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(ObjCon, ObjRs, "Select * from " & strTableName & strSQL)

            End If
        End If
        ' Set before the result checks, so every path that does not read a row returns 0.
        IntScanOption = 0

        If blnOpenStatus Then
            If blnStatus = True Then
                ' Only the current first row is read, so if several rows match (for example, when
                ' no task or report filter is given) the first row the query yields decides the
                ' result.
                If Not ObjRs.EOF Then

                    ' With Option Strict Off the field converts implicitly to Int16. A DBNull
                    ' value or one outside the Int16 range raises an error, which goes to ErrEsc
                    ' and ends with 0 returned.
                    IntScanOption = ObjRs("Scan Option").Value
                End If
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(ObjRs, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(ObjRs)
                End If

            End If
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(ObjCon)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(ObjCon)
            End If

        End If
' Reached on normal completion as well as after an error. The return value is set first, and then
' the close helpers run again on both paths, including when the objects were never opened.
ErrHandler:
        GetDomainScanOption = IntScanOption

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(ObjRs, True)
            Hyper_V_Suite_Common.mGlob.CloseConnection(ObjCon)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(ObjRs)
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(ObjCon)
        End If
        Exit Function

ErrEsc:

        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainScanOption")
        ' Resume clears the error state and continues at the cleanup and return block.
        Resume ErrHandler


    End Function

    ''' <summary>
    ''' Creates a ScanProfile, initializes it, and only when initialization succeeds asks it to fill
    ''' varComputerList and varEntriesRead for the profile and domain. It returns that call's
    ''' Boolean result, or False when initialization fails or an error is logged.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, _
                                                   ByVal strDomainName As String, _
                                                   ByRef varComputerList As Object, _
                                                   ByRef varEntriesRead As Object) As Boolean
        On Error GoTo ErrEsc
        Dim ObjScanProfile As Hyper_V_Suite_DomainScanner.ScanProfile
        Dim blnStatus As Boolean
        blnStatus = False

        ObjScanProfile = New Hyper_V_Suite_DomainScanner.ScanProfile

        With ObjScanProfile

            ' Initialize receives the CurrentPath result with no file name, the path of the error
            ' log file and the string "2.0"; a False result skips the lookup entirely.
            If .Initialize(Hyper_V_Suite_Common.mGlob.CurrentPath(vbNullString, True), _
                 Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), "2.0") Then
                blnStatus = ObjScanProfile.GetProfileComputerList(strProfileName, strDomainName, _
                        varComputerList, varEntriesRead)

            End If

        End With

ErrHandler:
        ' The reference is dropped on both the normal and the error path before the status is
        ' returned.
        ObjScanProfile = Nothing
        GetComputerListForScanProfile = blnStatus
        Exit Function
ErrEsc:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "GetComputerListForScanProfile")
        Resume ErrHandler
    End Function


    ''' <summary>
    ''' Appends domain names from the domain table to the caller's Domains list without clearing it
    ''' first, so calling twice with the same list adds every name twice. AB_Forced empties the
    ''' domain and server tables first, so the emptiness check below triggers a rebuild.
    ''' AStr_SelPict only decides whether that rebuild updates TreeLastRefreshed.
    ''' </summary>
    Public Function GetDomainsForBrowserService(ByRef Domains As List(Of String), _
         Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
        Dim ObjCon As Object
        Dim ObjRs As Object
        Dim strSQl As String = String.Empty

        Dim ANodValue As Object
        Dim strConStr As Object
        Dim blnStatus, blnOpenStatus, blnConnStatus As Boolean
        Dim 数据库连接 As Boolean
        ANodValue = Nothing
        strConStr = Nothing

        blnOpenStatus = False
        blnStatus = False
        数据库连接 = True
        Try
            ' A forced refresh wipes tblDomains and tblServers in HyperVMain.lst on Access, or the
            ' MainDB domain and server tables on SQL Server, before the table is checked for data.
            If AB_Forced = True Then

                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                    Hyper_V_Suite_Common.mGlob.Zap("tblDomains", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                    Hyper_V_Suite_Common.mGlob.Zap("tblServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                    strSQl = HYPERV_MDB_DOMAIN_QUERY
                Else
                    ' For a back end that is neither Access nor SQL Server, strSQl stays empty, no
                    ' connection is opened and the read loop is skipped.
                    If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName, "")
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName, "")
                        strSQl = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If

                End If
            Else

                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                    strSQl = HYPERV_MDB_DOMAIN_QUERY
                Else
                    If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then
                        strSQl = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If

                End If

            End If

            '指定'HyperVMain.lst'是DB文件的路径
                ' HasData is given the SQL Server database name or the HyperVMain.lst path,
                ' depending on the back end. When the domain table is empty, GetDomainList
                ' repopulates it before it is read below.
                If Hyper_V_Suite_Common.mGlob.HasData(strSQl, IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer, ADConnectionManager.GetSQLDBName, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))) = False Then

                    ' Only the "greencomputer" picture name stamps TreeLastRefreshed with the
                    ' current time, and only when a rebuild is about to run.
                    If AStr_SelPict = "greencomputer" Then
                        Hyper_V_Suite_Common.mGlob.TreeLastRefreshed = Now
                    End If

                    ' GetDomainList receives the HyperVMain.lst path on both back ends.
                    ARKWECommon.Utilities.GetDomainList(Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))

                End If

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then

                ObjCon = CreateObject("ADODB.Connection")

                ObjRs = CreateObject("ADODB.Recordset")

                ' On Access the recordset runs HYPERV_MDB_DOMAIN_QUERY directly, which is the same
                ' text strSQl holds on this back end.
                blnOpenStatus = (mGloblive.OpenConnection(ObjCon, GObj_DataHandler.DbName("DomainList")))

                If (blnOpenStatus) Then

                    blnStatus = Hyper_V_Suite_Common.mGlob.OpenRecordSet(ObjRs, HYPERV_MDB_DOMAIN_QUERY, ObjCon, _
                          Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, _
                          Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, _
                          Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

                End If

            Else
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then

                    blnOpenStatus = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(ObjCon, GObj_DataHandler.SingleSQLDbName("DomainList"))

                    If blnOpenStatus Then
                        blnStatus = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(ObjCon, ObjRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
                    End If

                End If

            End If

            If blnOpenStatus Then

                If blnStatus = True Then

                    ' SQL Server rows are read from the "DomainName" column and Access rows from
                    ' "Domain Name". DBNull names are skipped, and names are added without any
                    ' duplicate check.
                    While Not ObjRs.EOF
                        If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then
                            If Not IsDBNull(ObjRs("DomainName").Value) Then
                                Domains.Add(ObjRs("DomainName").Value)
                            End If
                        Else


                            If Not IsDBNull(ObjRs("Domain Name").Value) Then
                                Domains.Add(ObjRs("Domain Name").Value)
                            End If
                        End If
                        ObjRs.MoveNext()
                    End While
                End If

            End If
        Catch ex As Exception

            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")

        Finally
            ' Cleanup runs on success, failure and exception alike, and matches the close helpers
            ' to the back end used to open the objects.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(ObjRs, True)
                Hyper_V_Suite_Common.mGlob.CloseConnection(ObjCon)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(ObjRs)
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(ObjCon)
            End If
        End Try

        ' The returned flag is set to True at the start and not reassigned, so the outcome of the
        ' read shows only in the Domains list and the log.
        Return 数据库连接

    End Function


    ''' <summary>
    ''' Performs the same wipe, emptiness check and rebuild as GetDomainsForBrowserService, then
    ''' turns each domain row into a TreeView node using AStr_SelPict as its image. With ABWithRoot
    ''' the domains go under ATree.Nodes(0), which must already exist. Otherwise they are added at
    ''' the top level. When ABOnlyDomains is False, each domain node gets a "Searching computers..."
    ''' child, and on frmChooseComputers its key is changed to "D" plus the domain name.
    ''' </summary>
    Public Function GetDomains(ByRef ATree As System.Windows.Forms.TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, _
    ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean


        '===============================================
        ' Purpose : Gets the domain names from the DB.  If it is a new MDB
        '           file, this function creates the domain list.
        '
        'parameters  ABOnlyDomains = when set true only the domains names are
        '                           inserted in the tree
        '===============================================
        Dim ObjCon As Object
        Dim ObjRs As Object
        ' Starts as a detached node and is replaced each row by the node that was added or found.
        Dim NodValue As System.Windows.Forms.TreeNode
        Dim strSQl As String = String.Empty

        Dim ANodValue As Object
        Dim strConStr As Object
        Dim blnStatus, blnOpenStatus, blnConnStatus As Boolean
        Dim 数据库连接 As Boolean
        NodValue = New System.Windows.Forms.TreeNode
        ANodValue = Nothing
        strConStr = Nothing

        blnOpenStatus = False
        blnStatus = False
        数据库连接 = True
        Try
            If ABForced = True Then

                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                    Hyper_V_Suite_Common.mGlob.Zap("tblDomains", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                    Hyper_V_Suite_Common.mGlob.Zap("tblServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                    strSQl = HYPERV_MDB_DOMAIN_QUERY
                Else
                    If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName, "")
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName, "")
                        strSQl = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If

                End If
            Else

                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                    strSQl = HYPERV_MDB_DOMAIN_QUERY
                Else
                    If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then
                        strSQl = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If

                End If

            End If

            '指定'HyperVMain.lst'是DB文件的路径
                If Hyper_V_Suite_Common.mGlob.HasData(strSQl, IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer, ADConnectionManager.GetSQLDBName, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))) = False Then

                    If AStr_SelPict = "greencomputer" Then
                        Hyper_V_Suite_Common.mGlob.TreeLastRefreshed = Now
                    End If

                    ARKWECommon.Utilities.GetDomainList(Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))

                End If

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then

                ObjCon = CreateObject("ADODB.Connection")

                ObjRs = CreateObject("ADODB.Recordset")

                blnOpenStatus = (mGloblive.OpenConnection(ObjCon, GObj_DataHandler.DbName("DomainList")))

                If (blnOpenStatus) Then

                    blnStatus = Hyper_V_Suite_Common.mGlob.OpenRecordSet(ObjRs, HYPERV_MDB_DOMAIN_QUERY, ObjCon, _
                          Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, _
                          Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, _
                          Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

                End If

            Else
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQLServer Then

                    blnOpenStatus = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(ObjCon, GObj_DataHandler.SingleSQLDbName("DomainList"))

                    If blnOpenStatus Then
                        blnStatus = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(ObjCon, ObjRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
                    End If

                End If

            End If

            ' Name and add as the roots of the tree

            If blnOpenStatus Then

                If blnStatus = True Then

                    While Not ObjRs.EOF
                        'set the domains as the roots of the tree
                        If ABWithRoot = True Then
                            ' A node is added only if no child has the domain name as its key and,
                            ' when child placeholders are in use on frmChooseComputers, none has
                            ' the "D" form either. For example, on the first call domain corp is
                            ' added with key corp and then renamed Dcorp below. On a later call
                            ' ContainsKey("corp") is False but ContainsKey("Dcorp") is True, so
                            ' the Else branch runs.
                            If Not ATree.Nodes(0).Nodes.ContainsKey(ObjRs("Domain Name").Value) AndAlso _
                               Not (ABOnlyDomains = False AndAlso ATree.FindForm() IsNot Nothing AndAlso ATree.FindForm().Name = "frmChooseComputers" AndAlso _
                                    ATree.Nodes(0).Nodes.ContainsKey("D" & ObjRs("Domain Name").Value)) Then
                                NodValue = ATree.Nodes(0).Nodes.Add(ObjRs("Domain Name").Value, ObjRs("Domain Name").Value, AStr_SelPict, AStr_SelPict)
                            Else
                                ' Reuses the existing child by looking it up with the plain domain
                                ' name as its key.
                                NodValue = ATree.Nodes(0).Nodes(CStr(ObjRs("Domain Name").Value))
                            End If
                        Else

                            ' Top-level nodes are added with an empty key and get their key below.
                            ' This test finds a repeat where that later step set the key to the
                            ' domain name, or to its "D" form on frmChooseComputers.
                            If Not ATree.Nodes.ContainsKey(ObjRs("Domain Name").Value) AndAlso _
                               Not (ABOnlyDomains = False AndAlso ATree.FindForm() IsNot Nothing AndAlso ATree.FindForm().Name = "frmChooseComputers" AndAlso _
                                    ATree.Nodes.ContainsKey("D" & ObjRs("Domain Name").Value)) Then
                                ' The empty key is replaced by the name step below when
                                ' ABOnlyDomains is True, or when the form is frmChooseComputers.
                                NodValue = ATree.Nodes.Add("", ObjRs("Domain Name").Value, AStr_SelPict, AStr_SelPict)
                            Else
                                ' Reuses the existing top-level node by looking it up with the
                                ' plain domain name as its key.
                                NodValue = ATree.Nodes(CStr(ObjRs("Domain Name").Value))
                            End If
                        End If
                        ' The placeholder child is added only once per domain node, because its
                        ' key is checked first, so repeated calls do not stack placeholders.
                        If ABOnlyDomains = False Then
                            'This key is added to show the viewer that name for a computer to be searched
                            'is pending...doesnt show any night if the entry is to be added later
                            If Not NodValue.Nodes.ContainsKey("Searching computers...") Then
                                NodValue.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                            End If
                            ' On frmChooseComputers the key becomes "D" plus the visible text, for
                            ' example Dcorp. The repeat tests above check for this form.
                            If ATree.FindForm().Name = "frmChooseComputers" Then
                                NodValue.Name = "D" & NodValue.Text
                            End If
                        Else
                            ' With only domain names shown, the key matches the visible text, so
                            ' the key lookups above find the node on a later call.
                            NodValue.Name = NodValue.Text
                        End If

                        ' Advances the forward-only cursor; without this the loop would repeat the
                        ' first row forever.
                        ObjRs.MoveNext()

                    End While

                End If

            End If

        Catch ex As Exception

            ' Exceptions, including one from a missing root node when ABWithRoot is True, are
            ' logged here and the method still returns normally.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")

        Finally
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.AccessDB Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(ObjRs, True)
                Hyper_V_Suite_Common.mGlob.CloseConnection(ObjCon)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(ObjRs)
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(ObjCon)
            End If
        End Try

        ' This flag is also set to True once and returned unchanged, so callers see the result
        ' only through the nodes added to ATree.
        Return 数据库连接
    End Function

End Module
