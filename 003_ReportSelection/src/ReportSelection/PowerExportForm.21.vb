' Validates e-mail addresses typed into rich text boxes and keeps the report-selection controls of
' this form in step with the user's choices. Addresses without an "@" are resolved through a
' directory lookup object, and every address then passes through IsValidMailAddress. Three option
' radios and the profile combo boxes decide which buttons are enabled and whether cmdNext may be
' used. A chosen profile's hosts are written to a temporary table, and account rows are loaded
' into a grid. ADConnectionManager.BackEndDatabase picks the data path: 0 uses the ADODB and OLE
' DB helpers, and 1 uses the "Ex" helpers and SqlClient with a table-name prefix.
Imports VB = Microsoft.VisualBasic
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Collections.Generic
Imports System.Data

Namespace ReportSelection
Partial Friend Class PowerExportForm
	Inherits System.Windows.Forms.Form
	
#Region "E-mail Validation Functions"
    Public Function GetAndValidateEmailAddress(ByVal ToTextBox As System.Windows.Forms.RichTextBox, ByRef strToAddress As String) As Boolean
        Dim Result As Boolean
        Result = False
        Dim arrToAddress() As String
        arrToAddress = New String() {}
        Dim i As Integer
        Dim DomainEnumerator As Pelvera.DirectoryServices.ActiveDirectory
        Try
            ' Blank or whitespace-only input skips both loops' work: arrToAddress stays empty and
            ' the result stays False.
            If Not String.IsNullOrEmpty(ToTextBox.Text.Trim()) Then
                arrToAddress = ToTextBox.Text.Split(";"c)
                For i = 0 To arrToAddress.GetUpperBound(0)
                    If Not String.IsNullOrEmpty(arrToAddress(i)) Then
                        If arrToAddress(i).Contains("@") Then
                            strToAddress = arrToAddress(i).Trim()
                        Else
                            ' A fresh lookup object is built for every name that lacks "@",
                            ' passing the error log path from mGlob.CurrentPath.
                            DomainEnumerator = New Pelvera.DirectoryServices.ActiveDirectory("Admin Report Kit for Windows Enterprise", "ARKWE", mGlob.CurrentPath("ARKWEErrorLog.Log", True))
                            DomainEnumerator.GetEMailAddressForADObjects(arrToAddress(i).Trim(), strToAddress)
                        End If
                        ' strToAddress doubles as the per-entry scratch value here and is reset
                        ' before the join below.
                        arrToAddress(i) = strToAddress
                    Else
                        arrToAddress(i) = String.Empty
                    End If

                    ' The rule check covers both typed addresses and addresses returned by the
                    ' lookup.
                    If Not IsValidMailAddress(arrToAddress(i)) Then
                        arrToAddress(i) = String.Empty
                    End If
                Next
                Result = True
            Else
                Result = False
            End If
            ' Cleared so the joined list replaces the single address left behind by the first
            ' loop.
            strToAddress = ""
            For i = 0 To arrToAddress.GetUpperBound(0)
                ' A blank entry, whether from ";;", a trailing ";", a failed lookup or a rejected
                ' address, turns the result False, yet the remaining entries are still joined.
                If String.IsNullOrEmpty(arrToAddress(i)) Then
                    Result = False
                Else
                    If i = 0 Then
                        strToAddress = strToAddress & arrToAddress(i)
                    Else
                        strToAddress = strToAddress & ";" & arrToAddress(i)
                    End If
                End If
            Next
        Catch e As Exception
            ' The out value is cleared on an exception, while Result keeps whatever it held when
            ' the exception occurred.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "GetAndValidateEmailAddress")
            strToAddress = ""
        Finally
            GetAndValidateEmailAddress = Result
        End Try
    End Function

    ''' <summary>
    ''' Accepts exactly one sender. Text containing ";" is rejected outright, text containing "@" is
    ''' used as typed, and anything else is looked up in the directory. On failure a tooltip is
    ''' shown on the box and False is returned; on success FromAddress holds the validated address.
    ''' </summary>
    Private Function GetFromAddress(ByVal FromTextBox As System.Windows.Forms.RichTextBox, ByRef FromAddress As String) As Boolean
        Dim Result As Boolean
        Result = False
        Dim DomainEnumerator As Pelvera.DirectoryServices.ActiveDirectory
        Try
            If Not String.IsNullOrEmpty(FromTextBox.Text.Trim()) Then

                'If not e-mail address, search it in AD.
                If FromTextBox.Text.Contains(";") Then
                    FromAddress = String.Empty
                ElseIf FromTextBox.Text.Contains("@") Then
                    FromAddress = FromTextBox.Text.Trim()
                Else
                    ' Unlike the recipient lookup, this lookup object is built with an empty
                    ' second argument.
                    DomainEnumerator = New Pelvera.DirectoryServices.ActiveDirectory("Admin Report Kit for Windows Enterprise", String.Empty, mGlob.CurrentPath("ARKWEErrorLog.Log", True))
                    DomainEnumerator.GetEMailAddressForADObjects(FromTextBox.Text.Trim(), FromAddress)
                End If

                If Not IsValidMailAddress(FromAddress) Then
                    FromAddress = String.Empty
                End If

                ' Set before the empty check so that only a surviving address leaves the result
                ' True.
                Result = True
                If String.IsNullOrEmpty(FromAddress) Then
                    ShowTip(ToolTip1, "Enter a valid From address in someone@example.com format.", FromTextBox, "E-mail", ToolTipIcon.Info)
                    ShowTip(ToolTip1, "Enter a valid From address in someone@example.com format.", FromTextBox, "E-mail", ToolTipIcon.Info)
                    Result = False
                    ' Exit Function inside Try still runs the Finally block, so the False set
                    ' above is what gets returned.
                    Exit Function
                End If
            Else
                ShowTip(ToolTip1, "Enter a value for From address.", FromTextBox, "E-mail", ToolTipIcon.Info)
                ShowTip(ToolTip1, "Enter a value for From address.", FromTextBox, "E-mail", ToolTipIcon.Info)
                Result = False
                Exit Function
            End If
        Catch e As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "GetFromAddress")
            Result = False
        Finally
            GetFromAddress = Result
        End Try
    End Function

    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        Dim Result As Boolean
        Result = False
        Dim MailParts() As String
        MailParts = New String() {}

        Try
            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim()

                If Not EmailAddress.Contains("@") Then
                    Exit Function
                End If

                If EmailAddress.StartsWith(".") Then
                    Exit Function
                End If

                If EmailAddress.EndsWith(".") Then
                    Exit Function
                End If

                If EmailAddress.Contains("..") Then
                    Exit Function
                End If

                'It should not start with @
                If EmailAddress.StartsWith("@") Then
                    Exit Function
                End If

                If EmailAddress.EndsWith("@") Then
                    Exit Function
                End If

                ' The earlier checks guarantee a non-empty text on both sides of the first "@", so
                ' MailParts(1) exists.
                MailParts = EmailAddress.Split("@"c)

                If MailParts.GetUpperBound(0) > 1 Then
                    Exit Function
                End If

                If Not MailParts(1).Contains(".") Then
                    Exit Function
                End If

                ' The domain part may not begin with a hyphen, for example "a@-b.com".
                If MailParts(1).StartsWith("-") Then
                    Exit Function
                End If

                If MailParts(0).EndsWith(".") Then
                    Exit Function
                End If

                Result = True
            End If
        Catch e As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "IsValidMailaddress")
            Result = False
        Finally
            IsValidMailAddress = Result
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Matches a node caption exactly against eight fixed top-level report names. If the Catch
    ''' branch runs, the function falls through and returns the Boolean default, False.
    ''' </summary>
    Public Function IsRootNode(ByVal name As String) As Boolean
        Try
            Select Case name
                Case "Domain Reports", "Domains", "Server Reports", "Users and Groups", "Policies", "Events", "Services", "Shares and Resources"
                    Return True
                Case Else
                    Return False
            End Select
        Catch e As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "IsRootNode")
        End Try
    End Function

    ''' <summary>
    ''' Same exact-name test as IsRootNode, but for a subset of three of those captions.
    ''' </summary>
    Public Function IsRootNode_Builtin(ByVal name As String) As Boolean
        Try
            Select Case name
                Case "Domains", "Users and Groups", "Shares and Resources"
                    Return True
                Case Else
                    Return False
            End Select
        Catch e As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "IsRootNode_Builtin")
        End Try
    End Function

    ''' <summary>
    ''' Shared handler for the three option radios. Weekly enables IntervalComboBox2 with the Delete
    ''' and Edit buttons, and Daily enables FrequencyComboBox with the Refresh and Add buttons.
    ''' cmdNext then follows the checked radio: for Monthly, whether any tree node is checked; for
    ''' Weekly or Daily, whether a real profile rather than the placeholder is selected.
    ''' </summary>
    Private Sub OnServerSelectionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles DailyOptionRadio.CheckedChanged, WeeklyOptionRadio.CheckedChanged, MonthlyOptionRadio.CheckedChanged
        Try

            'Enable / Disable For Server Selection ---2
            IntervalComboBox2.Enabled = WeeklyOptionRadio.Checked
            DeleteButton.Enabled = WeeklyOptionRadio.Checked
            EditButton.Enabled = WeeklyOptionRadio.Checked

            ' ExecuteButton depends only on the enumeration mode being 1, not on which radio is
            ' checked.
            ExecuteButton.Enabled = IIf(ADConnectionManager.EnumerationMode = 1, True, False)

            'Enable / Disable For Server Selection ---3
            FrequencyComboBox.Enabled = DailyOptionRadio.Checked
            RefreshButton.Enabled = DailyOptionRadio.Checked
            AddButton.Enabled = DailyOptionRadio.Checked

            If MonthlyOptionRadio.Checked Then
                cmdNext.Enabled = AnyNodeChecked(ReportTreeView)
            ElseIf WeeklyOptionRadio.Checked Then
                ' With no selected item ToString throws, the Catch logs it, and cmdNext keeps its
                ' previous state.
                If IntervalComboBox2.SelectedItem.ToString <> "--Select a Profile--" Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            ElseIf DailyOptionRadio.Checked Then
                If FrequencyComboBox.SelectedItem.ToString <> "--Select a Profile--" Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "optSelectServer_CheckedChanged")
        End Try
    End Sub

