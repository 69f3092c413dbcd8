' Loads, saves and edits the account and shared-folder selections of a report on a form, talking
' to one of two back ends chosen by ADConnectionManager.BackEndDatabase: 0 uses an ADODB
' connection and recordset created here, 1 uses the mGlob "Ex" helpers with table names prefixed
' by GetSQLTablesName and an SQL database name. Each read follows the same order: open connection,
' open recordset, walk it to EOF, close the recordset, close the connection, always with the close
' helper that matches the back end that opened it. Each folder lives in two places, a folders
' listview item and a SharedFolderInfo in a Collection, both keyed by the lowercase path, so later
' lookups in either place agree. Button and option enablement is recomputed from listview item
' counts after every add or remove.
Imports ARKWECommon

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

#Region "Procedures and functions"

    ' This procedure opens adodb connection, checks for existing accounts list records
    ' and populates listview with the selected accounts list
    Private Sub LoadSelectedAccountsFromDB(ByRef lvwList As ListView, ByRef stReportID As String, ByRef stDBFilename As String, ByVal stSQLDbName As String)
        ' Reads every tblAccountsList row whose ReportID matches stReportID and adds each account
        ' not already listed: the key is the lowercase name, the text is the name as stored, and
        ' the Tag is the ServerName. The remove button is then enabled only if the list holds
        ' items.
        Dim bConnResult As Boolean
        Dim rsAccountsList As Object = Nothing
        Dim adoCon As Object = Nothing
        bConnResult = False
        Dim bResult As Boolean = False

        Try

            ' Any BackEndDatabase value other than 0 or 1 leaves bConnResult False, so nothing is
            ' read, but the button state below is still refreshed.
            If ADConnectionManager.BackEndDatabase = 0 Then
                adoCon = CreateObject("ADODB.Connection")
                bConnResult = mGlob.OpenConnection(adoCon, stDBFilename)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                bConnResult = mGlob.OpenDBConnectionEx(adoCon, stDBFilename)
            End If

            If bConnResult Then

                ' Open recordset to check whether accounts list records already exist
                If ADConnectionManager.BackEndDatabase = 0 Then
                    rsAccountsList = CreateObject("ADODB.Recordset")
                    ' mGlob.Quotes wraps the report ID for the WHERE clause; the SQL variant
                    ' builds the table name by concatenating the tables-name prefix, stSQLDbName
                    ' and "tblAccountsList" inside one pair of brackets.
                    bResult = mGlob.OpenRecordSet(rsAccountsList, "Select * from [tblAccountsList] where [ReportID] = " & mGlob.Quotes(stReportID), adoCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    bResult = mGlob.OpenRecordsetEx(adoCon, rsAccountsList, "Select * from [" & ADConnectionManager.GetSQLTablesName & stSQLDbName & "tblAccountsList] where [ReportID] = " & mGlob.Quotes(stReportID))
                End If

                If bResult Then
                    ' if there are accounts list records then populate listview
                    Do While Not rsAccountsList.EOF
                        ' Skipping names already present lets this run against a list that is
                        ' already filled without adding duplicate rows.
                        If (Not DomainTreeBuilder.ListItemPresent(lvwList, rsAccountsList("Account Name").Value.ToString)) Then

                            With lvwList.Items.Add(LCase(rsAccountsList("Account Name").Value), rsAccountsList("Account Name").Value, "")
                                .Tag = rsAccountsList("ServerName").Value
                            End With
                        End If

                        rsAccountsList.MoveNext()
                    Loop

                    ' close accounts recordset
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' The recordset is closed only when it was opened successfully, and only
                        ' with the helper belonging to the back end that opened it.
                        mGlob.CloseRecordset(rsAccountsList, True)
                    Else
                        mGlob.CloseRecordsetEx(rsAccountsList)
                    End If
                End If

                ' close connection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(adoCon)
                Else
                    mGlob.CloseDBConnectionEx(adoCon)
                End If
            End If

            ' enable/disable button
            If lvwList.Items.Count > 0 Then
                ' This runs whether or not the database was reached, so items already in the list
                ' still enable the button.
                cmdRemoveAccntFromList.Enabled = True
            Else
                cmdRemoveAccntFromList.Enabled = False
            End If
        Catch ex As Exception
            ' Any exception is logged under this form and method name and then swallowed, so the
            ' caller never sees a failure.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "LoadSelectedAccountsFromDB")
        End Try

    End Sub

    ' Save the selected accounts for each host listed for the report
    Private Sub SaveHostAccounts(ByVal stReportID As String, ByVal stReportName As String, ByVal stFileName As String, ByVal stSQLDbName As String)
        ' Reads the hosts listed for the report, matched by Report Name rather than ReportID, and
        ' calls SaveAccountsList once per host with the whole lvwSelectedAccounts list. For
        ' example, three host rows save the same account selection three times, once for each host
        ' name. There is no error handler here, so exceptions reach the caller.
        Dim bResult As Boolean
        Dim bRecResult As Boolean
        Dim adoCon As Object = Nothing
        Dim rsAccountsList As Object = Nothing

        Dim stHostName As String = Nothing

        bResult = False
        bRecResult = False

        If ADConnectionManager.BackEndDatabase = 0 Then
            adoCon = CreateObject("ADODB.Connection")
            bResult = mGlob.OpenConnection(adoCon, stFileName)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            bResult = mGlob.OpenDBConnectionEx(adoCon, stFileName)
        End If

        If bResult Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                rsAccountsList = CreateObject("ADODB.Recordset")

                bRecResult = mGlob.OpenRecordSet(rsAccountsList, "Select * from [tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(stReportName), adoCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                bRecResult = mGlob.OpenRecordsetEx(adoCon, rsAccountsList, "Select * from [" & ADConnectionManager.GetSQLTablesName & stSQLDbName & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(stReportName))
            End If

            If bRecResult Then
                Do While Not rsAccountsList.EOF
                    ' The Host Name column of each hosts row decides which host the account list
                    ' is saved under.
                    stHostName = rsAccountsList("Host Name").Value

                    DomainTreeBuilder.SaveAccountsList(lvwSelectedAccounts, stReportID, stReportName, stHostName, stFileName, stSQLDbName)

                    rsAccountsList.MoveNext()
                Loop

                ' The ReuseEnumeration checkbox is persisted only when the hosts recordset opened,
                ' and My.Settings.Save writes it out immediately.
                My.Settings.ReuseEnumeration = ChkReportOption.Checked
                My.Settings.Save()

                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseRecordset(rsAccountsList, True)
                Else
                    mGlob.CloseRecordsetEx(rsAccountsList)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseConnection(adoCon)
            Else
                mGlob.CloseDBConnectionEx(adoCon)
            End If
        End If
    End Sub

    ' AddListViewItems procedure adds items associated with the Account Name to selected listview
    Private Sub AddListViewItems(ByRef lvwList As ListView, ByRef oReportItem As ListViewItem)
        ' ** This function is for copying items from Account list to selected list view
        Dim lstViewItem As ListViewItem

        ' The key comes from the source item's Name. A freshly added item has only SubItems(0),
        ' its own text, so Count is 1 and the Else branch inserts the account type at index 1. The
        ' source item must have a second subitem.
        lstViewItem = lvwList.Items.Add(oReportItem.Name, oReportItem.Text, "")
        If lstViewItem.SubItems.Count() > 1 Then
            lstViewItem.SubItems(1).Text = oReportItem.SubItems(1).Text
        Else
            lstViewItem.SubItems().Insert(1, New ListViewItem.ListViewSubItem(Nothing, oReportItem.SubItems(1).Text))
        End If

    End Sub

    ' Adds the account name and type of a grid row to the listview
    Private Sub AddAccountRow(ByRef lvwList As ListView, ByRef oRow As DataGridViewRow)
        Dim lstViewItem As ListViewItem

        ' Cell 0 supplies both key and text, and cell 1 the type. Both cells must hold values
        ' because ToString is called on them directly. Since a new item has one subitem, the Else
        ' branch is the one that adds the type column.
        lstViewItem = lvwList.Items.Add(oRow.Cells(0).Value.ToString, oRow.Cells(0).Value.ToString, "")
        If lstViewItem.SubItems.Count() > 1 Then
            lstViewItem.SubItems(0).Text = oRow.Cells(1).Value.ToString
        Else
            lstViewItem.SubItems().Insert(1, New ListViewItem.ListViewSubItem(Nothing, oRow.Cells(1).Value.ToString))
        End If

    End Sub

    ' Adds the account name and type of a grid row to the listview and keeps the third cell as the item's tag
    Private Sub AddAccountRowWithTag(ByRef lvwList As ListView, ByRef oRow As DataGridViewRow)
        Dim lstViewItem As ListViewItem

        lstViewItem = lvwList.Items.Add(oRow.Cells(0).Value.ToString, oRow.Cells(0).Value.ToString, "")
        ' The third cell is stored as text in Tag, the same slot LoadSelectedAccountsFromDB fills
        ' with the server name.
        lstViewItem.Tag = oRow.Cells(2).Value.ToString
        If lstViewItem.SubItems.Count() > 1 Then
            lstViewItem.SubItems(0).Text = oRow.Cells(1).Value.ToString
        Else
            Dim oSubItem As New ListViewItem.ListViewSubItem
            oSubItem.Text = oRow.Cells(1).Value.ToString
            lstViewItem.SubItems().Insert(1, oSubItem)
        End If

    End Sub

    ' This function enables/disables Remove all accounts button depending on number of items in the selected accounts list view
    Private Sub UpdateRemoveButtonState()
        ' Shared by the remove and add handlers so that the button is disabled whenever the
        ' selected list becomes empty.
        If lvwSelectedAccounts.Items.Count > 0 Then
            cmdRemoveAccntFromList.Enabled = True
        Else
            cmdRemoveAccntFromList.Enabled = False
        End If
    End Sub

#End Region

#Region "AccountsList tab control"

    ''' <summary>
    ''' Sets both account listviews to sorted, detail, full-row mode with two columns split 60/40 of
    ''' the control width. For example, a 300-pixel listview gets 180 and 120; fractional products
    ''' are rounded when converted to the integer Width.
    ''' </summary>
    Private Sub ConfigureAccountListColumns()

        ' This sorts the items in the listview
        lvwAccountsList.Sort()
        ' Ascending order is set between the two Sort calls, so the second call sorts with that
        ' order in effect.
        lvwAccountsList.Sorting() = System.Windows.Forms.SortOrder.Ascending
        lvwAccountsList.HideSelection = False
        ' This sorts the items in the listview
        lvwAccountsList.Sort()

        lvwAccountsList.LabelEdit = False
        ' Listview should be in detail view to have columns
        lvwAccountsList.View = View.Details
        lvwAccountsList.FullRowSelect = True
        ' Creating the column in the listview
        lvwAccountsList.Columns.Add("Account Name")
        lvwAccountsList.Columns.Add("Account Type")
        ' Widths are taken from the listview's width at the time of the call, so later resizing
        ' does not change them.
        lvwAccountsList.Columns(0).Width = lvwAccountsList.Width * 0.6
        lvwAccountsList.Columns(1).Width = lvwAccountsList.Width * 0.4

        ' Selected accounts list view initialization
        ' This sorts the items in the listview
        lvwSelectedAccounts.Sorting() = System.Windows.Forms.SortOrder.Ascending
        ' This sorts the items in the listview
        lvwSelectedAccounts.Sort()
        lvwSelectedAccounts.HideSelection = False
        lvwSelectedAccounts.LabelEdit = False
        lvwSelectedAccounts.FullRowSelect = True
        ' Listview should be in detail view to have columns
        lvwSelectedAccounts.View = View.Details

        lvwSelectedAccounts.Columns.Add("Account Name")
        lvwSelectedAccounts.Columns.Add("Account Type")
        lvwSelectedAccounts.Columns(0).Width = lvwSelectedAccounts.Width * 0.6
        lvwSelectedAccounts.Columns(1).Width = lvwSelectedAccounts.Width * 0.4

    End Sub

#End Region

#Region "Removing items from listview"

    ''' <summary>
    ''' iIndex must be a valid position in lvwList.Items, or RemoveAt throws.
    ''' </summary>
    Private Sub RemoveListItemAt(ByRef lvwList As ListView, ByRef iIndex As Integer)
        lvwList.Items().RemoveAt(iIndex)
    End Sub

    ' Remove selected item from selected accounts list at runtime
    Private Sub OnRemoveAccountClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemoveAccntFromList.Click
        ' Only the first selected account is handled. Its row is deleted from tblAccountsList in
        ' the TempScheduleInfo database for the report named by the selected tree node, and then
        ' it is removed from the listview. tvwReports must have a selected node for the WHERE
        ' clause to be built.
        If lvwSelectedAccounts.Items.Count > 0 Then
            If lvwSelectedAccounts.SelectedItems.Count > 0 Then


                ' removes the item fromlistview
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The condition matches both ReportID and Account Name, so the same account
                    ' kept for other reports is left untouched.
                    DomainTreeBuilder.Zap("tblAccountsList", MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), "[ReportID] = " & mGlob.Quotes(tvwReports.SelectedNode.Name) & " And [Account Name] = " & mGlob.Quotes(lvwSelectedAccounts.SelectedItems(0).Text))
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    DomainTreeBuilder.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo") & "tblAccountsList]", MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"), "[ReportID] = " & mGlob.Quotes(tvwReports.SelectedNode.Name) & " And [Account Name] = " & mGlob.Quotes(lvwSelectedAccounts.SelectedItems(0).Text))
                End If

                ' The database row is deleted before the listview item, because SelectedItems(0)
                ' is read for the WHERE clause and would be gone afterwards.
                RemoveListItemAt(lvwSelectedAccounts, lvwSelectedAccounts.SelectedItems(0).Index)

                If lvwSelectedAccounts.Items.Count > 0 Then
                    ' The last item is selected, not the neighbour of the removed one. For
                    ' example, removing index 1 of 5 leaves 4 items and selects index 3, so
                    ' repeated clicks keep removing from the end.
                    lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
                End If

            End If
        End If

        UpdateRemoveButtonState()

    End Sub

