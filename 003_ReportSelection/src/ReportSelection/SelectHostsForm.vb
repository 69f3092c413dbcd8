' Lets the user pick which hosts in the domain held in GStrDomain a report or scan covers, by one
' of three scan options: the domain-controller, server and workstation check boxes (shOption 0), a
' hand-built host list (1), or a saved scan profile (2). Form_Load reads the saved input option
' and scan option for TabName, fills lstFavourites from the stored host list and checks the
' matching radio button. On the first activation, Form_Activate reloads the data and, if no
' servers are stored for the domain, enumerates them; in Active Directory mode this goes through
' objStatusUpdater, whose ProcessStart handler runs LoadServers. shOption and PrevHostInputOption
' are kept in step by the radio button handler, and EnableDisableList and EnableOptions derive the
' controls' enabled states from them. OptionOK validates the choice, saves it and the host list,
' copies it into public fields and closes; GB_IsCancelled and formClosed tell the caller how the
' dialog ended.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports ARKWECommon
Imports Pelvera.Windows.Application.UI

Namespace ReportSelection
''' <summary>
''' Callers must set GStrDomain, GStrSrcTaskName and DomainbasedTabName before showing the form,
''' because Form_Load reads all three to build the caption, the blnCanceling flag and TabName.
''' </summary>
Friend Class SelectHostsForm
    Inherits System.Windows.Forms.Form

#Region "Fix Focus issue"
    ''' <summary>
    ''' Cleared in Form_Load and set by the first Form_Activate, so the loading in that handler runs
    ''' once. EnableDisableList only moves focus once this is True.
    ''' </summary>
    Dim blnIsFirstRun As Boolean
    ''' <summary>
    ''' False when GStrSrcTaskName is "", "ExportPlus" or "PrintPlus", and True otherwise. When
    ''' True, typed hosts are not looked up in the server tables, Form_Activate does no enumeration,
    ''' Browse opens a fresh chooser instance, and saved hosts are not inserted into the second
    ''' database.
    ''' </summary>
    Dim blnCanceling As Boolean
    ''' <summary>
    ''' Scan option: 0 for the check boxes, 1 for the host list, 2 for a scan profile. It is seeded
    ''' from the saved settings in Form_Load and then follows whichever radio button is checked.
    ''' </summary>
    Dim shOption As Short
