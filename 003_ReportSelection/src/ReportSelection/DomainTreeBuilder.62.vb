' Supports report selection with three jobs: emailing a report, resolving a report tab to its
' bracketed SQL table name, and copying a saved computer profile from the SQL back end into the
' local Access profile database. Emailing reads the report name from the calling form and cleans
' it. It then loads the saved SMTP settings and hands the query to a mailer dialog chosen by
' back-end type. The settings are stored again when the dialog returns 0 or 2. The profile copy
' works in two layers: each public copy routine reads one profile's rows from SQL Server by name
' and passes them to a writer that adds them to an Access table only when that table has no row
' for the name yet. Errors in each routine are caught and logged through WriteToLog instead of
' being rethrown.
Imports System.Security.Permissions
Imports VssLic
Imports Microsoft.VisualBasic.Devices
Imports ARKWECommon
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports Pelvera.Windows.Management
Imports Pelvera.DirectoryServices
Imports ARKWECommon.mGlob
Imports Pelvera.ReportServices


Namespace ReportSelection
Partial Module DomainTreeBuilder



    ''' <summary>
    ''' Emails the report behind strQuery through the mailer's dialog. The title comes from
    ''' ObjFrm.ReportName(), called late bound, so ObjFrm must expose that member. Domain, server
    ''' and generation-date headers are added when given, and strDBFullPath is passed to whichever
    ''' dialog is used. The result is blnSaveDetails converted to Boolean: it stays 0, which
    ''' converts to False, unless the handler stores FAILURE.
    ''' </summary>
    Public Function EmailReportViewerDataUpdated(ByVal ObjFrm As Object, ByVal strQuery As String, ByVal strDBFullPath As String, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "", Optional ByVal strHostName As String = "", Optional ByVal isregistryreport As Boolean = False, Optional ByVal IsPermissionReport As Boolean = False, Optional ByVal ReportGeneratedDate As String = Nothing) As Boolean

        Dim oleEmailConnection As OleDb.OleDbConnection = Nothing
        Dim oleEmailDataAdapter As OleDb.OleDbDataAdapter = Nothing
        Dim isConnectionOpened As Boolean = False
        Dim m_strQuery As String = String.Empty
        Dim m_dsEmailData As DataSet = Nothing
        Dim sqlconn As SqlClient.SqlConnection = Nothing
        Dim _daEmailData As SqlClient.SqlDataAdapter = Nothing
        Dim objMailer As Pelvera.DirectoryServices.Mailer
        Dim strReportTitle As String = ""
        Dim arrData() As String = Nothing
        Dim isEvaluation As Boolean
        Dim SMTPServer As String = String.Empty
        Dim FromAddress As String = String.Empty
        Dim blnSaveDetails As Short = 0
        Dim lic As New CommonProject.LicenseInfo
        Dim iRetCode As Integer

        Try
            lic.CheckEval(False, "Windows", "9.0")

            ' A gVssEvalType of 1, read after CheckEval, marks the session as evaluation; this
            ' flag and EvalCount below are what the mailer receives about the license.
            If CommonProject.Valuestore.gVssEvalType = 1 Then
                isEvaluation = True
            Else
                isEvaluation = False
            End If

            ' ReportName is called before the empty-query check, so a form without that member
            ' lands in the handler even when the query is empty.
            strReportTitle = ObjFrm.ReportName()

            ' An empty query leaves without sending anything; the Finally block still runs and
            ' returns blnSaveDetails, which is 0 at this point.
            If ISEmpty(strQuery) = True Then
                Exit Function
            End If

            Cursor.Current = Cursors.WaitCursor
            ' Registry report titles of 50 characters or more are cut to their first 48, so a
            ' 50-character title loses 2 and a 60-character one loses 12; a 49-character title is
            ' kept whole.
            If isregistryreport = True AndAlso strReportTitle.Length >= 50 Then
                WriteToLog(0, "Report name is longer than 50 characters and has been truncated", "ARKWE-Main-mGlob", "cmdSend_Click")
                strReportTitle = strReportTitle.Substring(0, 48)
            End If
            ' These characters are replaced with "_" before the title reaches the mailer, each "<"
            ' and ">" on its own.
            If strReportTitle.Contains("/") = True Or strReportTitle.Contains("\") = True Or strReportTitle.Contains("|") = True Or strReportTitle.Contains("<") = True Or strReportTitle.Contains(">") = True Or strReportTitle.Contains("*") = True Or strReportTitle.Contains("?") = True Or strReportTitle.Contains(":") = True Or strReportTitle.Contains("""") = True Then
                ' For example "Disk C:\Usage?" becomes "Disk C__Usage_".
                strReportTitle = strReportTitle.Replace("/", "_")
                strReportTitle = strReportTitle.Replace("\", "_")
                strReportTitle = strReportTitle.Replace("|", "_")
                strReportTitle = strReportTitle.Replace("<", "_").Replace(">", "_")
                strReportTitle = strReportTitle.Replace("*", "_")
                strReportTitle = strReportTitle.Replace("?", "_")
                strReportTitle = strReportTitle.Replace(":", "_")
                strReportTitle = strReportTitle.Replace("""", "_")
            End If


            ' SMTPServer and FromAddress go to the mailer constructor next, so whatever this call
            ' leaves in them is what the dialog starts from.
            Call GetPreviousSettings(SMTPServer, FromAddress) 'populate previous settings

            Dim EvalCount As Long
            Dim WebSearchCount As String = ""
            WebSearchCount = CommonProject.Valuestore.WindowsEvalLimit
            ' "Unlimited" gives -1, a numeric string such as "500" gives 500, and an empty value
            ' falls back to EVAL_RECORD_COUNT. Any other non-numeric text makes CLng throw, which
            ' lands in the handler and returns FAILURE.
            If WebSearchCount = "Unlimited" Then
                EvalCount = -1
            Else
                If ISEmpty(WebSearchCount) = False Then
                    EvalCount = CLng(WebSearchCount)
                Else
                    EvalCount = EVAL_RECORD_COUNT
                End If
            End If
            ' The mailer receives the underscore-cleaned title; the reassignments below change
            ' only the value used for the Report Name header.
            objMailer = New Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", _
                                                                   "ARKWE", _
                                                                   "9.0", _
                                                                   strReportTitle, _
                                                                   ARKWECommon.mGlob.CurrentPath(""), _
                                                                  ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log"), isEvaluation, EvalCount, SMTPServer, FromAddress)

            ' ":" and "/" were already turned into "_" by the earlier pass, so here "=" is the
            ' character that actually changes, e.g. "Size=Large" becomes "Size-Large".
            strReportTitle = strReportTitle.Replace(":", "-")
            strReportTitle = strReportTitle.Replace("/", "-")
            strReportTitle = strReportTitle.Replace("=", "-")
            objMailer.AddReportHeader("Report Name", strReportTitle)
            ' Generated on, Domain and Server headers are added only for non-empty arguments, in
            ' that order after Report Name.
            If Not String.IsNullOrEmpty(ReportGeneratedDate) _
                Then objMailer.AddReportHeader("Generated on", ReportGeneratedDate)

            If Not String.IsNullOrEmpty(strDomainName) Then
                objMailer.AddReportHeader("Domain ", strDomainName)
            End If
            If Not String.IsNullOrEmpty(strHostName) Then
                objMailer.AddReportHeader("Server ", strHostName)
            End If

            ' The back-end type picks the dialog. The MDB variant gets the query and file path,
            ' while the SQL variant also gets the auth mode, server name and credentials held by
            ' ADConnectionManager. Both receive the license type as their last argument.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                iRetCode = objMailer.ShowEmailDialogForMDB(strQuery, strDBFullPath, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", Nothing, ARKWECommon.mGlob.gstrLicenseType)
            Else
                iRetCode = objMailer.ShowEmailDialog(strQuery, ARKWECommon.ADConnectionManager.CurrentAuthMode, strDBFullPath, ARKWECommon.ADConnectionManager.SQLServerName, ARKWECommon.ADConnectionManager.SQLServerUserName, ARKWECommon.ADConnectionManager.SQLServerUserPassword, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", ARKWECommon.mGlob.gstrLicenseType)
            End If

            ' Settings are saved only when the dialog returns 0 or 2 and the mailer ends with a
            ' non-empty From address; any other return code leaves the stored settings as they
            ' were.
            If (iRetCode = 2 Or iRetCode = 0) AndAlso Not String.IsNullOrEmpty(objMailer.FromAddress) Then
                Call StoreConfigSettings(objMailer.SMTPServerName, objMailer.FromAddress) 'save email settings
            End If
        Catch ex As Exception
            ' Logged under the name EmailReportViewerDataExUpdated; FAILURE is then stored so that
            ' the Finally block returns it.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "EmailReportViewerDataExUpdated")
            blnSaveDetails = FAILURE

        Finally
            objMailer = Nothing
            ' The result is assigned in Finally, so the early Exit Function, the normal end and
            ' the exception path all return blnSaveDetails.
            EmailReportViewerDataUpdated = blnSaveDetails
            m_dsEmailData = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Maps a resource group and a tab caption to a one-element array holding "[" +
    ''' GetSQLTablesPrefixName(group, TimeStampName) + table name + "]". A group that matches no
    ''' case returns Nothing.
    ''' </summary>
    Public ReadOnly Property GetWMITables(ByVal resourcename As String, ByVal tabname As String, ByVal TimeStampName As String) As String()
        Get
            ' Any run-time error jumps to ErrHand, logs and returns Nothing. This includes calling
            ' Clone while resourcetable is still Nothing because the caption matched no inner
            ' case.
            On Error GoTo ErrHand
            Dim resourcetable() As String = Nothing
            ' Name is the text after the first "-" in tabname, so "Hardware-Processors" gives
            ' "Processors". With no "-", InStr returns 0, Mid starts at 1 and the whole caption is
            ' used.
            Dim Name As String = Mid(tabname, InStr(tabname, "-") + 1)

            Select Case resourcename
                Case "NetworkConfigurations"
                    Select Case Name
                        Case "IP Configuration"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("NetworkConfigurations", TimeStampName) & "tblIPConfiguration]"
                        Case "Login Profiles"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("NetworkConfigurations", TimeStampName) & "tblLoginProfiles]"
                        Case "Network Adapters"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("NetworkConfigurations", TimeStampName) & "tblNetworkAdapter]"
                        Case "Network Protocols"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("NetworkConfigurations", TimeStampName) & "tblNetworkProtocols]"
                    End Select
                    ' Clone hands back a copy of the array rather than the local array itself.
                    Return resourcetable.Clone
                Case "OSInfos"
                    Select Case Name
                        Case "Operating System Configuration"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("OSInfos", TimeStampName) & "tblOperatingSystemConfiguration]"
                        Case "Hot Fixes"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("OSInfos", TimeStampName) & "tblHotFixes]"
                    End Select

                    Return resourcetable.Clone
                Case "PrinterInfos"
                    Select Case Name
                        Case "Printers"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("PrinterInfos", TimeStampName) & "tblPrinters]"
                    End Select
                    Return resourcetable.Clone
                Case "HardwareInfos"
                    Select Case Name
                        Case "Summary"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", TimeStampName) & "tblHardwareSummary]"
                        Case "BIOS Info"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", TimeStampName) & "tblBIOSInfo]"
                        Case "Processors"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", TimeStampName) & "tblProcessors]"
                        Case "Physical Memory"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", TimeStampName) & "tblPhysicalMemory]"
                        Case "Disk Drives"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", TimeStampName) & "tblDiskDrives]"
                    End Select
                    Return resourcetable.Clone
                Case "IEConfigurations"
                    Select Case Name
                        Case "Summary"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("IEConfigurations", TimeStampName) & "tblIESummary]"
                    End Select
                    Return resourcetable.Clone
                Case "DisplayConfigurations"
                    Select Case Name
                        Case "Monitor Info"
                            ReDim resourcetable(0)
                            ' Display tables pass an empty timestamp to the prefix call and return
                            ' the array itself. An unmatched display caption falls out of the
                            ' Select to Exit Property and returns Nothing without logging.
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("DisplayConfigurations", "") & "tblMonitorInfo]"
                            Return resourcetable
                        Case "Video Adapter Info"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("DisplayConfigurations", "") & "tblVideoAdapterInfo]"
                            Return resourcetable
                    End Select
                Case "ComputerStatusInfos"
                    Select Case Name
                        Case "Summary"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("ComputerStatusInfos", TimeStampName) & "tblCurrentStatus]"
                    End Select
                    Return resourcetable.Clone
                Case "EnvironmentInfos"
                    Select Case Name
                        Case "Summary"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("EnvironmentInfos", TimeStampName) & "tblEnvironmentInfo]"
                    End Select
                    Return resourcetable.Clone
                Case "Inventory Summary"
                    Select Case Name
                        Case "System software info"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("PrinterInfos", TimeStampName) & "tblInventorySoftwareReports]"
                        Case "System hardware info"
                            ReDim resourcetable(0)
                            resourcetable(0) = "[" & GetSQLTablesPrefixName("PrinterInfos", TimeStampName) & "tblHardwareSummary]"
                    End Select
                    Return resourcetable.Clone
            End Select

            ' Reached for a resource name that matches no case, and for an unmatched display
            ' caption; the property then returns Nothing.
            Exit Property
