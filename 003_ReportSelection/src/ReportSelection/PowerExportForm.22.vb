' Backs part of a report export wizard form. It stores and reloads a per-report profile row in the
' TempScheduleInfo table tblHostsListForObjectEnum, using either an Access (MDB) database through
' late-bound ADODB or a SQL backend through mGlob helpers. It also builds the list of user and
' group accounts in lvwSelectedAccounts, either typed into ReportTitleTextBox or loaded from a
' dialog or a profile dictionary. It checks delivery choices against the wizard step in
' _currentStep. The methods share ToolTip1 for balloon hints, and they share cmdNext and the
' remove button, whose enabled state follows the account list. Every database method opens the
' connection first, then the recordset, and closes them in reverse order with the helper that
' matches ADConnectionManager.BackEndDatabase.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finds rows matching both the report name and the enum object type, and passes the stored
    ''' ProfileName and HostOption back through the ByRef arguments. If several rows match, the last
    ''' row read wins, because each pass of the loop overwrites both outputs. If none match, the
    ''' caller's values are left as they were. A null column becomes "" for the profile or 0 for the
    ''' host option.
    ''' </summary>
    Private Sub LoadObjectEnumProfile(ByRef lstSelectedHosts As Integer, ByVal objSelectedReportName As String, ByVal objSelectedEnumObjectType As String, ByRef ActiveProfile As String)
        Dim objAdoDBConnection As Object = Nothing
        Dim oRs As Object = Nothing,
            bOpenConn As Boolean,
            bOpenRecSet As Boolean,
            bRecordsPresent As Boolean,
            SQLStr As String = Nothing
        ' Stays empty on the MDB path. On the SQL path it holds the resource prefix that goes
        ' between GetSQLTablesName and the table name.
        Dim strNamePrefix As String = String.Empty

        bOpenConn = False
        bOpenRecSet = False
        bRecordsPresent = False
        Try
            Cursor.Current = Cursors.WaitCursor
            ' If the backend is neither MDB nor SQL, no connection is opened, bOpenConn stays
            ' False and nothing is queried.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                'Open Connection
                objAdoDBConnection = CreateObject("ADODB.Connection")
                bOpenConn = OpenConnection(objAdoDBConnection, GObj_DataHandler.DbName("TempScheduleInfo"))
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ' The SQL path fills objAdoDBConnection through the helper instead of creating it
                ' here, and also fetches the table name prefix used in the query below.
                bOpenConn = mGlob.OpenDBConnectionEx(objAdoDBConnection, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                strNamePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If
            ' Both filter values pass through mGlob.Quotes before being spliced into the text. For
            ' example, report "Weekly" and type "User" yield a WHERE on [Report Name] and [Enum
            ' Object Type] equal to those quoted strings.
            SQLStr = "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & strNamePrefix & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(objSelectedReportName) & " And [Enum Object Type] = " & mGlob.Quotes(objSelectedEnumObjectType)
            If bOpenConn = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    'Open RecordSet
                    oRs = CreateObject("ADODB.Recordset")
                    ' A forward-only, read-only cursor is enough because the loop below reads each
                    ' row once, front to back, and never edits it.
                    bOpenRecSet = OpenRecordSet(oRs, SQLStr, objAdoDBConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    bOpenRecSet = OpenRecordsetEx(objAdoDBConnection, oRs, SQLStr)
                End If
                If bOpenRecSet = True Then
                    bRecordsPresent = oRs.EOF
                    ' With no matching rows, EOF is already True and the loop body never runs, so
                    ' the ByRef outputs stay untouched.
                    Do While Not oRs.EOF
                        If IsDBNull(oRs("ProfileName").Value) = False Then
                            ActiveProfile = oRs("ProfileName").Value
                        Else
                            ActiveProfile = ""
                        End If
                        If IsDBNull(oRs("HostOption").Value) = False Then
                            lstSelectedHosts = oRs("HostOption").Value
                        Else
                            lstSelectedHosts = 0
                        End If
                        oRs.MoveNext()
                    Loop
                    ' The recordset is closed with the helper that matches the backend that opened
                    ' it, and before its connection is closed.
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(oRs)
                    Else
                        mGlob.CloseRecordsetEx(oRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Close the database connection
                    CloseConnection(objAdoDBConnection)
                Else
                    mGlob.CloseDBConnectionEx(objAdoDBConnection)
                End If
            End If
            DomainTreeBuilder.LockWindowUpdate(0)
            Cursor.Current = Cursors.Default
        Catch ex As System.Exception
            ' Any failure is logged and swallowed. The caller then holds whatever values had been
            ' assigned to the ByRef arguments before the error.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "LoadSelectedProfileForObjectEnum")
        End Try
    End Sub

    Private Sub OnReuseCheckChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        Dim nChkState As Boolean = MonthlyOptionRadio.Checked
    End Sub

    ''' <summary>
    ''' Trims the text in ReportTitleTextBox, validates it as an account name and adds it to
    ''' lvwSelectedAccounts. An empty entry leaves bValidAccName at its default False, so it gets
    ''' the same "valid account name" message as a malformed one. For example, " DOM\alice " is
    ''' trimmed to "DOM\alice" and stored under the key "dom\alice".
    ''' </summary>
    Private Sub AddAccountFromTextBox(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles ApplyButton.Click
        Dim bValidAccName As Boolean
        Dim UserName As String = String.Empty
        Dim GroupName As String = String.Empty
        UserName = Trim(ReportTitleTextBox.Text)
        If String.IsNullOrEmpty(UserName) = False Then
            bValidAccName = DomainTreeBuilder.IsValidAccountNameForPermissionReport(UserName)
        End If
        If bValidAccName Then
            ' A name already in the list is refused with a message, and the text box keeps its
            ' contents so the user can edit it.
            If DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, UserName) = False Then
                ' The key is the lower-cased name and the display text keeps the name as typed.
                ' The image key is empty.
                lvwSelectedAccounts.Items.Add(LCase(UserName), UserName, "")
                ReportTitleTextBox.Text = String.Empty
            Else
                MessageBox.Show(mGlob.Quotes(UserName) & " already exists in the list.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            MessageBox.Show("Specify a valid account name in Domain\Account format.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ' Runs after every attempt, whether it succeeded or not. It keeps the remove button and
        ' the first-item selection in step with whether the list has any entries.
        If lvwSelectedAccounts.Items.Count > 0 Then
            cmdRemoveAccntFromList.Enabled = True
            lvwSelectedAccounts.Items(0).Selected = True
        Else
            cmdRemoveAccntFromList.Enabled = False
        End If
        ' Focus is requested only while the box is enabled, so the user can type the next name
        ' straight away.
        If ReportTitleTextBox.Enabled = True Then
            ReportTitleTextBox.Focus()
        End If
        UpdateRemoveButtonState()
        'Enabling Next Button in presence of users
        cmdNext.Enabled = (lvwSelectedAccounts.Items.Count > 0)
    End Sub

    ''' <summary>
    ''' Shows, anchored at ReportTitleTextBox, a balloon with example formats for builtin, domain,
    ''' well-known SID and local accounts.
    ''' </summary>
    Private Sub ShowAccountEntryTip(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles RemoveServerButton.Click
        ShowBalloonTip("Enter user or group account names for which you" & vbNewLine & "would like to view permissions on files/folders. " & vbNewLine & vbNewLine & "Example. " & vbNewLine & "For Builtin account, BUILTIN\Administrators" & vbNewLine & "For domain account, <Domain Name>\<Account Name>" & vbNewLine & "For WellKnown SID, <Account Name>" & vbNewLine & "For Local account, <Server Name>\<Account Name>", ReportTitleTextBox, "Specify User/Group Accounts", ToolTipIcon.Info)
        ShowBalloonTip("Enter user or group account names for which you" & vbNewLine & "would like to view permissions on files/folders. " & vbNewLine & vbNewLine & "Example. " & vbNewLine & "For Builtin account, BUILTIN\Administrators" & vbNewLine & "For domain account, <Domain Name>\<Account Name>" & vbNewLine & "For WellKnown SID, <Account Name>" & vbNewLine & "For Local account, <Server Name>\<Account Name>", ReportTitleTextBox, "Specify User/Group Accounts", ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Sets every property of the shared ToolTip1 on each call, because other callers may have left
    ''' a different title, icon or style on it. The tip stays visible for 10000 ms, that is 10
    ''' seconds.
    ''' </summary>
    Private Sub ShowBalloonTip(ByVal tipText As String, ByRef tipOwner As IWin32Window, Optional ByVal tipTitle As String = "", Optional ByRef tipIcon As ToolTipIcon = ToolTipIcon.None)
        With ToolTip1
            .ToolTipTitle = tipTitle
            .ToolTipIcon = tipIcon
            .ShowAlways = False
            .IsBalloon = True
            .BackColor = Color.AliceBlue
            .Show(tipText, tipOwner, 10000)
        End With
    End Sub

    ''' <summary>
    ''' A mouse press anywhere on the form surface dismisses any open tip. The base call comes
    ''' first, so normal mouse-down handling and events still happen.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ToolTip1.RemoveAll()
    End Sub

    ''' <summary>
    ''' Keydown event handler
    ''' </summary>
    Private Sub OnAccountInputKeyDown(ByVal eventSender As Object, ByVal eventArgs As KeyEventArgs) Handles ReportTitleTextBox.KeyDown
        ' Key value 13 is the Enter key. Pressing it in the box adds the account by calling the
        ' Apply handler directly, with ApplyButton as the sender.
        If eventArgs.KeyValue = 13 Then
            AddAccountFromTextBox(ApplyButton, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Clicking into the account box hides the hint balloon, so it does not cover the text being
    ''' typed.
    ''' </summary>
    Private Sub HideTipOnMouseDown(ByVal eventSender As Object, ByVal eventArgs As MouseEventArgs) Handles ReportTitleTextBox.MouseDown
        ToolTip1.RemoveAll()
    End Sub

    ''' <summary>
    ''' Save Account profile i.e current locations
    ''' </summary>
    Private Sub SaveSelectedAccounts(ByVal mstrObjectProfile As String, ByVal mstrUserList As String, ByVal mstrNTFSList As String, ByVal objSelectedOption As String)
        ' Saving the accounts is handed to DomainTreeBuilder together with the list view itself.
        ' The reuse option is then written to user settings, and Save persists it beyond this
        ' session.
        DomainTreeBuilder.SaveAccountsListForScanProfilePowerExport(lvwSelectedAccounts, mstrObjectProfile, mstrUserList, mstrNTFSList, objSelectedOption)
        My.Settings.ReuseEnumeration = ChkReportOption.Checked
        My.Settings.Save()
    End Sub

    Private Sub EditAccountProfileClick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles AddButton.Click
        Dim sLoadLogFileName As String
        Dim sLoadedAccountProfName As String = String.Empty
        sLoadLogFileName = String.Empty
        Try
            ' Acts only when the combo has items and one is selected. Entries whose item data is
            ' -1 are ignored, so nothing is opened for them.
            If FrequencyComboBox.Items.Count > 0 AndAlso FrequencyComboBox.SelectedIndex >= 0 AndAlso VB6.GetItemData(FrequencyComboBox, FrequencyComboBox.SelectedIndex) <> -1 Then
                sLoadedAccountProfName = VB6.GetItemString(FrequencyComboBox, FrequencyComboBox.SelectedIndex)
                DomainTreeBuilder.EditAccountProfile(sLoadedAccountProfName)
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdEditAccountProf_Click")
        End Try
    End Sub

    Private Sub CreateAccountProfileClick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles RefreshButton.Click
        ' The combo itself is passed, so the profile helper can work on its entries directly.
        DomainTreeBuilder.CreateAccountProfile(FrequencyComboBox)
    End Sub

    ''' <summary>
    ''' Only applies while DailyOptionRadio is checked. Next is enabled for any real profile and
    ''' disabled for the "--Select a Profile--" placeholder. In every other case, cmdNext keeps its
    ''' current state.
    ''' </summary>
    Private Sub UpdateNextButtonState2(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles FrequencyComboBox.SelectedIndexChanged
        If DailyOptionRadio.Checked = True Then
            If FrequencyComboBox.Items.Count > 0 Then
                If FrequencyComboBox.SelectedItem.ToString() <> "--Select a Profile--" Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds each dictionary key that is not yet in objListView as an item whose key and text are
    ''' the account name. The key's string list feeds the second column: element 0 becomes the
    ''' subitem text and element 1, if present, its Tag. For example, "DOM\Sales" mapped to
    ''' {"A","B"} shows "A" in column 1 with Tag "B". An empty list gives a blank subitem, and a
    ''' one-element list sets the text but no Tag.
    ''' </summary>
    Public Sub AddAccountsFromProfile(ByRef objListView As ListView, ByVal dctUserAccounts As System.Collections.Generic.Dictionary(Of String, Collections.Generic.List(Of String)))
        Dim lvw As ListViewItem,
            lstSubItems As Collections.Generic.List(Of String) = Nothing,
            sParentAccountName As String,
            lvwSubItem As ListViewItem.ListViewSubItem

        Try
            If dctUserAccounts.Keys.Count > 0 Then
                For Each sParentAccountName In dctUserAccounts.Keys
                    lstSubItems = New Collections.Generic.List(Of String)
                    ' The key comes from the same dictionary's Keys, so the lookup finds it and
                    ' replaces the freshly created list with the stored one.
                    dctUserAccounts.TryGetValue(sParentAccountName, lstSubItems)
                    If DomainTreeBuilder.ListItemPresent(objListView, sParentAccountName) = False Then
                        lvw = objListView.Items.Add(sParentAccountName, sParentAccountName, "")
                        ' A newly added item holds only its own text as subitem 0. The Else branch
                        ' builds the second column and inserts it at index 1.
                        If lvw.SubItems.Count > 1 Then
                            If lstSubItems.Count > 0 Then
                                lvw.SubItems.Item(0).Text = lstSubItems.Item(0).ToString
                                If lstSubItems.Count >= 2 Then
                                    lvw.SubItems.Item(0).Tag = lstSubItems.Item(1).ToString
                                End If
                            End If
                        Else
                            lvwSubItem = New ListViewItem.ListViewSubItem
                            If lstSubItems.Count > 0 Then
                                lvwSubItem.Text = lstSubItems.Item(0).ToString
                                If lstSubItems.Count >= 2 Then
                                    lvwSubItem.Tag = lstSubItems.Item(1).ToString
                                End If
                            End If
                            lvw.SubItems.Insert(1, lvwSubItem)
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddAccountFromProfile")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the stored profile row for one report and object type. Any existing rows for that
    ''' pair are deleted, then one new row is inserted. LoadObjectEnumProfile later reads this row
    ''' back, getting strActiveProfile as ProfileName and 3 as HostOption.
    ''' </summary>
    Private Sub SaveProfileToDatabase(ByVal strUserRepName As String, ByRef objSelectedEnumObjectType As String, ByVal strActiveProfile As String)
        Dim objAdoDBConnection As Object = Nothing
        Dim oRs As Object = Nothing,
            bOpenConn As Boolean = False,
            bOpenRecSet As Boolean = False,
            InitDB As String = String.Empty,
            TempDB As String = String.Empty,
            strNamePrefix As String = String.Empty
        Dim strReportdName As String = String.Empty

        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                'Open Connection
                objAdoDBConnection = CreateObject("ADODB.Connection")
                bOpenConn = OpenConnection(objAdoDBConnection, GObj_DataHandler.DbName("TempScheduleInfo"))
            Else
                bOpenConn = mGlob.OpenDBConnectionEx(objAdoDBConnection, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                strNamePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If
            If bOpenConn = True Then
                strReportdName = strUserRepName
                ' The delete uses the same report name and type filter as the load query.
                ' adExecuteNoRecords tells ADO that the statement returns no rowset.
                objAdoDBConnection.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strNamePrefix & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(strReportdName) & " and [Enum Object Type] = " & mGlob.Quotes(objSelectedEnumObjectType), , adExecuteNoRecords)
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    'Open RecordSet
                    oRs = CreateObject("ADODB.Recordset")
                    ' "where 1=2" matches no rows, so the recordset carries only the table's
                    ' columns and serves as a shape for AddNew. It uses optimistic locking because
                    ' a read-only lock would not allow the insert.
                    bOpenRecSet = OpenRecordSet(oRs, "Select * from tblHostsListForObjectEnum where 1=2", objAdoDBConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    bOpenRecSet = OpenRecordsetEx(objAdoDBConnection, oRs, "Select * from [" & ADConnectionManager.GetSQLTablesName & strNamePrefix & "tblHostsListForObjectEnum] where 1=2")
                End If
                If bOpenRecSet = True Then
                    ' Each field is set on the new row, and Update writes it to the table. Host
                    ' Name is stored as an empty string.
                    oRs.AddNew()
                    oRs("Host Name") = String.Empty
                    oRs("Report Name") = strReportdName
                    oRs("Enum Object Type") = objSelectedEnumObjectType
                    oRs("HostOption") = 3
                    oRs("ProfileName") = strActiveProfile
                    oRs.Update()
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        'Close Recordset
                        CloseRecordset(oRs)
                    Else
                        mGlob.CloseRecordsetEx(oRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Close the database connection
                    CloseConnection(objAdoDBConnection)
                Else
                    mGlob.CloseDBConnectionEx(objAdoDBConnection)
                End If
            End If
        Catch ex As System.Exception
            ' bOpenRecSet and bOpenConn record which objects were actually opened, so the cleanup
            ' after a logged failure closes only those objects.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddAccountProfileToDBUserEnumeration")
            If bOpenRecSet = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseRecordset(oRs)
                Else
                    mGlob.CloseRecordsetEx(oRs)
                End If
            End If
            If bOpenConn = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(objAdoDBConnection)
                Else
                    mGlob.CloseDBConnectionEx(objAdoDBConnection)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates the delivery choice presence for various report
    ''' types based on user account option
    ''' </summary>
    Public Function ValidateDeliveryOptions(ByVal IsPermission As Boolean, ByVal IsPermUserSel As Boolean,
                                            ByVal IsDomainreport As Boolean, ByVal IsServerreport As Boolean,
                                            ByVal istandard As Boolean) As Boolean
        ' Starts out True. It is cleared by any failed check, and a single call can show both
        ' messages.
        Dim blnOptValCheck As Boolean = True

        Try
            ' Each report type has a wizard step from which delivery options are checked. Below
            ' that step the function returns True without checking. Standard reports covering both
            ' domain and server use step 4, and other standard reports use step 3. For
            ' non-standard reports, permission reports without user selection use step 3 and all
            ' others use step 4.
            If istandard = True Then
                If IsDomainreport = True And IsServerreport = True Then
                    If _currentStep < 4 Then
                        ' Jumps to the label at the end of the standard branch, skipping its
                        ' checks, so the result stays True.
                        GoTo exitError1
                    End If
                    ' At least one of Export, Print or Active must be checked. For example,
                    ' standard with domain only, at step 3 with all three unchecked, shows the
                    ' message and returns False.
                    If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                        MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        blnOptValCheck = False
                    End If

                    If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                        ' If either the Active or the Print option is combined with an
                        ' IntervalComboBox text of exactly "SQL", the choice is rejected.
                        If IntervalComboBox.Text = "SQL" Then
                            MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            blnOptValCheck = False
                        End If
                    End If
                ElseIf IsDomainreport = True Or IsServerreport = True Then
                    If _currentStep < 3 Then
                        GoTo exitError1
                    End If
                    If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                        MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        blnOptValCheck = False
                    End If
                    If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                        If IntervalComboBox.Text = "SQL" Then
                            MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            blnOptValCheck = False
                        End If
                    End If
                Else
                    If _currentStep >= 3 Then
                        If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                            MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            blnOptValCheck = False
                        End If
                        If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                            If IntervalComboBox.Text = "SQL" Then
                                MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                blnOptValCheck = False
                            End If
                        End If
                    End If
                End If
exitError1:
            Else
                ' The non-standard branches repeat the same two checks and differ only in the step
                ' from which they apply.
                If IsPermission = True Then
                    If IsPermUserSel = False Then
                        If _currentStep >= 3 Then
                            If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                                MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                blnOptValCheck = False
                            End If
                            If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                                If IntervalComboBox.Text = "SQL" Then
                                    MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    blnOptValCheck = False
                                End If
                            End If
                        End If
                    Else
                        If _currentStep >= 4 Then
                            If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                                MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                blnOptValCheck = False
                            End If
                            If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                                If IntervalComboBox.Text = "SQL" Then
                                    MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    blnOptValCheck = False
                                End If
                            End If
                        End If
                    End If
                ElseIf IsDomainreport = True Then
                    If _currentStep >= 4 Then
                        If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                            MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            blnOptValCheck = False
                        End If
                        If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                            If IntervalComboBox.Text = "SQL" Then
                                MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                blnOptValCheck = False
                            End If
                        End If
                    End If
                ElseIf IsServerreport = True Then
                    If _currentStep >= 4 Then
                        If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                            MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            blnOptValCheck = False
                        End If
                        If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                            If IntervalComboBox.Text = "SQL" Then
                                MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                blnOptValCheck = False
                            End If
                        End If
                    End If
                Else
                    If _currentStep >= 4 Then
                        If ChkExport.CheckState = CheckState.Unchecked And ChkPrint.CheckState = CheckState.Unchecked And ActiveCheckBox.CheckState = CheckState.Unchecked Then
                            MessageBox.Show("Please select Export or E-mail", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            blnOptValCheck = False
                        End If
                        If ActiveCheckBox.Checked OrElse ChkPrint.Checked Then
                            If IntervalComboBox.Text = "SQL" Then
                                MessageBox.Show("E-mail not support for SQL export", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                blnOptValCheck = False
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            ' An exception is logged, and whatever value the flag held at that point is returned.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "ValidateDeliveryOptions")
        End Try
        Return blnOptValCheck
    End Function

    ''' <summary>
    ''' Returns True only for a non-empty name that IsValidAccountName accepts. An empty name and an
    ''' invalid name each return False and show a different hint on txtRunas through the shared
    ''' ToolTip1. A valid name returns early without showing any tip.
    ''' </summary>
    Public Function IsValidRunAsName(ByVal strRunAsUserName As String) As Boolean
        Dim bValidRunAsUserName As Boolean = False

        Try
            If String.IsNullOrEmpty(strRunAsUserName) = False Then
                If IsValidAccountName(strRunAsUserName) Then
                    bValidRunAsUserName = True
                    Return bValidRunAsUserName
                Else
                    bValidRunAsUserName = False
                    DomainTreeBuilder.ShowTip(ToolTip1, "Enter a valid user name in domain\username format.", txtRunas, "ARKWE", ToolTipIcon.Info)
                    DomainTreeBuilder.ShowTip(ToolTip1, "Enter a valid user name in domain\username format.", txtRunas, "ARKWE", ToolTipIcon.Info)
                End If
            Else
                bValidRunAsUserName = False
                DomainTreeBuilder.ShowTip(ToolTip1, "Enter a value for 'Run As'.", txtRunas, "ARKWE", ToolTipIcon.Info)
                DomainTreeBuilder.ShowTip(ToolTip1, "Enter a value for 'Run As'.", txtRunas, "ARKWE", ToolTipIcon.Info)
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "IsValidRunAsName")
        End Try
        Return bValidRunAsUserName
    End Function

    ''' <summary>
    ''' Opens the account load dialog modally. On OK, the selected users are taken from its
    ''' tvwUserListServers tree before the dialog is disposed. Cancelling adds nothing, but the
    ''' remove button state is still refreshed.
    ''' </summary>
    Private Sub cmdBrowse_Click_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles AddServerButton.Click
        Dim objfrmAccountLoad As ARKWE.frmAccLoadDlg = New ARKWE.frmAccLoadDlg()
        Dim objAccLoadDialogResult As DialogResult = Nothing

        Try
            objAccLoadDialogResult = objfrmAccountLoad.ShowDialog()
            If objAccLoadDialogResult = Windows.Forms.DialogResult.OK Then
                ' Collecting Selected Users and updating the userlist treeview
                CollectSelectedUsers(objfrmAccountLoad.tvwUserListServers, False, False)
            End If
            objfrmAccountLoad.Dispose()
            ' Clearing the reference after disposal keeps the Finally block from disposing the
            ' dialog a second time on the normal path. If an exception occurs earlier, the
            ' reference is still set, so Finally disposes it.
            objfrmAccountLoad = Nothing
            UpdateRemoveButtonState()
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdBrowse_Click_Click")
        Finally
            If objfrmAccountLoad IsNot Nothing Then
                objfrmAccountLoad.Dispose()
            End If
        End Try
    End Sub
End Class
End Namespace