#End Region

    ''' <summary>
    ''' Set False at load and True by Cancel, so a caller can tell a Cancel click from other ways
    ''' the form ended.
    ''' </summary>
    Public GB_IsCancelled As Boolean
    Public GStrSrcTaskName As String
    ''' <summary>
    ''' OptionOK sets this True as it starts. FormClosing reads it to decide formClosed and then
    ''' resets it to False.
    ''' </summary>
    Public blnCanProcess As Boolean = False
    Public GStrDomain As String
    ''' <summary>
    ''' Passed as the source name in every WriteToLog call made by this form.
    ''' </summary>
    Const strPgName As String = "ARKWE-Main-frmSelectHosts"

    '''''Get the recently used scan profile and select the same
    Private PrevHostInputOption As AppConstants.HostInputOption2
    ''' <summary>
    ''' Passed to GetReportHostInputOption in Form_Load and later to LoadSelectedScanProfile, which
    ''' selects the saved profile in cboScanProfiles.
    ''' </summary>
    Private rsScanProfiles As String
    Private mHostInputOption As AppConstants.ScanProfileType2
    ''' <summary>
    ''' Key for the saved input option and the domain scan option: DomainbasedTabName when no task
    ''' name is given, otherwise the task name itself.
    ''' </summary>
    Private TabName As String
    Public DomainbasedTabName As String
    ''' <summary>
    ''' Receives shOption on OK, and also on Cancel, but only when GStrSrcTaskName is empty.
    ''' </summary>
    Public sScanOption As Short

    ''' <summary>
    ''' True after any close that did not go through OptionOK, as decided in FormClosing.
    ''' </summary>
    Public formClosed As Boolean = False
    Public sScanProfileName As String

    ''' <summary>
    ''' These three receive the check box states on OK, only when no task name is given.
    ''' </summary>
    Public blnDCCheck As Boolean
    Public blnServerCheck As Boolean
    Public blnWorkstationCheck As Boolean

    Private strHostSelectorText As String = String.Empty

    ''' <summary>
    ''' Its ProcessStart event is handled below. Form_Activate starts the process "LoadServers" to
    ''' enumerate Active Directory hosts.
    ''' </summary>
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    ''''''''
    'Buffer to store the servers
    Private serverBuffer As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' blnOkClicked is set just before OptionOK closes the form. frmSelectHosts_FormClosed combines
    ''' the two flags to derive GB_IsCancelled.
    ''' </summary>
    Private blnStatus As Boolean = False
    Private blnOkClicked As Boolean = False

#Region "Handlers"
    ''' <summary>
    ''' Opens the profile dialog in edit mode for the selected profile. Items whose item data is -1
    ''' are skipped, matching EnableOptions, which disables OK and Edit for such items. Focus then
    ''' returns to the Edit button if it is still usable.
    ''' </summary>
    Private Sub ChangeScanProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditProfile.Click
        Dim sProfileDescription As String
        Dim sSelectedProfileName As String
        sProfileDescription = ""
        sSelectedProfileName = ""

        ' AndAlso keeps GetItemData from being called with SelectedIndex -1 when nothing is
        ' selected.
        If (cboScanProfiles.Items.Count > 0) AndAlso (cboScanProfiles.SelectedIndex >= 0) Then
            If GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                sSelectedProfileName = GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
                InvokeScanProfileDialog(cboScanProfiles, sSelectedProfileName, AppConstants.DispositionMode.spDispositionEditExisting, sProfileDescription, 1)
            End If
        End If

        If cmdEditProfile.Enabled And cmdEditProfile.Visible Then
            cmdEditProfile.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Always opens the dialog in create-new mode. It passes the selected profile name, or "" when
    ''' nothing is selected or the selected item has item data -1.
    ''' </summary>
    Private Sub NewScanProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewProfile.Click
        Dim sProfileDescription As String
        Dim sSelectedProfileName As String
        sProfileDescription = ""
        sSelectedProfileName = ""

        If (cboScanProfiles.Items.Count > 0) AndAlso (cboScanProfiles.SelectedIndex >= 0) Then
            If GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                sSelectedProfileName = GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
            End If
        End If

        InvokeScanProfileDialog(cboScanProfiles, sSelectedProfileName, AppConstants.DispositionMode.spDispositionCreateNew, sProfileDescription, 1)
    End Sub

    ''' <summary>
    ''' Decides whether OK is enabled. Option 0 needs at least one check box ticked. Option 1 is
    ''' always enabled, because OptionOK itself rejects an empty list. Option 2 also sets the Edit
    ''' button, and needs a selected item whose data is not -1. With option 2 and an empty combo,
    ''' nothing here changes.
    ''' </summary>
    Private Sub EnableOptions()
        If optScanOption0.Checked Then
            If DomainControllersCheck.Checked Or ServersCheck.Checked Or WorkstationsCheck.Checked Then
                cmdOK.Enabled = True
            Else
                cmdOK.Enabled = False
            End If
        ElseIf optScanOption1.Checked Then
            cmdOK.Enabled = True
        ElseIf (optScanOption2.Checked AndAlso cboScanProfiles.Items.Count > 0) Then
            If (GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) = -1) Then
                cmdOK.Enabled = False
                cmdEditProfile.Enabled = False
            Else
                cmdOK.Enabled = True
                cmdEditProfile.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the flag after EnableDisableList has run. Form_Activate calls this with False when
    ''' the domain has no computers, so every option, list and profile control is disabled and
    ''' Cancel is the only one of these buttons left usable.
    ''' </summary>
    Private Sub DisableControls(ByRef blnStatus As Boolean)
        EnableDisableList(blnStatus)

        lblNote.Enabled = blnStatus
        optScanOption0.Enabled = blnStatus
        optScanOption1.Enabled = blnStatus
        optScanOption2.Enabled = blnStatus
        cmdOK.Enabled = blnStatus
        cmdBrowse.Enabled = blnStatus

        cboScanProfiles.Enabled = blnStatus
        cmdNewProfile.Enabled = blnStatus
        cmdEditProfile.Enabled = blnStatus
    End Sub

    ''' <summary>
    ''' Rewrites the stored host list for the domain. Rows for the domain are deleted from the
    ''' DbName(".") database, and rows with a null TaskName are deleted from the ARKInfo.src store.
    ''' Each list entry is then added to the ARKInfo.src table through a recordset and, unless
    ''' blnCanceling, inserted into DbName(".") as well.
    ''' </summary>
    Private Sub SaveComputerListForDomain(ByVal domainname As String)
        On Error GoTo ErrHandler

        Dim cnntRpt As Object
        Dim cnntDB As Object
        Dim recDB As Object

        Dim i As Integer
        Dim tblName As String
        Dim criteria As String
        Dim hostdetail As String

        cnntRpt = Nothing
        cnntDB = Nothing
        recDB = Nothing

        tblName = "tblDomainSummaryHostsList"
        ' Both sides are lowercased, so "Corp" and "CORP" match the same stored rows.
        criteria = "lcase(DomainName) = " & LCase(Quotes(GStrDomain))

        If ADConnectionManager.BackEndDatabase = 0 Then
            Zap(tblName, GObj_DataHandler.DbName("."), criteria)
        End If

        ' The second delete is narrowed to null TaskName, so lists saved under a task name survive
        ' in ARKInfo.src, while every row of the domain is removed from the DbName(".") copy.
        criteria = criteria + " And TaskName is null"

        If ADConnectionManager.BackEndDatabase = 0 Then
            Zap(tblName, mGlob.CurrentPath("ARKInfo.src", True), criteria)
        End If

        cnntRpt = CreateObject("ADODB.Connection")

        If mGlob.OpenConnection(cnntRpt, mGlob.CurrentPath("ARKInfo.src", True)) Then
            cnntDB = CreateObject("ADODB.Connection")

            If mGlob.OpenConnection(cnntDB, GObj_DataHandler.DbName(".")) Then
                recDB = CreateObject("ADODB.Recordset")

                ' WHERE 1=2 returns no rows. The recordset only supplies the table's columns so
                ' that AddNew can append new rows.
                If mGlob.OpenRecordSet(recDB, "SELECT * FROM " & tblName & " WHERE 1=2", cnntRpt, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    For i = 0 To lstFavourites.Items.Count - 1
                        recDB.AddNew()
                        recDB.Fields("DomainName").Value = domainname
                        ' Drops everything up to the first backslash. For "DOM\HOST01", InStr
                        ' gives 4 and Mid starts at 5, giving "HOST01". With no backslash, InStr
                        ' gives 0 and Mid starts at 1, so the whole name is kept.
                        hostdetail = Mid(GetItemString(lstFavourites, i), InStr(GetItemString(lstFavourites, i), "\") + 1)
                        recDB.Fields("Host Name").Value = hostdetail
                        recDB.Update()

                        If Not blnCanceling Then
                            ' A nonzero state means the connection is still open, so the insert is
                            ' skipped if it has dropped.
                            If cnntDB.state Then
                                cnntDB.Execute("Insert into tblDomainSummaryHostsList (DomainName,[Host Name]) values (" & Quotes(domainname) & "," & Quotes(hostdetail) & ")", , adExecuteNoRecords)
                            End If
                        End If
                    Next i

                    mGlob.CloseRecordset(recDB, True)
                End If
                mGlob.CloseConnection(cnntDB)
            End If
            mGlob.CloseConnection(cnntRpt)
        End If

' Both the normal path and ErrHandler end here, so connections or a recordset that an error left
' open are closed.
ExitHandler:
        mGlob.CloseRecordset(recDB, True)
        mGlob.CloseConnection(cnntRpt)
        mGlob.CloseConnection(cnntDB)
        Exit Sub

ErrHandler:
        ' Errors are logged and swallowed. OptionOK carries on and closes the form even if saving
        ' failed.
        mGlob.WriteToLog(Err.Number, Err.Description, strPgName, "SaveComputerListForDomain")
        Resume ExitHandler
    End Sub

    Private Sub cboScanProfiles_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboScanProfiles.SelectedIndexChanged
        EnableOptions()
    End Sub

    ''' <summary>
    ''' Selecting all the text first means a rejected name stays highlighted for retyping. On Error
    ''' Resume Next makes the selection lines harmless on an empty list, where Count - 1 is -1.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
        On Error Resume Next

        txtComputer.SelectionStart = 0
        txtComputer.SelectionLength = Len(txtComputer.Text)
        Dim sHostName As String
        ' Names are stored trimmed and uppercased, so " host01 " and "HOST01" count as duplicates.
        sHostName = UCase(Trim(txtComputer.Text))

        If ComputerPasses(sHostName) Then
            lstFavourites.Items.Add(sHostName)
            txtComputer.Text = ""
        End If

        txtComputer.Focus()

        ' After a successful add, this selects the new entry, which is always the last one.
        lstFavourites.SelectedIndex = (lstFavourites.Items.Count - 1)
        lstFavourites.SetSelected((lstFavourites.Items.Count - 1), True)
        cmdRemove.Enabled = lstFavourites.Items.Count > 0
        EnableOptions()
    End Sub

    ''' <summary>
    ''' Rejects names containing "\" or "/" and names already in the list. Unless blnCanceling, it
    ''' also rejects names with no row for this domain in the server table of the current
    ''' enumeration mode; other modes skip that lookup. The argument is never modified.
    ''' </summary>
    Private Function ComputerPasses(ByRef servername As String) As Boolean
        ComputerPasses = False

        If (InStr(servername, "\") <> 0) Or (InStr(servername, "/") <> 0) Then
            MsgBox("Please enter computer name excluding the DOMAIN name", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "ARKWE")
            Exit Function
        ElseIf IsItemPresentInList(lstFavourites, servername, Nothing) Then
            ' The message shows the raw text box contents, not the trimmed, uppercased name that
            ' was tested.
            MsgBox(Quotes(txtComputer.Text) & " already added to the list of server(s)", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "ARKWE")
            Exit Function
        End If

        If Not blnCanceling Then
            Dim rptdblocation As String
            rptdblocation = String.Empty
            If ADConnectionManager.BackEndDatabase = 1 Then
                rptdblocation = "MainDB"
            End If

            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                Dim cmpservername As String
                ' The table name is GetSQLTablesName, plus "MainDB" when BackEndDatabase is 1,
                ' plus "tblServers". It is queried in the ARKMain.lst file when BackEndDatabase is
                ' 0, otherwise in the SQL database.
                cmpservername = "Select * from [" & ADConnectionManager.GetSQLTablesName & rptdblocation & "tblServers] where DomainName = " & Quotes(GStrDomain) & " And [Host Name] = " & Quotes(servername)

                If Not HasData(cmpservername, IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
                    MsgBox("The specified host was not found in the '" & GStrDomain & "' domain", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Function
                End If
            ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                Dim cmpservername As String
                cmpservername = "Select * from [" & ADConnectionManager.GetSQLTablesName & rptdblocation & "tblADServers] where DomainName = " & Quotes(GStrDomain) & " And [Host Name] = " & Quotes(servername)

                If Not HasData(cmpservername, IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
                    MsgBox("The specified host was not found in the '" & GStrDomain & "' domain", MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Function
                End If
            End If
        End If

        ComputerPasses = True
    End Function

    ''' <summary>
    ''' When not blnCanceling, the default My.Forms instance is shown with GBUnloadNow False and
    ''' then released, so the next Browse gets a fresh default instance. Otherwise the local
    ''' instance is shown with GBUnloadNow True. Enabled states are recomputed after the modal
    ''' dialog returns.
    ''' </summary>
    Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
        Dim frmChhusers As ARKWE.frmChooseComputers
        frmChhusers = New ARKWE.frmChooseComputers

        If Not blnCanceling Then
            My.Forms.frmChooseComputers.GBUnloadNow = False
            My.Forms.frmChooseComputers.GStr_SrcFrmName = Me.Name
            My.Forms.frmChooseComputers.GStrDomainName = GStrDomain
            My.Forms.frmChooseComputers.ShowDialog()
            My.Forms.frmChooseComputers = Nothing
        Else
            frmChhusers.GBUnloadNow = True
            frmChhusers.GStr_SrcFrmName = Me.Name
            frmChhusers.GStrDomainName = GStrDomain
            frmChhusers.ShowDialog()
            frmChhusers = Nothing
        End If

        EnableOptions()
        EnableDisableList(True)
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        'If scanned from menu and cancel is clicked set scanoption to previous option
        If GStrSrcTaskName = "" Then
            sScanOption = shOption
        End If
        ' Close then raises FormClosing, which sets formClosed if OptionOK has not set
        ' blnCanProcess.
        GB_IsCancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clears and reloads lstFavourites from the ARKInfo.src store for the domain. With no task
    ''' name, or ExportPlus or PrintPlus, only rows with a null TaskName are read. Otherwise only
    ''' rows whose task name matches case-insensitively are read. A forward-only, read-only cursor
    ''' is used because the rows are read once, in order.
    ''' </summary>
    Private Sub GetComputersAndAddToList()
        'Get computers and add host
        Dim ADOCon As Object
        Dim ADORec As Object

        Dim sSQLRes As String = ""
        Dim rptdblocation As String = ""

        lstFavourites.Items.Clear()
        If Not blnCanceling Then
            rptdblocation = "tblDomainSummaryHostsList"
        End If

        sSQLRes = "Select * from " & rptdblocation & " where lcase(DomainName) = " & LCase(Quotes(GStrDomain))
        Select Case GStrSrcTaskName
            Case "", "ExportPlus", "PrintPlus"
                sSQLRes = sSQLRes & " And TaskName is null"
            Case Else
                sSQLRes = sSQLRes & " And lcase(TaskName) = " & LCase(Quotes(GStrSrcTaskName))
        End Select

        ADOCon = CreateObject("ADODB.Connection")
        If mGlob.OpenConnection(ADOCon, mGlob.CurrentPath("ARKInfo.src", True)) Then
            ADORec = CreateObject("ADODB.Recordset")

            If mGlob.OpenRecordSet(ADORec, sSQLRes, ADOCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) = True Then
                While Not ADORec.EOF
                    lstFavourites.Items.Add(ADORec.Fields("Host Name").Value)
                    ADORec.MoveNext()
                End While
                mGlob.CloseRecordset(ADORec, True)
            End If
            mGlob.CloseConnection(ADOCon)
        End If
    End Sub

    ''' <summary>
    ''' If focus is in the text box and it holds text, OK first adds that host and stops, so a
    ''' second click is needed to confirm. Otherwise the handler validates the chosen input, saves
    ''' the input option and host list, publishes the choice and closes.
    ''' </summary>
    Private Sub OptionOK(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        On Error GoTo ErrHandler

        Dim ProfileType As AppConstants.ScanProfileType2
        Dim blnHasData As Boolean
        Dim ScanProfileName As String = ""

        blnCanProcess = True
        blnHasData = False

        Dim ret As Boolean = True

        If Not Me.ActiveControl Is Nothing Then
            If LCase(Me.ActiveControl.Name) = "txtcomputer" Then
                If VB.Len(Trim(txtComputer.Text)) <> 0 Then
                    cmdAdd_Click(cmdAdd, New System.EventArgs)
                    ret = False
                End If
            End If
        End If

        If ret = False Then
            Exit Sub
        End If

        Cursor.Current = Cursors.WaitCursor

        ' For network input, option 1 requires at least one listed host. Option 0 needs no check
        ' here, because EnableOptions keeps OK disabled until a check box is ticked.
        If PrevHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
            If shOption = 1 Then
                If (lstFavourites.Items.Count <= 0) Then
                    MessageBox.Show("Select atleast one server.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If
            SetDomainScanOption(GStrDomain, shOption, TabName, "", False)
        ElseIf PrevHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
            If cboScanProfiles.Items.Count > 0 Then
                If cboScanProfiles.SelectedIndex > -1 Then
                    If GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                        ScanProfileName = GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)

                        '''''Get the selected profile type
                        If GetScanProfileType(ScanProfileName, ProfileType) Then
                        Else
                            ' If the profile type lookup fails, OK stops with the dialog left open
                            ' and the profile not applied.
                            Cursor.Current = Cursors.Default
                            MsgBox("Unable to retrive profile type for " & Quotes(ScanProfileName) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "ARKWE")
                            Exit Sub
                        End If

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' Saves the profile's computers for this domain and reports whether
                            ' any were found. An empty result blocks OK, so a profile that matches
                            ' nothing in the domain cannot be chosen.
                            blnHasData = SaveComputerListForScanProfile(GObj_DataHandler.DbName("."), ScanProfileName, GStrDomain)
                        Else
                            blnHasData = SaveComputerListForScanProfileSQL(GObj_DataHandler.SingleSQLDbName("."), ScanProfileName, GStrDomain, GObj_DataHandler.GetTableResName("."))
                        End If

                        If Not blnHasData Then
                            Cursor.Current = Cursors.Default
                            MsgBox("No computers were found in the " & Quotes(GStrDomain) & " domain for the " & Quotes(ScanProfileName) & " profile.", MsgBoxStyle.Exclamation, "ARKWE")
                            If cboScanProfiles.Enabled Then cboScanProfiles.Focus()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        ' In network mode, ProfileType keeps its default value and ScanProfileName is "".
        SaveReportHostInputOption(TabName, Nothing, False, PrevHostInputOption, ScanProfileName, ProfileType)

        ' The host list is rewritten whatever the input option, so with option 0 or 2 the list's
        ' current contents replace what was stored.
        If ADConnectionManager.BackEndDatabase = 0 Then
            SaveComputerListForDomain(GStrDomain)
        Else
            SaveComputerListForDomainSQL(GStrDomain)
        End If

        'To maintain form level var for domain based tab
        If GStrSrcTaskName = "" Then
            sScanOption = shOption
            sScanProfileName = ScanProfileName
            blnDCCheck = DomainControllersCheck.Checked
            blnServerCheck = ServersCheck.Checked
            blnWorkstationCheck = WorkstationsCheck.Checked
        End If
        blnOkClicked = True
        ' Close raises FormClosing while blnCanProcess is True, so formClosed stays False.
        ' Execution then falls through to ExitHandler to restore the cursor.
        Me.Close()

ExitHandler:
        Cursor.Current = Cursors.Default
        Exit Sub

ErrHandler:
        ' Logged under the name "cmdOK_Click" rather than this method's name.
        mGlob.WriteToLog(Err.Number, Err.Description, strPgName, "cmdOK_Click")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Removes the selected host and keeps a selection near it. With 3 items and index 2 removed, 2
    ''' remain; 2 exceeds the last index 1, so index 1 is selected. With nothing selected,
    ''' RemoveAt(-1) fails and On Error Resume Next moves on.
    ''' </summary>
    Private Sub cmdRemove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click
        On Error Resume Next

        Dim iListIndex As Short

        'Get the currently selected item in the list box
        iListIndex = lstFavourites.SelectedIndex

        lstFavourites.Items.RemoveAt(iListIndex)
        lstFavourites.Refresh()

        If lstFavourites.Items.Count = 0 Then
            cmdRemove.Enabled = False
        Else
            If iListIndex > (lstFavourites.Items.Count - 1) Then
                iListIndex = (lstFavourites.Items.Count - 1)
            End If

            lstFavourites.SelectedIndex = iListIndex
            lstFavourites.SetSelected(iListIndex, True)
        End If

        cmdRemove.Enabled = (lstFavourites.Items.Count > 0)
        EnableOptions()
    End Sub

    ''' <summary>
    ''' Activated fires every time the form regains focus, so the blnIsFirstRun guard limits the
    ''' loading to the first time. Refresh and DoEvents paint the form before the slow database work
    ''' starts.
    ''' </summary>
    Private Sub Form_Activate(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        On Error GoTo ErrHandler

        Dim Tnode As TreeNode = Nothing
        Dim blnHasServerData As Boolean
        Dim scnt As Integer

        If blnIsFirstRun = False Then
            blnIsFirstRun = True
            Me.Refresh()
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor
            If ADConnectionManager.BackEndDatabase = 0 Then
                GetComputersAndAddToList()
            Else
                GetComputersAndAddToListSQL()
            End If

            LoadSavedProfiles(cboScanProfiles)

            EnableOptions()
            EnableDisableList(True)

            blnHasServerData = True

            If Not blnCanceling Then
                ' Server existence is only checked for options 0 and 1; a scan profile brings its
                ' own computers.
                If shOption = 0 Or shOption = 1 Then
                    Dim dbrptname As String = String.Empty
                    If ADConnectionManager.BackEndDatabase = 1 Then
                        dbrptname = "MainDB"
                    End If
                    If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then

                        Dim strchkserver As String
                        strchkserver = "Select * from [" & ADConnectionManager.GetSQLTablesName & dbrptname & "tblServers] where DomainName =" & Quotes(GStrDomain)

                        ' With no stored browser-service servers for the domain,
                        ' GetComputersInDomain is called with the ARKMain.lst path. A returned
                        ' count of 0 disables the controls and reports the empty domain.
                        If Not HasData(strchkserver, IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
                            scnt = ARKWECommon.Utilities.GetComputersInDomain(GStrDomain, mGlob.CurrentPath("ARKMain.lst", True))
                            If scnt = 0 Then '' No Computers Found
                                Cursor.Current = Cursors.Default
                                DisableControls(False)
                                PopulateError()
                                blnHasServerData = False
                                MsgBox("No servers/workstations found in " & Quotes(GStrDomain), MsgBoxStyle.Information, "ARKWE")
                            End If
                        End If

                    ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then

                        ' With option 0 in this mode the list is cleared, so an OK afterwards
                        ' stores an empty host list for the domain.
                        If shOption = 0 Then
                            lstFavourites.Items.Clear()
                        End If
                        Dim ADServer As String
                        ADServer = "Select * from [" & ADConnectionManager.GetSQLTablesName & dbrptname & "tblADServers] where DomainName =" & Quotes(GStrDomain)

                        If Not HasData(ADServer, IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
                            ' serverBuffer is cleared so its count reflects only this run.
                            ' StartProcess raises ProcessStart, whose handler calls LoadServers,
                            ' and the count is read after StartProcess returns.
                            serverBuffer.Clear()
                            objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                            scnt = serverBuffer.Count
                            If (scnt = 0) Then '' No Computers Found
                                Cursor.Current = Cursors.Default
                                DisableControls(False)
                                PopulateError()
                                blnHasServerData = False
                                MsgBox("No servers/workstations found in " & Quotes(GStrDomain), MsgBoxStyle.Information, "ARKWE")
                                Tnode = Nothing
                                If GStrSrcTaskName = "" Then
                                End If
                                If Tnode IsNot Nothing Then
                                    Tnode.ImageKey = "domainerror"
                                    Tnode.SelectedImageKey = "domainerror"
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Application.DoEvents()
            ' The saved profile is reselected only when servers were found. Otherwise the combo
            ' stays as LoadSavedProfiles left it.
            If blnHasServerData = True Then
                LoadSelectedScanProfile(rsScanProfiles, cboScanProfiles)
            End If
        End If

ExitHandler:
        ' LockWindowUpdate(0) releases any window-update lock held by the process, on every exit
        ' path.
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
        Exit Sub
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, strPgName, "Form_Activate")
        Resume ExitHandler
    End Sub

    'Populate(Servers and DC)
    Private Sub Form_Load(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' blnCanceling and TabName must be set before the saved options are read and the list is
        ' loaded, because both are used by the calls that follow.
        If GStrSrcTaskName = "" Then
        End If

        GB_IsCancelled = False

        blnIsFirstRun = False

        cmdAdd.Enabled = False

        Cursor.Current = Cursors.WaitCursor

        'Display header
        Dim bmpTemp As Bitmap
        ' The window icon is made from the "domains" bitmap in the shared image list.
        bmpTemp = DirectCast(My.Forms.frmImageList.ImgToolBar.Images("domains"), Bitmap)
        Me.Icon = System.Drawing.Icon.FromHandle(bmpTemp.GetHicon())

        If (GStrSrcTaskName = "" Or GStrSrcTaskName = "ExportPlus" Or GStrSrcTaskName = "PrintPlus") Then
            blnCanceling = False
        Else
            blnCanceling = True
        End If

        If GStrSrcTaskName = "" Then
        End If

        Me.Text = "Scan option for '" & GStrDomain & "'"

        If ISEmpty(GStrSrcTaskName) Then
            TabName = DomainbasedTabName
        Else
            TabName = GStrSrcTaskName
        End If

        '''' Moved from Form_Initialize
        PrevHostInputOption = GetReportHostInputOption(TabName, Nothing, False, rsScanProfiles, mHostInputOption)
        ' A saved scan-profile input always means option 2. Otherwise the saved domain scan option
        ' for this tab is used.
        If PrevHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
            shOption = GetDomainScanOption(GStrDomain, TabName, "", False)
        Else
            shOption = 2
        End If

        ' This runs before any radio button is set below, so it only reflects the buttons' initial
        ' state. The assignments below recompute it through the CheckedChanged handler.
        If optScanOption0.Checked Or optScanOption1.Checked Or optScanOption2.Checked Then
            cmdOK.Enabled = True
        Else
            cmdOK.Enabled = False
        End If

        'Get list of servers
        EnableDisableList(True)

        If ADConnectionManager.BackEndDatabase = 0 Then
            GetComputersAndAddToList()
        Else
            GetComputersAndAddToListSQL()
        End If

        ' Setting Checked raises optScanOption_CheckedChanged, which sets shOption and
        ' PrevHostInputOption again and refreshes enabled states. A value outside 0 to 2 leaves
        ' every button as it is.
        If shOption = 0 Then
            optScanOption0.Checked = True
        ElseIf shOption = 1 Then
            optScanOption1.Checked = True
        ElseIf shOption = 2 Then
            optScanOption2.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Marks a tree node with the error image and renames its first child. It returns at once when
    ''' no node has been assigned.
    ''' </summary>
    Private Sub PopulateError()
        Dim tn As TreeNode = Nothing
        If GStrSrcTaskName = "" Then

        End If
        If tn Is Nothing Then
            Exit Sub
        End If
        tn.ImageKey = "domainerror"
        If tn.GetNodeCount(False) > 0 Then
            tn.FirstNode.Text = "No Servers/Workstations found"
            tn.FirstNode.ImageKey = "computererror"
        End If

    End Sub

    ''' <summary>
    ''' Each control is enabled only when blnEnable is True and its own radio button is checked. Add
    ''' additionally needs non-blank text, and Remove needs at least one listed host.
    ''' </summary>
    Private Sub EnableDisableList(Optional ByVal blnEnable As Boolean = True)
        lblNote.Enabled = blnEnable And optScanOption0.Checked
        lblCaption.Enabled = blnEnable And optScanOption1.Checked

        txtComputer.Enabled = blnEnable And optScanOption1.Checked
        lstFavourites.Enabled = blnEnable And optScanOption1.Checked
        cmdRemove.Enabled = (blnEnable And optScanOption1.Checked And lstFavourites.Items.Count > 0)
        cmdBrowse.Enabled = blnEnable And optScanOption1.Checked

        cmdAdd.Enabled = (blnEnable And optScanOption1.Checked And (VB.Len(Trim(txtComputer.Text)) > 0))

        cboScanProfiles.Enabled = blnEnable And optScanOption2.Checked
        cmdNewProfile.Enabled = blnEnable And optScanOption2.Checked
        cmdEditProfile.Enabled = blnEnable And optScanOption2.Checked

        DomainControllersCheck.Enabled = blnEnable And optScanOption0.Checked
        WorkstationsCheck.Enabled = blnEnable And optScanOption0.Checked
        ServersCheck.Enabled = blnEnable And optScanOption0.Checked

        If blnIsFirstRun = True Then
            If optScanOption1.Checked Then
                If txtComputer.Enabled Then
                    txtComputer.Focus()
                End If
            ElseIf optScanOption2.Checked Then
                If cboScanProfiles.Enabled Then
                    cboScanProfiles.Focus()
                End If
            ElseIf optScanOption0.Checked Then
                ' Focusing the three boxes in turn leaves focus on WorkstationsCheck.
                If DomainControllersCheck.Enabled = True And ServersCheck.Enabled = True And WorkstationsCheck.Enabled = True Then
                    DomainControllersCheck.Focus()
                    ServersCheck.Focus()
                    WorkstationsCheck.Focus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' eventArgs.Cancel is read and written back unchanged, so closing is never blocked here.
    ''' formClosed becomes True whenever blnCanProcess is False, and the reset lets the next close
    ''' be judged afresh.
    ''' </summary>
    Private Sub Form_QueryUnload(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        formClosed = False
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        If UnloadMode = CloseReason.None Then
            If (GStrSrcTaskName = "") Then
            End If
        End If

        'Form is closed by X
        If blnCanProcess = False Then
            formClosed = True
        End If

        eventArgs.Cancel = Cancel
        blnCanProcess = False
    End Sub

    ''' <summary>
    ''' All three buttons share this handler. Only the newly checked button acts, since the one
    ''' being unchecked arrives with Checked False. TabIndex 1, 3 and 10 map to shOption 0, 1 and 2,
    ''' and only TabIndex 10 selects scan-profile input.
    ''' </summary>
    Private Sub optScanOption_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optScanOption2.CheckedChanged, optScanOption1.CheckedChanged, optScanOption0.CheckedChanged
        If eventSender.Checked Then
            Dim Index As Short = eventSender.TabIndex

            If Index = 1 Then
                shOption = 0
            ElseIf Index = 3 Then
                shOption = 1
            ElseIf Index = 10 Then
                shOption = 2
            End If

            If Index = 10 Then
                PrevHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile
            Else
                PrevHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork
            End If

            EnableDisableList(True)
            EnableOptions()
        End If
    End Sub

    'Check whether ADD button should be enabled or not
    Private Sub txtComputer_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtComputer.TextChanged
        cmdAdd.Enabled = (VB.Len(Trim(txtComputer.Text)) > 0)
    End Sub

    'Sends the entry to upper case letter
    Private Sub txtComputer_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtComputer.KeyPress
        ' Each typed character is uppercased before it reaches the text box. Enter, code 13, adds
        ' the host as if Add were clicked.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        KeyAscii = Asc(UCase(Chr(KeyAscii)))

        If KeyAscii = 13 Then
            'Add to the list
            cmdAdd_Click(cmdAdd, New System.EventArgs)
        End If

        eventArgs.KeyChar = Chr(KeyAscii)

        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Acts only while OK is hidden: Enter in the host text box then adds a non-blank name. Any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub frmSelectHosts_KeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            If cmdOK.Visible = False Then 'Added to not to consider ENTER key under scanProfile  
                If eventArgs.KeyCode = Keys.Enter And txtComputer.Focused Then
                    If VB.Len(Trim(txtComputer.Text)) <> 0 Then
                        cmdAdd_Click(cmdAdd, New System.EventArgs)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    '''''' Save the selected domains/servers
    Private Sub SaveComputerListForDomainSQL(ByVal domainname As String)
        ' SQL counterpart of SaveComputerListForDomain. It deletes the domain's rows from the
        ' tblResName-prefixed table in GetSQLDBName, and, when BackEndDatabase is 1, the
        ' null-TaskName rows of the Info-prefixed table in SingleSQLDbName. It then appends each
        ' host to the Info table through an empty recordset and, unless blnCanceling, inserts it
        ' into the tblResName table as well.
        On Error GoTo ErrHandler

        Dim cnntRpt As Object
        Dim cnntDB As Object
        Dim recDB As Object

        Dim i As Integer
        Dim srcTable As String
        Dim criteria As String
        Dim hostdetail As String
        Dim tblResName As String = String.Empty

        cnntRpt = Nothing
        cnntDB = Nothing
        recDB = Nothing

        '''Custom Criteria''
        criteria = "LOWER(DomainName) = " & LCase(Quotes(GStrDomain))
        srcTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblDomainSummaryHostsList]"
        tblResName = GObj_DataHandler.GetTableResName(".")
        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & tblResName & "tblDomainSummaryHostsList]", ADConnectionManager.GetSQLDBName(), criteria)
        criteria = criteria + " And TaskName is null"

        If ADConnectionManager.BackEndDatabase = 1 Then
            ZapSQLTable(srcTable, GObj_DataHandler.SingleSQLDbName("."), criteria)
        End If

        If OpenDBConnectionEx(cnntRpt, ADConnectionManager.GetSQLDBName()) Then
            If OpenDBConnectionEx(cnntDB, GObj_DataHandler.SingleSQLDbName(".")) Then
                If mGlob.OpenRecordsetEx(cnntRpt, recDB, "SELECT * FROM " & srcTable & " WHERE 1=2") Then
                    For i = 0 To lstFavourites.Items.Count - 1
                        recDB.AddNew()
                        recDB.Fields("DomainName").Value = domainname
                        ' As in the non-SQL version, any "DOMAIN\" prefix is stripped from each
                        ' list entry.
                        hostdetail = Mid(GetItemString(lstFavourites, i), InStr(GetItemString(lstFavourites, i), "\") + 1)
                        recDB.Fields("Host Name").Value = hostdetail
                        recDB.Update()

                        If Not blnCanceling Then
                            If cnntDB.state Then
                                cnntDB.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblDomainSummaryHostsList] (DomainName,[Host Name]) values (" & Quotes(domainname) & "," & Quotes(hostdetail) & ")", , adExecuteNoRecords)
                            End If
                        End If
                    Next i

                    CloseRecordsetEx(recDB)
                End If
                CloseDBConnectionEx(cnntDB)
            End If
            CloseDBConnectionEx(cnntRpt)
        End If

ExitHandler:
        CloseRecordsetEx(recDB)
        CloseDBConnectionEx(cnntRpt)
        CloseDBConnectionEx(cnntDB)
        Exit Sub

ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, strPgName, "SaveComputerListForDomainSQL")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' SQL counterpart of GetComputersAndAddToList. It reads the Info-prefixed table in
    ''' GetSQLDBName with the same task-name filter, using LOWER for case-insensitive matches.
    ''' </summary>
    Private Sub GetComputersAndAddToListSQL()
        Dim cnFav As Object = Nothing
        Dim rsFav As Object = Nothing
        Dim sSQLRes As String = ""
        Dim rptdblocation As String = ""

        lstFavourites.Items.Clear()
        If Not blnCanceling Then
            rptdblocation = "[" & ADConnectionManager.GetSQLTablesName & "InfotblDomainSummaryHostsList]"
        End If

        sSQLRes = "Select * from " & rptdblocation & " where LOWER(DomainName) = " & LCase(Quotes(GStrDomain))
        Select Case GStrSrcTaskName
            Case "", "ExportPlus", "PrintPlus"
                sSQLRes = sSQLRes & " And TaskName is null"
            Case Else
                sSQLRes = sSQLRes & " And LOWER(TaskName) = " & LCase(Quotes(GStrSrcTaskName))
        End Select

        If OpenDBConnectionEx(cnFav, ADConnectionManager.GetSQLDBName()) Then
            If mGlob.OpenRecordsetEx(cnFav, rsFav, sSQLRes) Then
                While Not rsFav.EOF
                    lstFavourites.Items.Add(rsFav.Fields("Host Name").Value)
                    rsFav.MoveNext()
                End While

                CloseRecordsetEx(rsFav)
            End If
            CloseDBConnectionEx(cnFav)
        End If
    End Sub
    ''''''''''''''''''''''''''''

    Private Sub ShowToolTip(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles InfoButton.Click
        ShowTipForComputerProfile(Me.info, Me.cboScanProfiles, Me.cboScanProfiles)
    End Sub

    Private Sub SelectHostsForm_ImeModeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ImeModeChanged
    End Sub


    ''' <summary>
    ''' Ticking or clearing any of the three check boxes re-evaluates whether OK is allowed.
    ''' </summary>
    Private Sub OptionCheckChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles DomainControllersCheck.CheckedChanged, ServersCheck.CheckedChanged, WorkstationsCheck.CheckedChanged
        EnableOptions()
    End Sub

    ''' <summary>
    ''' Loads all the servers in the specified domain 
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        ' Posts the status text through Invoke when called off the UI thread. It then deletes the
        ' domain's stored AD servers, refills serverBuffer, saves the buffer and returns it. On an
        ' exception it logs and returns Nothing.
        Dim statusUpdater As ProcessStatusUpdater = Nothing
        Try
            If objStatusUpdater.UpdaterUI.InvokeRequired Then
                statusUpdater = New ProcessStatusUpdater(False)
                statusUpdater = Me.objStatusUpdater
                objStatusUpdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate("Collecting server list for '" & GStrDomain & "' Domain...")))
            Else
                objStatusUpdater.OnProcessStatusUpdate("Collecting server list for '" & GStrDomain & "' Domain...")
            End If
            ' objStatusUpdater is handed to ADConnectionManager before the enumeration calls.
            ADConnectionManager.processupdater = Me.objStatusUpdater

            If (ADConnectionManager.BackEndDatabase = 0) Then
                ' The delete runs in the ARKMain.lst file when BackEndDatabase is 0, or in the
                ' MainDB-prefixed SQL table when it is 1.
                Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(GStrDomain))
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName(), "DomainName=" & Quotes(GStrDomain))
            End If

            ADConnectionManager.StoredADComputersForDomain(GStrDomain, serverBuffer, False, False, False)

            ADConnectionManager.SaveADComputerListToDB(GStrDomain, serverBuffer)
            Return serverBuffer
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, strPgName, "LoadServers")
        End Try
        Return Nothing
    End Function


    'Thread handler for the fetching servers and DC's
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        ' Enumeration cannot be cancelled and shows a marquee bar. Only the process name
        ' "LoadServers" triggers any work.
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            Select Case e.ProcessName
                Case "LoadServers"
                    LoadServers()
            End Select

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, strPgName, "objStatusUpdater_ProcessStart")
        End Try
    End Sub

    Private Sub frmSelectHosts_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' GB_IsCancelled becomes False only when OK was clicked and blnStatus is still False;
        ' blnStatus keeps its initial False in this form.
        If blnStatus = False And blnOkClicked = True Then
            GB_IsCancelled = False
        Else
            GB_IsCancelled = True
        End If
    End Sub
#End Region

End Class
End Namespace