#End Region

#Region "Adding folders and setting folder parameters"

#Region "Procedures and functions"

    ''' <summary>
    ''' Three columns are split 60/20/20 of the width; a 500-pixel listview gives 300, 100 and 100.
    ''' Columns are appended rather than replaced, so each call adds three more.
    ''' </summary>
    Private Sub ConfigureFolderListColumns(ByRef lvwFoldersList As ListView)
        lvwFoldersList.Sorting = System.Windows.Forms.SortOrder.Ascending
        ' This sorts the items in the listview
        lvwFoldersList.Sort()

        ' set LabelEdit property to False
        lvwFoldersList.LabelEdit = False

        lvwFoldersList.FullRowSelect = True
        lvwFoldersList.HideSelection = False
        ' Listview should be in detail view to have columns
        lvwFoldersList.View = View.Details
        ' remove any items added at the design time
        lvwFoldersList.Items.Clear()
        ' Creating the column in the listview
        lvwFoldersList.Columns.Add("Folder Path")
        lvwFoldersList.Columns.Add("Include sub-folders")
        lvwFoldersList.Columns.Add("Folder level")
        lvwFoldersList.Columns(0).Width = lvwFoldersList.Width * 0.6
        lvwFoldersList.Columns(1).Width = lvwFoldersList.Width * 0.2
        lvwFoldersList.Columns(2).Width = lvwFoldersList.Width * 0.2

    End Sub

    Private Sub AddSharedFolderItem(ByRef lvwList As ListView, ByRef stFolder As String, ByRef cCol As Collection, ByVal stDomainName As String)
        ' Errors are ignored here. A duplicate Collection key or a failed subitem write simply
        ' continues, which is why Err is cleared before the lookup and again before the Collection
        ' is filled.
        On Error Resume Next

        Dim oListItem As ListViewItem = Nothing
        Dim bIncludeSubFolders As Boolean
        Dim vSubFolderLevel As Short

        ' Without a collection the folder is not added to the listview either, keeping both stores
        ' in step.
        If cCol Is Nothing Then Exit Sub
        ' stFolder = Server Name\Path

        If Not lvwList Is Nothing Then

            Err.Clear()

            ' The string indexer returns Nothing for an unknown key, and ListView key matching
            ' ignores case, so the lowercase key stored below is still found by the mixed-case
            ' path.
            oListItem = lvwList.Items.Item(stFolder)

            If oListItem Is Nothing Then

                ' The domain name is passed as the image key and also kept in Tag; an empty domain
                ' gives an item with no image.
                oListItem = lvwList.Items().Add(LCase(stFolder), stFolder, stDomainName)
                oListItem.Tag = stDomainName

                Err.Clear()

                Dim oFolder As New SharedFolderInfo

                oFolder.SharedFolderName = stFolder

                ' The defaults of a new SharedFolderInfo, read back after only its name is set,
                ' decide the initial columns.
                bIncludeSubFolders = oFolder.IncludeSubFolders
                vSubFolderLevel = oFolder.SubFolderLevel

                ' The Collection key is the same lowercase path as the listview key, which is what
                ' ApplyFolderOptions uses to find this object.
                cCol.Add(oFolder, LCase(stFolder))
                oFolder = Nothing

                If oListItem.SubItems.Count() > 1 Then
                    ' The Boolean is stored as its text, "True" or "False", which
                    ' OnEditFolderSettingsClick turns back with CBool.
                    oListItem.SubItems(1).Text = bIncludeSubFolders
                Else
                    oListItem.SubItems().Insert(1, New ListViewItem.ListViewSubItem(Nothing, bIncludeSubFolders))
                End If

                ' Level 0 is shown as "All"; any other level is shown as its number, for example 2
                ' appears as "2".
                If vSubFolderLevel = 0 Then
                    If oListItem.SubItems.Count > 2 Then
                        oListItem.SubItems.Item(2).Text = "All"
                    Else
                        oListItem.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, "All"))
                    End If

                Else

                    If oListItem.SubItems.Count > 2 Then
                        oListItem.SubItems.Item(2).Text = vSubFolderLevel
                    Else
                        oListItem.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, vSubFolderLevel))
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every folder option, together with cmdNext, is enabled only when lvwFolders has at least one
    ''' item. The radio buttons additionally need chkValidateError to be checked.
    ''' </summary>
    Private Sub UpdateFolderControlsState()

        ' the folder option controls are enabled only when
        ' the folders list view has at least one item
        cmdEditFolderSettings.Enabled = (lvwFolders.Items.Count > 0)

        chkSelectAllFolders.Enabled = (lvwFolders.Items.Count > 0)
        chkHideIdenticalPermissions.Enabled = (lvwFolders.Items.Count > 0)
        lblHideIdenticalPerm.Enabled = (lvwFolders.Items.Count > 0)
        chkIncludeMembership.Enabled = (lvwFolders.Items.Count > 0)
        chkIncludeSid.Enabled = (lvwFolders.Items.Count > 0)
        ResetButton.Enabled = (lvwFolders.Items.Count > 0)
        chkValidateError.Enabled = (lvwFolders.Items.Count > 0)

        ' if validate errors is enabled
        ' then if the validate errors check box is checked then
        ' enable the option buttons
        If chkValidateError.Enabled Then
            DefaultOptionRadio.Enabled = IIf(chkValidateError.Checked = True, True, False)
            CustomOptionRadio.Enabled = IIf(chkValidateError.Checked = True, True, False)
        Else
            ' In this branch chkValidateError.Enabled is False, so both radio buttons end up
            ' disabled.
            DefaultOptionRadio.Enabled = chkValidateError.Enabled
            CustomOptionRadio.Enabled = chkValidateError.Enabled
        End If

        chkIncludeErrorDetails.Enabled = (lvwFolders.Items.Count > 0)
        ' This must run after the radio buttons are updated, because it reads
        ' DefaultOptionRadio.Enabled as just computed.
        ErrorDetailsButton.Enabled = DefaultOptionRadio.Enabled And DefaultOptionRadio.Checked
        cmdNext.Enabled = (lvwFolders.Items.Count > 0)

    End Sub

    Private Sub ToggleFolderCheckStates()

        ' Passes False as the flag to the shared helper for lvwFolders.
        DomainTreeBuilder.ModifyListItemCheckState(lvwFolders, False)

    End Sub

    Private Sub OnEditFolderSettingsClick(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditFolderSettings.Click
        ' edit selected folder's settings
        If lvwFolders.SelectedItems.Count > 0 Then
            Dim oFolder As New SharedFolderInfo

            oFolder.SharedFolderName = lvwFolders.SelectedItems(0).Text
            oFolder.IncludeSubFolders = CBool(lvwFolders.SelectedItems(0).SubItems(1).Text)

            If lvwFolders.SelectedItems(0).SubItems(2).Text = "All" Or lvwFolders.SelectedItems(0).SubItems(2).Text = "Not Applicable" Then
                oFolder.SubFolderLevel = 0
            ElseIf Not IsNothing(Trim(lvwFolders.SelectedItems(0).SubItems(2).Text)) Then
                oFolder.SubFolderLevel = CShort(lvwFolders.SelectedItems(0).SubItems(2).Text)
            End If

            ' The shared folder collection and the folders listview travel with the options object
            ' into the dialog.
            oFolder.SharedFoldersListCollection = _collectedFolders
            oFolder.SourceSharedFoldersListview = lvwFolders

            ' The info is assigned before ShowDialog so the dialog has it when shown; the
            ' reference is cleared after the modal call returns.
            FolderOptionsForm.gSharedFolderInfo = oFolder
            FolderOptionsForm.ShowDialog()
            FolderOptionsForm = Nothing
            oFolder = Nothing

        Else
            MessageBox.Show("Select a folder in the list", "Admin Report Kit for Windows Enterprise", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If

    End Sub

    ''' <summary>
    ''' Writes the include flag and level into both the listview row and the matching
    ''' SharedFolderInfo. oFolderName must be a key already in cCol, since Collection.Item raises an
    ''' error for a missing key and nothing catches it here.
    ''' </summary>
    Private Sub ApplyFolderOptions(ByRef oListItem As ListViewItem, ByRef oFolderName As String, ByRef bIncludeSubFolders As Boolean, ByRef vSubFolderLevel As Short, ByRef cCol As Collection)
        ' oFolderName = LCase(Server name \ Path)

        Dim oFolder As SharedFolderInfo

        If Not oListItem Is Nothing Then
            ' Lowercasing reproduces the key used when AddSharedFolderItem filled the collection.
            oFolder = cCol.Item(LCase(oFolderName))

            If oListItem.SubItems.Count > 1 Then
                oListItem.SubItems(1).Text = bIncludeSubFolders

            Else
                oListItem.SubItems().Insert(1, New ListViewItem.ListViewSubItem(Nothing, bIncludeSubFolders))
            End If

            If bIncludeSubFolders Then
                ' A positive level is shown and stored as a number. For example, True with level 2
                ' gives column text "2" and SubFolderLevel 2, while level 0 gives "All". A
                ' negative level matches neither branch and leaves column 2 and the stored level
                ' unchanged.
                If vSubFolderLevel > 0 Then

                    If oListItem.SubItems.Count > 2 Then
                        oListItem.SubItems().Item(2).Text = vSubFolderLevel
                    Else
                        oListItem.SubItems().Insert(2, New ListViewItem.ListViewSubItem(Nothing, vSubFolderLevel))
                    End If
                    oFolder.SubFolderLevel = vSubFolderLevel

                ElseIf vSubFolderLevel = 0 Then
                    If oListItem.SubItems.Count > 2 Then
                        oListItem.SubItems().Item(2).Text = "All"
                    Else
                        oListItem.SubItems().Insert(2, New ListViewItem.ListViewSubItem(Nothing, "All"))
                    End If
                    oFolder.SubFolderLevel = 0
                End If

            ElseIf bIncludeSubFolders = False Then

                ' With sub-folders excluded, the column reads "Not Applicable" but the stored
                ' SubFolderLevel is left as it was.
                If oListItem.SubItems.Count > 2 Then
                    oListItem.SubItems().Item(2).Text = "Not Applicable"
                Else
                    oListItem.SubItems().Insert(2, New ListViewItem.ListViewSubItem(Nothing, "Not Applicable"))
                End If
            End If

            ' IncludeSubFolders is stored in every case, including the negative-level case that
            ' changes nothing else.
            oFolder.IncludeSubFolders = bIncludeSubFolders

            oFolder = Nothing
        End If
    End Sub

#End Region

#Region "Event handlers"

    ' Update the remove button state after accounts are added to the list
    Private Sub OnSelectedAccountsChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddAccntToList.Click
        ' Only refreshes the remove button's state after the add button is clicked.
        UpdateRemoveButtonState()

    End Sub

    ' Validate the entered share/folder path, resolve its domain and add it to the folders list
    Private Sub OnAddFolderClick(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddFolder.Click
        ' Trims the path and drops one trailing backslash, so "\\srv\share\" becomes
        ' "\\srv\share". It then checks UNC syntax and duplicates, resolves the domain, adds the
        ' folder checked, and clears the textbox. Runtime errors jump to L1 and are logged.
        On Error GoTo L1
        Dim stComputerName, stErrorMsg, stDomainDns, stDomainName As String
        Dim stFolderPath As String = ""
        stComputerName = ""
        stDomainName = ""
        stDomainDns = ""
        Dim oErrorInfo As Object = Nothing
        stErrorMsg = ""

        stFolderPath = Trim(txtFolderPath.Text)
        ' Only one trailing backslash is removed; a path ending in two keeps one.
        If Strings.Right(stFolderPath, 1) = "\" Then
            stFolderPath = Mid(stFolderPath, 1, Len(stFolderPath) - 1)
        End If

        If Not DomainTreeBuilder.IsValidUNCPath(stFolderPath) Then
            MsgBox("The share/folder UNC path is incorrect.", MsgBoxStyle.Exclamation, "ARKWE")
            Exit Sub
        End If

        If DomainTreeBuilder.ListItemPresent(lvwFolders, stFolderPath) Then
            MsgBox("The specified share/folder UNC path already exists in the list.", MsgBoxStyle.Exclamation, "ARKWE")
            Exit Sub
        End If

        ' When GB_FullVersion is False, the folder is refused unless the domain can be resolved to
        ' a non-empty name. AndAlso means the computer name is only parsed in that case, and if
        ' parsing fails the check is skipped.
        If Not mGlob.GB_FullVersion AndAlso DomainTreeBuilder.GetComputerNameFromUncPath(stFolderPath, stComputerName) Then
            If DomainTreeBuilder.GetComputerDomainName(stComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, stDomainName, stDomainDns, oErrorInfo) Then
                If mGlob.ISEmpty(stDomainName) Then
                    MsgBox("Unable to determine the domain to which the computer belongs.", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Sub
                End If
            Else
                stErrorMsg = "An unknown error occurred."
                If Not IsNothing(oErrorInfo) Then
                    ' Element 1 of the returned error info is shown as the message; without it the
                    ' generic text above is used.
                    stErrorMsg = oErrorInfo(1)
                    oErrorInfo = Nothing
                End If
                MsgBox("Unable to determine domain name to which the computer belongs." & vbCrLf & vbCrLf & "The following error occurred while connecting to " & Trim(stComputerName) & ":" & vbCrLf & stErrorMsg, MsgBoxStyle.Exclamation, "ARKWE")
                Exit Sub
            End If
        End If

        ' The lookup is repeated for every version, and its Boolean results are ignored; only the
        ' filled domain strings decide what is stored.
        DomainTreeBuilder.GetComputerNameFromUncPath(stFolderPath, stComputerName)
        DomainTreeBuilder.GetComputerDomainName(stComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, stDomainName, stDomainDns, oErrorInfo)
        ' The domain is attached only when both the NetBIOS and DNS names came back; otherwise the
        ' folder is added with an empty domain image key and Tag.
        If Not mGlob.ISEmpty(stDomainName) And Not mGlob.ISEmpty(stDomainDns) Then
            AddSharedFolderItem(lvwFolders, stFolderPath, _collectedFolders, stDomainName)
        Else
            AddSharedFolderItem(lvwFolders, stFolderPath, _collectedFolders, "")
        End If

        ' The lowercase key finds the item just added. If nothing was added, Items returns
        ' Nothing, setting Checked raises an error, and control jumps to L1.
        lvwFolders.Items(LCase(stFolderPath)).Checked = True
        UpdateFolderControlsState()
        txtFolderPath.Text = Nothing

        If Not IsNothing(oErrorInfo) Then
            oErrorInfo = Nothing
        End If
        Exit Sub

L1:
        ' The failure is logged under the handler's event-style name rather than the method's own
        ' name.
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdAddFolder_Click")
    End Sub

#End Region
#End Region
End Class
End Namespace