ErrHand:
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetWMITables")
        End Get
    End Property

    ' this function is used to copy comp saved profile details to comp saved db.
    Public Function CopyComputerSavedProfileDetails(ByVal Profilename As String)
        ' Reads the rows of the SQL table SCPRCOMPtblSavedProfileDetails for one profile name and
        ' passes them to CopyComputerSavedProfileDetailsToMdb for tblSavedProfileDetails. The
        ' function declares no type and assigns no result, so callers receive Nothing.
        Dim sqlconn As SqlClient.SqlConnection = Nothing
        Dim _currRow As Object = Nothing
        Dim isTableExist As Boolean = False
        Dim isConnectionOpen As Boolean = False
        Dim DBName As String = String.Empty
        Dim DTScprcompSavedProfiles As New DataTable
        Dim _drCurre As DataRow = Nothing
        Dim Lpc_ProfileName As DataColumn = New DataColumn("Profile Name", System.Type.GetType("System.String"))
        Dim Lpc_ProfileType As DataColumn = New DataColumn("Profile Type", System.Type.GetType("System.Int32"))
        Dim Lpc_OsTypeMask As DataColumn = New DataColumn("OS Type Mask", System.Type.GetType("System.Int32"))
        Dim Lpc_DomainName As DataColumn = New DataColumn("DomainName", System.Type.GetType("System.String"))
        Dim Lpc_HostName As DataColumn = New DataColumn("Host Name", System.Type.GetType("System.String"))
        Dim Lpc_IpAddress As DataColumn = New DataColumn("IP Address", System.Type.GetType("System.String"))
        Dim Lpc_DataSource As DataColumn = New DataColumn("Data Source", System.Type.GetType("System.String"))

        Try
            DTScprcompSavedProfiles.Columns.Add(Lpc_ProfileName)
            DTScprcompSavedProfiles.Columns.Add(Lpc_ProfileType)
            DTScprcompSavedProfiles.Columns.Add(Lpc_OsTypeMask)
            DTScprcompSavedProfiles.Columns.Add(Lpc_DomainName)
            DTScprcompSavedProfiles.Columns.Add(Lpc_HostName)
            DTScprcompSavedProfiles.Columns.Add(Lpc_IpAddress)
            DTScprcompSavedProfiles.Columns.Add(Lpc_DataSource)

            ' Copy the contents of the sql prof detail table  to access table
            If ADConnectionManager.BackEndDatabaseBackUp = DomainTreeBuilder.DatabaseType.SQL Then
                ' This routine checks BackEndDatabaseBackUp, whereas CopyComputerSavedProfiles
                ' checks BackEndDatabase; with any other back end nothing is read or copied.
                DBName = ADConnectionManager.GetSQLDBName

                Dim strsql As String = "[" & DBName & "].[dbo].[" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfileDetails]"
                ' Single quotes in the profile name are doubled inside the literal, so "Lab's PCs"
                ' is sent as 'Lab''s PCs'.
                Dim strquery As String = "SELECT * FROM " & strsql & " where [Profile Name]='" & Replace(Profilename, "'", "''") & "'"

                ' The result of OpenSQLConnection gates the query and the close here, and the
                ' catch block uses the same flag to decide whether a close is needed.
                isTableExist = OpenSQLConnection(sqlconn, ADConnectionManager.GetSQLDBName())
                If isTableExist = True Then
                    DTScprcompSavedProfiles = OpenDataTableWithQuery(strquery, sqlconn, "")

                    ' A Nothing table or zero rows means nothing is copied, but the connection is
                    ' still closed.
                    If Not DTScprcompSavedProfiles Is Nothing Then
                        If DTScprcompSavedProfiles.Rows.Count > 0 Then
                            CopyComputerSavedProfileDetailsToMdb(DTScprcompSavedProfiles, "tblSavedProfileDetails", Profilename)
                        End If
                    End If
                    ' The connection is closed only on the path where it was opened. An exception
                    ' skips this call and the handler below closes it instead.
                    CloseSQLConnection(sqlconn, False)
                End If
            End If
            ' Exit Function inside Try still runs the Finally block.
            Exit Function
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CopyComputerSavedProfileDetails")
            If isTableExist = True Then CloseSQLConnection(sqlconn, False)
        Finally
            sqlconn = Nothing
            _currRow = Nothing
            isConnectionOpen = False
            isTableExist = False
            DTScprcompSavedProfiles = Nothing
            DBName = Nothing
            _drCurre = Nothing
            Lpc_ProfileName = Nothing
            Lpc_ProfileType = Nothing
            Lpc_OsTypeMask = Nothing
            Lpc_DomainName = Nothing
            Lpc_HostName = Nothing
            Lpc_IpAddress = Nothing
            Lpc_DataSource = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Follows the same flow as CopyComputerSavedProfileDetails, but for SCPRCOMPtblSavedProfiles
    ''' and gated on BackEndDatabase. The rows go to CopyProfilesToMdb for tblSavedProfiles, and the
    ''' function likewise returns Nothing.
    ''' </summary>
    Public Function CopyComputerSavedProfiles(ByVal Profilename As String)
        Dim sqlconn As SqlClient.SqlConnection = Nothing
        Dim _currRow As Object = Nothing
        Dim isTableExist As Boolean = False
        Dim isConnectionOpen As Boolean = False
        Dim DBName As String = String.Empty
        Dim strCompAssTimeStamp As String = String.Empty
        Dim DTScprcompSavedProfiles As New DataTable
        Dim _drCurre As DataRow = Nothing
        Dim LpcColProfileName As DataColumn = New DataColumn("Profile Name", System.Type.GetType("System.String"))
        Dim LpcColProfileType As DataColumn = New DataColumn("Profile Type", System.Type.GetType("System.Int32"))
        Dim LpcColVersion As DataColumn = New DataColumn("Version", System.Type.GetType("System.String"))
        Dim LpcColObsolete As DataColumn = New DataColumn("Obsolete", System.Type.GetType("System.Boolean"))

        Try
            DTScprcompSavedProfiles.Columns.Add(LpcColProfileName)
            DTScprcompSavedProfiles.Columns.Add(LpcColProfileType)
            DTScprcompSavedProfiles.Columns.Add(LpcColVersion)
            DTScprcompSavedProfiles.Columns.Add(LpcColObsolete)

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                DBName = ADConnectionManager.GetSQLDBName

                Dim strsql As String = "[" & DBName & "] . [dbo].[" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfiles]"
                Dim strquery As String = "SELECT * FROM " & strsql & " where [Profile Name]='" & Replace(Profilename, "'", "''") & "'"

                isTableExist = OpenSQLConnection(sqlconn, ADConnectionManager.GetSQLDBName())
                If isTableExist = True Then
                    DTScprcompSavedProfiles = OpenDataTableWithQuery(strquery, sqlconn, "")
                    If Not DTScprcompSavedProfiles Is Nothing Then
                        If DTScprcompSavedProfiles.Rows.Count > 0 Then
                            ' CopyProfilesToMdb reads the first four columns by position, so the
                            ' SQL table's columns must begin Profile Name, Profile Type, Version,
                            ' Obsolete in that order.
                            CopyProfilesToMdb(DTScprcompSavedProfiles, "tblSavedProfiles", Profilename)
                        End If
                    End If
                    CloseSQLConnection(sqlconn, False)
                End If
            End If
            Exit Function
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CopyComputerSavedProfiles")
            ' The connection is closed here only if OpenSQLConnection succeeded before the
            ' exception.
            If isTableExist = True Then CloseSQLConnection(sqlconn, False)
        Finally
            sqlconn = Nothing
            _currRow = Nothing
            isConnectionOpen = False
            isTableExist = False
            DTScprcompSavedProfiles = Nothing
            DBName = Nothing
            strCompAssTimeStamp = Nothing
            _drCurre = Nothing
            LpcColProfileName = Nothing
            LpcColProfileType = Nothing
            LpcColVersion = Nothing
            LpcColObsolete = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts the rows of dt into the Access table TableName in the enterprise profile database,
    ''' but only when that table holds no row with the same Profile Name. An existing profile is
    ''' neither updated nor duplicated.
    ''' </summary>
    Private Sub CopyProfilesToMdb(ByVal dt As DataTable, ByVal TableName As String, ByVal Profilename As String)

        Dim ADOConnAccess As Object = Nothing
        Dim ADORecordSet As Object = Nothing
        Dim AccessConnection As Boolean = False
        Dim StrSql As String
        Dim blnSavedProfileTableExist As Boolean = False
        Dim item_count As Integer = 0
        Dim DBFileName As String = String.Empty

        Try
            ' check if the tables are exist in mdb db.
            DBFileName = ARKWECommon.mGlob.CurrentPath(ENTERPRISE_PROFILE_DB_NAME)

            Dim strQuery As String = "SELECT Count(*) FROM " & TableName & " where [Profile Name]='" & Replace(Profilename, "'", "''") & "'"
            ' The count uses a short-lived Jet 4.0 OleDb connection, which the Using block
            ' disposes before the ADODB connection is opened for writing.
            Using cn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBFileName)
                cn.Open()
                Dim _commd As New OleDb.OleDbCommand(strQuery, cn)
                ' ExecuteScalar's Object result converts implicitly to Integer. It is 0 for a new
                ' profile, which leads to the insert, and 1 or more for an existing one, which
                ' skips it.
                item_count = _commd.ExecuteScalar
            End Using
            If item_count = 0 Then
                ADOConnAccess = CreateObject("ADODB.Connection")
                AccessConnection = OpenConnection(ADOConnAccess, DBFileName)


                ADORecordSet = CreateObject("ADODB.Recordset")
                ' The 1=2 filter opens an empty recordset that still carries the table's fields,
                ' so AddNew can build rows without loading existing data.
                StrSql = "SELECT * FROM " & TableName & " where 1=2"
                ' If the recordset fails to open, no rows are added, but it is still closed after
                ' this block.
                If OpenRecordSet(ADORecordSet, StrSql, ADOConnAccess, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient) = True Then

                    For i As Integer = 0 To dt.Rows.Count - 1
                        ADORecordSet.AddNew()
                        ' Values are taken from positions 0 to 3 of each source row and written to
                        ' the Access fields by name.
                        ADORecordSet("Profile Name") = dt.Rows(i).ItemArray(0)
                        ADORecordSet("Profile Type") = dt.Rows(i).ItemArray(1)
                        ADORecordSet("Version") = dt.Rows(i).ItemArray(2)
                        ADORecordSet("Obsolete") = dt.Rows(i).ItemArray(3)

                        ' Update commits each new row before the next AddNew starts another.
                        ADORecordSet.Update()
                    Next i
                End If
                CloseRecordset(ADORecordSet)
            End If
            ' Reached on both branches; when the profile already existed, ADOConnAccess was never
            ' created and is still Nothing here.
            CloseConnection(ADOConnAccess)
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CopyComputerSavedProfilestoMDB")
            ' The recordset is closed only if it was created before the failure.
            If ADORecordSet IsNot Nothing Then CloseRecordset(ADORecordSet)
            CloseConnection(ADOConnAccess)
        Finally
            ADOConnAccess = Nothing
            AccessConnection = False
        End Try
    End Sub

End Module
End Namespace