#Region "Local Group"
    ''' <summary>
    ''' Wired to DeleteButton.Click, this opens the scan profile dialog in create-new mode, seeded
    ''' with the selected entry's text. It does nothing when the combo is empty or has no selection.
    ''' </summary>
    Private Sub OnNewProfileClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles DeleteButton.Click
        Dim strProfileName As String
        Dim tmpProfile As String = String.Empty
        strProfileName = String.Empty
        Try
            If IntervalComboBox2.Items.Count > 0 Then
                If IntervalComboBox2.SelectedIndex >= 0 Then
                    tmpProfile = Support.GetItemString(IntervalComboBox2, IntervalComboBox2.SelectedIndex)
                    InvokeScanProfileDialog(IntervalComboBox2, tmpProfile, AppConstants.DispositionMode.spDispositionCreateNew, strProfileName, 1)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdNewProfile_Click")

        End Try
    End Sub

    ''' <summary>
    ''' Opens the scan profile dialog in edit mode for the selected entry, but skips entries whose
    ''' item data is -1.
    ''' </summary>
    Private Sub OnEditProfileClick2(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles EditButton.Click
        Dim strProfileName As String
        Dim tmpProfile As String = String.Empty
        strProfileName = String.Empty
        Try
            If IntervalComboBox2.Items.Count > 0 Then
                If IntervalComboBox2.SelectedIndex >= 0 Then
                    If Support.GetItemData(IntervalComboBox2, IntervalComboBox2.SelectedIndex) <> -1 Then
                        tmpProfile = Support.GetItemString(IntervalComboBox2, IntervalComboBox2.SelectedIndex)
                        InvokeScanProfileDialog(IntervalComboBox2, tmpProfile, AppConstants.DispositionMode.spDispositionEditExisting, strProfileName, 1)
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdEditProfile_Click")
        End Try
    End Sub

#End Region

    Private Sub OnFormPaint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles fraServerSelForUserList.Paint

    End Sub

    ''' <summary>
    ''' Gets the computer list for the selected profile and stores it for the report; an empty list
    ''' writes nothing but still counts as success. Outside the full version, the placeholder or an
    ''' empty selection returns False without any work. A profile failing
    ''' IsValidScanProfileDomainList shows the restriction message and returns False. The full
    ''' version applies neither check. An exception is logged and returns False.
    ''' </summary>
    Private Function ValidateProfileAndStoreServers(ByVal strRptName As String) As Boolean
        Dim ServerList As New List(Of String)
        Dim GotServerInfo As Boolean = False
        Try
            If Not GB_FullVersion Then
                If (IntervalComboBox2.SelectedItem.ToString <> "--Select a Profile--") And (IntervalComboBox2.SelectedItem.ToString <> String.Empty) Then
                    If IsValidScanProfileDomainList(IntervalComboBox2.SelectedItem.ToString) Then
                        GetComputerListView(IntervalComboBox2.SelectedItem.ToString(), ServerList)
                        If ServerList.Count > 0 Then
                            WriteHostsToTempTable(strRptName, "Reports-Enumeration-UserGroups", ServerList, IntervalComboBox2.SelectedItem.ToString)
                        End If
                        GotServerInfo = True
                    Else
                        ShowAppEvalDomainRestrictionMessage()
                        Return (False)
                    End If
                End If
            Else
                GetComputerListView(IntervalComboBox2.SelectedItem.ToString(), ServerList)
                If ServerList.Count > 0 Then
                    WriteHostsToTempTable(strRptName, "Reports-Enumeration-UserGroups", ServerList, IntervalComboBox2.SelectedItem.ToString)
                End If
                GotServerInfo = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "ValidateProfileAndStoreServers")

        End Try

        Return (GotServerInfo)
    End Function

#Region "STORE THE SELECTED SERVERS IN FORM CONTROL"
    ''' <summary>
    ''' Opens the TempScheduleInfo store for the active backend and clears earlier rows for this
    ''' report and enumeration type. It then appends one row per server carrying HostOption 2 and
    ''' the profile name, and closes the recordset before the connection. If the connection does not
    ''' open, nothing is written. strconstr holds a table-resource prefix only for backend 1 and
    ''' stays empty for backend 0.
    ''' </summary>
    Private Sub WriteHostsToTempTable(ByVal sRptname As String, ByRef ObjectEnumType As String, ByRef ListOfServers As List(Of String), ByVal stProfileName As String)
        Dim Result As Boolean
        Dim objCmd As Object = Nothing
        Dim objTmpRs As Object = Nothing
        Dim tmpBool As Boolean
        Result = False
        tmpBool = False
        Dim strconstr As String
        strconstr = String.Empty
        If ADConnectionManager.BackEndDatabase = 0 Then
            objCmd = CreateObject("ADODB.Connection")
            Result = OpenConnection(objCmd, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            Result = OpenDBConnectionEx(objCmd, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strconstr = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        If Result Then
            'This is used to avoid problem while restoring the scheduled jobs
            objCmd.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strconstr & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(sRptname) & " and [Enum Object Type] = " & Quotes(ObjectEnumType), , adExecuteNoRecords)
            If ADConnectionManager.BackEndDatabase = 0 Then
                objTmpRs = CreateObject("ADODB.Recordset")
                ' "where 1=2" matches no rows, so the recordset carries only the column layout
                ' needed for AddNew.
                tmpBool = OpenRecordSet(objTmpRs, "Select * from tblHostsListForObjectEnum where 1=2", objCmd, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                tmpBool = OpenRecordsetEx(objCmd, objTmpRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strconstr & "tblHostsListForObjectEnum] where 1=2")
            End If
            If tmpBool Then
                Dim strHostName As String
                Dim strTmpHostName As String
                For Each strHostName1 As String In ListOfServers
                    strTmpHostName = Nothing
                    strHostName = strHostName1
                    strTmpHostName = Mid(strHostName, InStr(strHostName, "\") + 1)
                    objTmpRs.AddNew()
                    ' The full server string is stored, including any prefix before a backslash.
                    objTmpRs("Host Name") = strHostName
                    objTmpRs("Report Name") = sRptname
                    objTmpRs("Enum Object Type") = ObjectEnumType
                    objTmpRs("HostOption") = 2
                    objTmpRs("ProfileName") = stProfileName
                    objTmpRs.Update()
                Next
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objTmpRs, True)
                Else
                    CloseRecordsetEx(objTmpRs)
                End If
            End If
            If (ADConnectionManager.BackEndDatabase = 0) Then
                CloseConnection(objCmd)
            Else
                CloseDBConnectionEx(objCmd)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Adds to UnAvailServerList, once each, every non-empty host that HasData finds no status row
    ''' for. The lookup matches tblStatus rows whose Src is "\\" plus the host and whose ReportName
    ''' is the part of strBackUpDB after its first "-". Example: "Backup-Weekly" gives "Weekly";
    ''' with no "-", InStr returns 0 and Mid keeps the whole string.
    ''' </summary>
    Private Sub SelectHostsForProfile(ByVal ListOfServers As List(Of String), ByRef strBackUpDB As String, ByRef strDateTime As String, ByRef UnAvailServerList As List(Of String), ByVal strTabName As String)
        Dim tmpServName As String
        Dim tmpHostName As String
        Dim strHostName As String
        Dim ServResult As Boolean
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Backend 0 uses no table-name prefix, so the passed prefix is dropped.
                strTabName = String.Empty
            End If
            ServResult = False
            tmpServName = Mid(strBackUpDB, InStr(strBackUpDB, "-") + 1)

            If (ListOfServers.Count > 0) Then
                For Each strHostName In ListOfServers
                    If Not String.IsNullOrEmpty(strHostName) Then
                        tmpHostName = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTabName & "tblStatus] where [Src] = " & Quotes("\\" & strHostName) & "  And [ReportName] = " & Quotes(tmpServName)
                        If Not HasData(tmpHostName, strDateTime) Then
                            If Not String.IsNullOrEmpty(strHostName) AndAlso Not UnAvailServerList.Contains(strHostName) Then
                                UnAvailServerList.Add(strHostName)
                            End If
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "HostSelChangedForObjectEnumeration_Profile")
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the cmdNext rule from the radio handler, applied only while the Weekly radio is
    ''' checked and the combo has items.
    ''' </summary>
    Private Sub UpdateNextButtonState(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles IntervalComboBox2.SelectedIndexChanged
        If WeeklyOptionRadio.Checked Then
            If IntervalComboBox2.Items.Count > 0 Then
                If IntervalComboBox2.SelectedItem.ToString <> "--Select a Profile--" Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Points the data handler at the user-and-group enumeration tab and strips each entry down to
    ''' its text after the first backslash, so "DOMAIN\host1" becomes "host1". It then checks the
    ''' "Enumerator" database or SQL tables for the active backend. The display-name array and
    ''' enumerator object are released before returning.
    ''' </summary>
    Private Sub PrepareHostsForEnumeration(ByVal vTemplateSel As List(Of String))
        Dim Resutk As Short
        Dim TemplateList() As String = Nothing
        Dim vDispName As String
        Dim vToolTipTxt As String = String.Empty

        GObj_DataHandler.GStr_Resource = "Reports"
        GObj_DataHandler.GStr_Tab = "Reports-Enumeration-UserGroups"
        Dim objTemplateGen As WelraTor.Enumerator = New WelraTor.Enumerator
        objTemplateGen.GObj_DataHandler = GObj_DataHandler
        Resutk = 0

        If vTemplateSel.Count > 0 Then
            ' Sizing happens only for a non-empty list; the loop below also runs only then, so the
            ' array is never indexed while Nothing.
            ReDim TemplateList(vTemplateSel.Count - 1)
        End If

        If vTemplateSel.Count > 0 Then
            For Each vListItem As String In vTemplateSel
                vToolTipTxt = vListItem
                vDispName = vToolTipTxt
                If (InStr(vDispName, "\") <> 0) Then

                    vDispName = Mid(vDispName, InStr(vDispName, "\") + 1)
                End If
                TemplateList(Resutk) = vDispName
                Resutk = Resutk + 1
            Next

            If ADConnectionManager.BackEndDatabase = 0 Then
                GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
        End If

        objTemplateGen = Nothing
        TemplateList = Nothing
    End Sub

    ''' <summary>
    ''' Collects the checked account types as quoted, comma-separated values, using the literal
    ''' 'User' and the captions of the two group checkboxes, then trims the trailing comma. For
    ''' example, User and the local group checked give "'User','&lt;local caption&gt;'". It then
    ''' refreshes the Remove button state. On Error Resume Next skips any failing statement.
    ''' </summary>
    Private Sub BuildAccountTypeFilter(ByRef lvServers As ListView, ByRef vProfileNames As List(Of String), ByRef strFilter As String)
        On Error Resume Next
        Dim strAccountTypes As String = ""
        If chkUser.CheckState = CheckState.Checked Then
            strAccountTypes = strAccountTypes & "'User',"
        End If
        If chkGlobalGroup.CheckState = CheckState.Checked Then
            strAccountTypes = strAccountTypes & "'" & chkGlobalGroup.Text & "',"
        End If
        If chkLocalGroup.CheckState = CheckState.Checked Then
            strAccountTypes = strAccountTypes & "'" & chkLocalGroup.Text & "',"
        End If
        If Not ISEmpty(strAccountTypes) Then
            strAccountTypes = VB.Left(strAccountTypes, Len(strAccountTypes) - 1)
        End If
        UpdateRemoveButtonState()
    End Sub

    ''' <summary>
    ''' Builds an IN list of server names, each prefixed with "\\" and with single quotes doubled.
    ''' For example, "srv1" and "o'neil" give "'\\srv1','\\o''neil'". The distinct account rows are
    ''' loaded into a DataSet table named "ResultTable" and bound to the grid. A non-empty filter
    ''' adds an Account Type IN clause and ordering by Account Name; without a filter, no ordering
    ''' is requested. On Error Resume Next skips failing statements.
    ''' </summary>
    Public Sub LoadAllAccountsListToListView_Profile(ByRef objgrdview As System.Windows.Forms.DataGridView, ByRef Servernames As List(Of String), ByRef strFilter As String, ByRef strDBName As String)
        On Error Resume Next
        Dim strSql As String
        Dim strServList As String = String.Empty
        Dim servname As String
        Dim Objadp As OleDb.OleDbDataAdapter
        Dim ObjConn As OleDb.OleDbConnection
        Dim ObjDs As DataSet
        Dim objSQLAdap As SqlClient.SqlDataAdapter
        Dim objSQLConn As SqlClient.SqlConnection
        Dim objSQLDs As DataSet

        For Each servname In Servernames
            strServList = strServList & "'" & "\\" & Replace(servname, "'", "''") & "',"
        Next

        If Not ISEmpty(strServList) Then
            strServList = VB.Left(strServList, Len(strServList) - 1)
        End If

        If ADConnectionManager.BackEndDatabase = 0 Then
            If ISEmpty(strFilter) Then
                strSql = "Select distinct [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] in ( " & strServList & ")"
            Else
                strSql = "Select distinct [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] in (" & strServList & ")  And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If

            ObjConn = Nothing
            Objadp = Nothing

            ' The grid is unbound before filling, so a failed open leaves it empty rather than
            ' showing stale rows.
            objgrdview.DataSource = Nothing
            If OpenOLEDBConnection(ObjConn, strDBName) Then
                Objadp = New OleDb.OleDbDataAdapter(strSql, ObjConn)
                ObjDs = New DataSet
                Objadp.Fill(ObjDs, "ResultTable")
                'in this case key is important as in this update assigning new datasource to grid was causing error
                objgrdview.DataSource = ObjDs.Tables("ResultTable")
            End If
            ' Closed whether or not the open succeeded.
            CloseOLEDBConnection(ObjConn)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            If ISEmpty(strFilter) Then
                ' On SQL Server the table is qualified with the database name and the configured
                ' table-name prefix before "EnumerationtblAllAccounts".
                strSql = "Select distinct [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] in ( " & strServList & ")"
            Else
                strSql = "Select distinct [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] in (" & strServList & ")  And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If

            objSQLConn = New SqlClient.SqlConnection
            objSQLAdap = Nothing

            objgrdview.DataSource = Nothing
            If OpenSQLConnection(objSQLConn, strDBName) Then
                objSQLAdap = New SqlClient.SqlDataAdapter(strSql, objSQLConn)
                objSQLDs = New DataSet
                objSQLAdap.Fill(objSQLDs, "ResultTable")
                'in this case key is important as in this update assigning new datasource to grid was causing error
                objgrdview.DataSource = objSQLDs.Tables("ResultTable")
            End If
            CloseSQLConnection(objSQLConn, False)

        End If

    End Sub

End Class
End Namespace
