' Collects the data for one built-in report and shows it in the grid, with status labels and
' toolbar actions that export or email the result. Collect sets the refresh flag and opens a modal
' progress dialog whose controller is handed this form; Prepare shows that dialog's wait state,
' runs CollectReport and then closes it. CollectReport, and CollectGroupReport for Report18, give
' a Reports object the selection in objSelectionInfo and start collection. They fill the grid from
' the resulting query against the "Reports" database, picked by
' ADConnectionManager.BackEndDatabase (0 or 1), and keep that query and database name for later
' export. The code shares global state across calls: GObj_DataHandler, the backend switch and
' DomainTreeBuilder's shared report fields. Every collect path brackets its grid work between
' LockWindowUpdate on this form's handle and LockWindowUpdate(0).
Imports System.Text
Imports SELLETOCommon
Imports WelraTor

Namespace ReportSelection
Partial Friend Class BuiltinReportForm
    Inherits System.Windows.Forms.Form
    'Program Identifier 
    Private Const gstrMODULENAME As String = "SELLETO-Main-frmBuiltinReport"

    ''' <summary>
    ''' Title written into export and email settings; the collect methods set it from the report
    ''' display name, and the export button sets it again before use.
    ''' </summary>
    Private strReportHeaderName$

    ''' <summary>
    ''' Last query used to fill the grid; export and email for non-permission reports reuse it as
    ''' is, so it must be set by a collect call before those buttons are used.
    ''' </summary>
    Private strReportViewerSQLQuery$

    ''' <summary>
    ''' Name of the database the stored query was run against, set in the same step as
    ''' ReportViewerSQLQuery and passed with it to export and email.
    ''' </summary>
    Private strReportDBName$

    ''' <summary>
    ''' Grid header text taken from the Reports object after a non-permission collection.
    ''' </summary>
    Private strCurrFieldDisplayName As String

    Private blnActivated As Boolean = False

    ''' <summary>
    ''' Starts as a new empty selection so Load can read ReportName and IspermissionReport; callers
    ''' replace it through BRSelectionInfoObject before collecting.
    ''' </summary>
    Private objSelectionInfo As SELLETO.BuiltinReportSelectionInfo = New SELLETO.BuiltinReportSelectionInfo()

    Friend WithEvents BackgroundCollector As System.ComponentModel.BackgroundWorker = New System.ComponentModel.BackgroundWorker()

    ''' <summary>
    ''' Declared WithEvents, so any Handles bindings follow whichever controller is assigned;
    ''' Collect assigns a new one on each run, and the collect methods read window handles and text
    ''' controls from the current one.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDialogController = New ProgressDialogController()

    ''' <summary>
    ''' Refresh flag stored by Collect and read back by Prepare through isReferesh, so it reaches
    ''' CollectReport across the modal dialog.
    ''' </summary>
    Private blnIsRefresh As Boolean = False

    ''' <summary>
    ''' Shown after "Generated on:" in the status panel; it is cleared and then passed to the report
    ''' status lookups in CollectReport and CollectGroupReport.
    ''' </summary>
    Private strReportDate As String = String.Empty

    ''' <summary>
    ''' Shared by every instance of this form, so one form's count is visible to all; CollectReport
    ''' reads it through CollectedRecordCount.
    ''' </summary>
    Public Shared intRecordCount As Integer

    Private strResourceName As String

    Public blnFrmLoaded As Boolean = False

    Private strSelectedDomain As String

    Private strSelectedHost As String

    ''' <summary>
    ''' InitializeComponent must run first so the controls exist before SetDataHandler is given this
    ''' form.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Err.Number here is whatever the VB error state holds at this moment, not a result of
        ' SetDataHandler.
        mGlob.WriteToLog(Err.Number, "SetDataHandler - Started", gstrMODULENAME, "New")
        ' The same SetDataHandler call is repeated in Load and on every activation.
        SetDataHandler(Me, "Reports", Nothing, Nothing)
        mGlob.WriteToLog(Err.Number, "SetDataHandler - Ended", gstrMODULENAME, "New")
    End Sub

    Public Property Selected_Domain As String
        Get
            Return strSelectedDomain
        End Get
        Set(value As String)
            strSelectedDomain = value
        End Set
    End Property

    Public Property Selected_Host As String
        Get
            Return strSelectedHost
        End Get
        Set(value As String)
            strSelectedHost = value
        End Set
    End Property

    Public Property ReportDate As String
        Get
            Return strReportDate
        End Get
        Set(value As String)
            strReportDate = value
        End Set
    End Property

    Public Property ResourceName As String
        Get
            Return strResourceName
        End Get
        Set(value As String)
            strResourceName = value
        End Set
    End Property

    ''' <summary>
    ''' Read by Prepare to decide whether CollectReport runs as a refresh; written by Collect before
    ''' it opens the dialog.
    ''' </summary>
    Public Property isReferesh As Boolean
        Get
            Return blnIsRefresh
        End Get
        Set(value As Boolean)
            blnIsRefresh = value
        End Set
    End Property

    ''' <summary>
    ''' Whatever object is assigned here is read by every later collect, export and email call, so
    ''' replacing it between collect and export changes what gets exported.
    ''' </summary>
    Public Property BRSelectionInfoObject As SELLETO.BuiltinReportSelectionInfo
        Get
            Return objSelectionInfo
        End Get
        Set(value As SELLETO.BuiltinReportSelectionInfo)
            objSelectionInfo = value
        End Set
    End Property

    Public Property ReportHeaderName As String
        Get
            Return strReportHeaderName
        End Get

        Set(value As String)
            strReportHeaderName = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the shared intRecordCount, so all open report forms read and write one value.
    ''' </summary>
    Public Shared Property CollectedRecordCount As Integer
        Get
            Return intRecordCount
        End Get
        Set(value As Integer)
            intRecordCount = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the collect methods; export reads it through this property, while the email branch
    ''' reads the backing field directly.
    ''' </summary>
    Public Property ReportViewerSQLQuery As String
        Get
            Return strReportViewerSQLQuery
        End Get
        Set(value As String)
            strReportViewerSQLQuery = value
        End Set
    End Property

    Public Property ReportDBName As String
        Get
            Return strReportDBName
        End Get
        Set(value As String)
            strReportDBName = value
        End Set
    End Property

    Public Property FieldDisplayName As String
        Get
            Return strCurrFieldDisplayName
        End Get
        Set(value As String)
            strCurrFieldDisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Runs each time the form becomes active, so switching back to this window repeats the
    ''' SetDataHandler call for this form.
    ''' </summary>
    Private Sub frmBuiltinReport_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        mGlob.WriteToLog(Err.Number, "SetDataHandler - Started", gstrMODULENAME, "frmBuiltinReport_Activated")
        SetDataHandler(Me, "Reports", Nothing, Nothing)
        mGlob.WriteToLog(Err.Number, "SetDataHandler - Ended", gstrMODULENAME, "frmBuiltinReport_Activated")
    End Sub

    Private Sub frmBuiltinReport_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' FormUnLoad runs first; the shared StopMerge flag is then set back to False after it.
        FormUnLoad()
        StopMerge = False
    End Sub

    Private Sub frmBuiltinReport_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim KeyCode As Short = CShort(e.KeyCode)
        ' KeyData keeps modifier bits above the low 16 key bits, so integer division by &H10000
        ' moves them down: Shift (&H10000) gives 1, Control (&H20000) gives 2, Alt (&H40000) gives
        ' 4, and Ctrl+Shift gives 3.
        Dim Shift As Short = CShort(e.KeyData \ &H10000)
        ' Enter in the find box runs the same search as the find button; key presses from child
        ' controls reach a form KeyDown handler only when the form's KeyPreview is on.
        If (KeyCode = System.Windows.Forms.Keys.Enter And txtFind.Focused) Then SearchData(txtFind.Text.Trim(), Me.Grd1)
    End Sub

    Private Sub frmBuiltinReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The grid is prepared before anything else touches it; the boolean argument is passed as
        ' given.
        InitializeDataGridView(Me.Grd1, True)
        SetDataHandler(Me, "Reports", Nothing, Nothing)
        ' Window caption and name box both come from the selection object, so it must be assigned
        ' before the form loads.
        Me.Text = "Built-in Reports - " & objSelectionInfo.ReportName
        SetToolBarButtonsImage(Me.tbrTools, My.Forms.frmImageList.img16by16)
        Me.ReportNameBox.Text = objSelectionInfo.ReportName

        ' Only permission reports show the collection status panel on load; CollectReport later
        ' shows it again or hides it once rows are known.
        If objSelectionInfo.IspermissionReport Then
            Me.CollectionStatusPanel.Visible = True
        Else
            Me.CollectionStatusPanel.Visible = False
        End If
        Me.StatusPanel.Visible = False
        ' Removing all columns leaves the grid empty until a collect call fills it.
        Me.Grd1.ColumnCount = 0
        ' Global count of open windows, raised once per load of this form.
        GI_ActiveWindows = GI_ActiveWindows + 1
        ' Runs the resize logic once at load so the status lookup happens even before the user
        ' resizes.
        frmBuiltinReport_Resize(Me, New EventArgs())
    End Sub

    Private Sub frmBuiltinReport_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Minimized windows are skipped; only Normal and Maximized states query the collection
        ' status.
        If Me.WindowState = FormWindowState.Maximized Or Me.WindowState = FormWindowState.Normal Then
            Dim strReportCollectionStatus As String = String.Empty
            ' Lookup keyed by this form's window handle as text, the same string CollectReport
            ' gives Reports as CurrentWindowHandle; "C" is the code the collect methods show as
            ' Canceled.
            GetBuiltinReportDataCollectionStatus(Me.Handle.ToString(), strReportCollectionStatus)
            If strReportCollectionStatus = "C" Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' With True, shows the status panel over the grid, writes the "Generating report" title,
    ''' blanks the progress texts and hides the description frame; with False, hides the panel and
    ''' sends it back.
    ''' </summary>
    Private Sub InitializeStatusFrame(blnActive As Boolean)
        If (blnActive) Then

            Try
                Dim frmForm As System.Windows.Forms.Form
                'Show Status Frame
                Me.StatusPanel.Visible = True
                ' Text changes are queued with BeginInvoke when called off the UI thread, so they
                ' may land after this method returns.
                If txtStatusTitle.InvokeRequired Then
                    txtStatusTitle.BeginInvoke(New MethodInvoker(Sub() txtStatusTitle.Text = "Generating report '" & objSelectionInfo.ReportName & "'." & vbCrLf & "This may take several minutes to complete. Please wait..."))
                Else
                    txtStatusTitle.Text = "Generating report '" & objSelectionInfo.ReportName & "'." & vbCrLf & "This may take several minutes to complete. Please wait..."
                End If

                'Size the frame.
                Me.StatusPanel.BringToFront()
                ' The panel is placed at the grid's own location so it covers the grid while
                ' shown.
                Me.StatusPanel.Location = Me.Grd1.Location

                If txtStatus.InvokeRequired Then
                    txtStatus.BeginInvoke(New MethodInvoker(Sub() txtStatus.Text = ""))
                Else
                    txtStatus.Text = ""
                End If
                If txtCurrentlyProcessedFolderName.InvokeRequired Then
                    txtCurrentlyProcessedFolderName.BeginInvoke(New MethodInvoker(Sub() txtCurrentlyProcessedFolderName.Text = ""))
                Else
                    txtCurrentlyProcessedFolderName.Text = ""
                End If
                ' The title is pinned at 70 pixels, while the two lines below move relative to
                ' their current position.
                txtStatusTitle.Top = 70
                ' Each call moves txtStatus down by its own height plus 7 pixels, so the offsets
                ' add up over repeated calls; with Top 100 and Height 20 it moves to 127, then
                ' 154.
                txtStatus.Top = txtStatus.Top + txtStatus.Height + 7
                ' Same stacking as above with a 5 pixel gap: Top 130 and Height 20 becomes 155.
                txtCurrentlyProcessedFolderName.Top = txtCurrentlyProcessedFolderName.Top + txtCurrentlyProcessedFolderName.Height + 5

                Me.FraDescription.Visible = False
                ' Virtual mode is turned off so the grid holds its own rows while the report is
                ' generated.
                Me.Grd1.VirtualMode = False

                frmForm = New System.Windows.Forms.Form

                ' Off the UI thread the refresh is run with Invoke, which waits for the UI thread
                ' to finish it.
                If Me.InvokeRequired Then
                    frmForm = Me
                    frmForm.Invoke(New MethodInvoker(Sub() frmForm.Refresh()))
                Else
                    Me.Refresh()
                End If
                Me.StatusPanel.BringToFront()

            Catch ex As System.Exception
                mGlob.WriteToLog(Err.Number, ex.Message, gstrMODULENAME, "InitializeStatusFrame")

            End Try

        Else
            'Collapse Status Frame
            Me.StatusPanel.Visible = False
            ' Hidden and sent behind the grid so it cannot cover grid rows.
            Me.StatusPanel.SendToBack()
        End If

    End Sub

    '************************************************************
    '* Re-Design Prepare Function for Permission Reports      
    '************************************************************
    Public Sub Prepare()
        ' Shows an indeterminate wait state (no progress bar) with a cancel button, runs the whole
        ' collection synchronously, then closes the dialog; CollectReport gets the refresh flag
        ' Collect stored in isReferesh.
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.SetTitle("Collecting data...")
        Dim strReportName As String = String.Empty
        strReportName = objSelectionInfo.ReportKey
        ' Wait cursor for the duration of the synchronous collection below.
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        CollectReport(isReferesh)
        ' The dialog is closed only after CollectReport returns, so the wait state covers grid
        ' filling as well as collection.
        objProcessingDlg.CloseDialog()
        Grd1.Refresh()
    End Sub

    ''' <summary>
    ''' Each call builds a fresh dialog and controller, hands this form over as the data collector,
    ''' and blocks in ShowDialog until the dialog closes.
    ''' </summary>
    Public Sub Collect(Optional blnRefresh As Boolean = False)
        ' Stored before the dialog opens because the work runs later through the controller, where
        ' Prepare reads this flag.
        isReferesh = blnRefresh
        Dim objProgressDialog As ProgressDialog = New ProgressDialog()

        ' A new controller on every call; the previous one is dropped.
        objProcessingDlg = New ProgressDialogController()
        objProcessingDlg.ProgressDialog = objProgressDialog
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but starts disabled.
        objProcessingDlg.CancelButtonEnabled = False
        ' Modal: control returns here only when the dialog closes, and the dialog is disposed
        ' right after.
        objProcessingDlg.ShowDialog()
        objProgressDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the grid directly with one query per shared folder for permission reports, or with one
    ''' query after a domain and server collection otherwise, then sets the status panel from the
    ''' stored status of the first folder. It unlocks window painting at the end and resets the
    ''' permission report settings.
    ''' </summary>
    Public Sub CollectReportEX(Optional blnRefresh As Boolean = False)
        Dim blnIsFirstIteration As Boolean

        Dim intCtr As Integer

        Dim objReports As Reports

        Dim strDBName As String = String.Empty

        Dim strQuery As String

        Dim strResource As String = String.Empty
        Dim strReportCollectionStatus As String = String.Empty
        objReports = New Reports()
        ' On the SQL backend (1) the handler's table timestamp is set to "BR" before Reports gets
        ' the handler.
        If (ADConnectionManager.BackEndDatabase = 1) Then
            GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objReports.GObj_DataHandler = GObj_DataHandler
        ' Tab key built from the report key, for example "Reports-Report214".
        GObj_DataHandler.GStr_Tab = "Reports-" & objSelectionInfo.ReportKey

        Dim blnFolderPermFullAccess As Boolean
        Dim blnIsFolderPermissionsGranted As Boolean
        Dim strFolderKey As String
        Dim intTotalFolders As Short

        If objSelectionInfo.IspermissionReport Then

            ' The permission collector is given native handles of the dialog's indicator text
            ' boxes and its hidden text box, plus this form's handle as text.
            objReports.PermissionsReportStatusWindowHandle = objProcessingDlg.GetReportNameIndicatorHWND()
            objReports.PermissionsReportFolderNameWindowHandle = objProcessingDlg.GetReportItemIndicatorHWND()
            objReports.PermissionsReportCancelWindowHandle = objProcessingDlg.GetHiddenTextBoxHWND()
            objReports.CurrentWindowHandle = Me.Handle.ToString()
            Me.txtStatus.Visible = True
            Me.txtStatus.Refresh()
            Me.txtCurrentlyProcessedFolderName.Visible = True
            Me.txtCurrentlyProcessedFolderName.Refresh()
            objProcessingDlg.GetReportNameIndicatorTextControl().Refresh()
            objProcessingDlg.GetReportItemIndicatorTextControl().Refresh()
            ' Control.Visible reads back False while any parent is hidden, so this check depends
            ' on the form being shown, not only on the assignment above.
            If Me.txtStatus.Visible = True Then
                objReports.PermissionReportCancel = objProcessingDlg.GetHiddenItemrTextControl()
            End If

            Dim strReportName As String

            strReportName = String.Empty
            strReportName = objSelectionInfo.ReportKey
            ' Three key groups (Report214/211/222, Report215/225/212/223 and Report224) get the
            ' same connection manager, membership and SID options and dialog text controls; any
            ' other permission key gets none of them.
            If String.Equals(strReportName, "Report214") Or String.Equals(strReportName, "Report211") Or String.Equals(strReportName, "Report222") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                If Me.txtStatus.Visible = True Then
                    objReports.PermissionReportFolderTexbox = objProcessingDlg.GetReportNameIndicatorTextControl()
                    objReports.PermissionReportCancel = objProcessingDlg.GetHiddenItemrTextControl()
                End If
                If Me.txtCurrentlyProcessedFolderName.Visible = True Then
                    objReports.PermissionReportFolderProcessingTexbox = objProcessingDlg.GetReportItemIndicatorTextControl()
                End If
            ElseIf String.Equals(strReportName, "Report215") Or String.Equals(strReportName, "Report225") Or String.Equals(strReportName, "Report212") Or String.Equals(strReportName, "Report223") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                If Me.txtStatus.Visible = True Then
                    objReports.PermissionReportFolderTexbox = objProcessingDlg.GetReportNameIndicatorTextControl()
                    objReports.PermissionReportCancel = objProcessingDlg.GetHiddenItemrTextControl()
                End If
                If Me.txtCurrentlyProcessedFolderName.Visible = True Then
                    objReports.PermissionReportFolderProcessingTexbox = objProcessingDlg.GetReportItemIndicatorTextControl()
                End If
            ElseIf String.Equals(strReportName, "Report224") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                If Me.txtStatus.Visible = True Then
                    objReports.PermissionReportFolderTexbox = objProcessingDlg.GetReportNameIndicatorTextControl()
                    objReports.PermissionReportCancel = objProcessingDlg.GetHiddenItemrTextControl()
                End If
                If Me.txtCurrentlyProcessedFolderName.Visible = True Then
                    objReports.PermissionReportFolderProcessingTexbox = objProcessingDlg.GetReportItemIndicatorTextControl()
                End If
            End If

            ' One collection call covers every shared folder in the list, passing the dialog's
            ' cancel window handle and the refresh flag.
            objReports.Collect(objSelectionInfo.ReportKey, objProcessingDlg.GetCancelDialogHWND(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.SharedFolderList, strResource, Nothing, False)
            Me.txtCurrentlyProcessedFolderName.Visible = False
            Me.txtStatus.Text = "Loading data..."
            ' LockWindowUpdate suspends painting of this window until LockWindowUpdate(0) further
            ' down; Win32 allows only one locked window at a time.
            LockWindowUpdate(Me.Handle.ToInt32())

            ' Backend 0 and 1 use different database name lookups; any other value leaves the name
            ' empty.
            If ADConnectionManager.BackEndDatabase = 0 Then
                strDBName = GObj_DataHandler.DbName("Reports")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strDBName = GObj_DataHandler.SingleSQLDbName("Reports")
            End If

            ' UBound is inclusive, so every slot is visited; the first-iteration flag is True only
            ' at index 0, so when slot 0 is blank no fill call receives True.
            For intCtr = 0 To UBound(objSelectionInfo.SharedFolderList)
                blnIsFirstIteration = (intCtr = 0)
                If (Not ISEmpty(Trim(objSelectionInfo.SharedFolderList(intCtr)))) Then
                    objReports.PutUNCFolderPathName(objSelectionInfo.SharedFolderList(intCtr))
                    strQuery = objReports.Query
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        FillDGrid(GObj_DataHandler.GGrid, strQuery, strDBName, objReports.GetGridHeader, False, blnIsFirstIteration)
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        FillDGridSQL(GObj_DataHandler.GGrid, strQuery, strDBName, objReports.GetGridHeader, False, blnIsFirstIteration)
                    End If
                    ' Each non-blank folder overwrites these, so the last non-blank folder's query
                    ' is what export later sees.
                    Me.ReportViewerSQLQuery = strQuery
                    Me.ReportDBName = strDBName
                    Me.ReportHeaderName = objSelectionInfo.ReportName
                End If
            Next
            Me.txtStatus.Visible = False
            Me.txtCurrentlyProcessedFolderName.Visible = False

        Else
            LockWindowUpdate(Me.Handle.ToInt32())
            objReports.EnumMode = ADConnectionManager.EnumerationMode

            ' Three cases: domains and servers both selected, domains only, or servers only; with
            ' neither selected no collection runs, but the grid is still filled from Query.
            If objSelectionInfo.ServerCounter > 0 And objSelectionInfo.DomainCounter > 0 Then
                'If domain and server name selected then pass server list to collect method
                If (objSelectionInfo.GroupsRequired = False) Then
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)
                Else
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)
                End If
            ElseIf objSelectionInfo.DomainCounter > 0 Then
                ' Domain-only and server-only collections always run as a refresh, whatever the
                ' caller passed.
                blnRefresh = True
                If (objSelectionInfo.GroupsRequired = False) Then
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, Nothing, Nothing, Nothing, Nothing)
                Else
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, Nothing, Nothing, Nothing, Nothing)
                End If
            ElseIf objSelectionInfo.ServerCounter > 0 Then
                blnRefresh = True
                If (objSelectionInfo.GroupsRequired = False) Then
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)
                Else
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)
                End If

            End If

            ' Sorting of the second column follows the global gblnSortColumn2 flag, and True marks
            ' this as the first fill.
            If (ADConnectionManager.BackEndDatabase = 0) Then
                FillDGrid(GObj_DataHandler.GGrid, objReports.Query, GObj_DataHandler.DbName("Reports"), objReports.GetGridHeader, gblnSortColumn2, True)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                FillDGridSQL(GObj_DataHandler.GGrid, objReports.Query, GObj_DataHandler.SingleSQLDbName("Reports"), objReports.GetGridHeader, gblnSortColumn2, True)
            End If
            Me.ReportViewerSQLQuery = objReports.Query
            ' The name stored for export comes from DbName on both backends, while the fill above
            ' used SingleSQLDbName on the SQL backend.
            Me.ReportDBName = GObj_DataHandler.DbName("Reports")
            Me.ReportHeaderName = objSelectionInfo.ReportName
            Me.FieldDisplayName = objReports.GetGridHeader
        End If

        ' At least one row shows the grid and enables the data buttons; otherwise the description
        ' frame takes the grid's place and those buttons are disabled.
        If Grd1.RowCount >= 1 Then
            Grd1.Visible = True
            Me.FraDescription.Visible = False
            Me.StatusPanel.Visible = False
            ToolbarInvalidate(True)
        Else
            Grd1.Visible = False
            Me.FraDescription.Visible = True
            Me.StatusPanel.Visible = False
            Me.FraDescription.Location = Grd1.Location
            ToolbarInvalidate(False)
        End If

        If (Not objSelectionInfo Is Nothing And objSelectionInfo.IspermissionReport) Then
            ' Only the first shared folder's stored status is checked for the label.
            If (Not ISEmpty(Trim(objSelectionInfo.SharedFolderList(0)))) Then
                blnIsFolderPermissionsGranted = False
                intTotalFolders = 0
                blnFolderPermFullAccess = False
                strReportCollectionStatus = ""
                strFolderKey = String.Empty
                GetFolderPermReportLevelOptions(IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), objSelectionInfo.ReportKey, blnFolderPermFullAccess, GObj_DataHandler.GetTableResName("Reports"))

                GetFolderOptionsForSharedFolder(objSelectionInfo.SharedFolderList(0), IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), objSelectionInfo.ReportKey, blnIsFolderPermissionsGranted, intTotalFolders, GObj_DataHandler.GetTableResName("Reports"))

                ' Booleans concatenate as "True" or "False", so a folder \\srv\share with the
                ' lookups leaving True, 3 and False gives "\\srv\share|True|3|False".
                strFolderKey = objSelectionInfo.SharedFolderList(0) & "|" & blnIsFolderPermissionsGranted & "|" & intTotalFolders & "|" & blnFolderPermFullAccess

                'Get the cancel collection status for the report
                GetBuiltinReportStatus(strFolderKey, objSelectionInfo.ReportKey, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), strReportCollectionStatus, GObj_DataHandler.GetTableResName("Reports"), strReportDate)

            End If
            ' Status "C" is shown as Canceled; every other value, the empty string included, is
            ' shown as Success.
            If (strReportCollectionStatus = "C") Then
                Me.lblStatus.Text = "Status: Canceled"
            Else
                Me.lblStatus.Text = "Status: Success"
            End If
            Me.lblGeneratedDate.Text = "Generated on: " & Me.ReportDate
            Me.CollectionStatusPanel.Visible = True
        Else
            Me.CollectionStatusPanel.Visible = False
        End If

        ' Releases the painting lock taken in either branch above.
        LockWindowUpdate(0)

        objReports = Nothing

        'Clear this report permission setting in case of any report page setting change
        If (objSelectionInfo.IspermissionReport) Then
            ' Runs after every permission collection so the next run starts from cleared scan
            ' profile and server settings for this key.
            ResetPermissionreportScanprofileSettings(objSelectionInfo.ReportKey)
            ResetPermissionreportServerSettings(objSelectionInfo.ReportKey)
        End If

        Return
    End Sub

    ''' <summary>
    ''' Main collection path used by Prepare and by the refresh button. Permission reports are
    ''' collected per shared folder and joined into one UNION ALL query; other reports are collected
    ''' by domain and server selection. Either way the grid is filled once, the query and database
    ''' are kept on this form and on DomainTreeBuilder, and the status panel is set from the stored
    ''' status.
    ''' </summary>
    Public Sub CollectReport(Optional blnRefresh As Boolean = False)

        Dim objReports As Reports = New Reports()
        Dim blnIsFirstIteration As Boolean
        Dim intCtr As Integer
        Dim dsData As DataSet
        Dim strDBName As String = String.Empty
        blnIsFirstIteration = True
        Dim strQuery As String
        Dim strCollectStatus As String = String.Empty
        Dim strReportCollectionStatus As String = String.Empty
        dsData = New DataSet()
        Try
            ' Report18 goes to the group report path and returns early, which skips the settings
            ' reset at the end; an exception escaping that call is logged and the generic path
            ' below then runs instead.
            Select Case objSelectionInfo.ReportKey
                Case "Report18"
                    CollectGroupReport(blnRefresh)
                    Return
            End Select
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, gstrMODULENAME, "CollectReport")
        End Try

        ' A fresh Reports instance, separate from the one created above.
        objReports = New Reports()

        If (ADConnectionManager.BackEndDatabase = 1) Then
            GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objReports.GObj_DataHandler = GObj_DataHandler
        ' Resource set to "Reports" before collection; the MDB branch below logs this value after
        ' collecting.
        GObj_DataHandler.GStr_Resource = "Reports"
        Try
            GObj_DataHandler.GStr_Tab = "Reports-" & objSelectionInfo.ReportKey
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, gstrMODULENAME, "CollectReport")
        End Try

        'To avoid duplicate creation
        If (objSelectionInfo.IspermissionReport) Then

            ' This form's handle as text, the same key the resize handler uses for its status
            ' lookup.
            objReports.CurrentWindowHandle = Me.Handle.ToString()
            Dim strReportName As String = String.Empty
            strReportName = objSelectionInfo.ReportKey
            If String.Equals(strReportName, "Report214") Or String.Equals(strReportName, "Report211") Or String.Equals(strReportName, "Report222") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            ElseIf String.Equals(strReportName, "Report215") Or String.Equals(strReportName, "Report225") Or String.Equals(strReportName, "Report212") Or String.Equals(strReportName, "Report223") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            ElseIf String.Equals(strReportName, "Report224") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                ' Among the permission keys only Report224 is wired to the dialog's indicator text
                ' controls in this path.
                If Me.txtStatus.Visible = True Then
                    objReports.PermissionReportFolderTexbox = objProcessingDlg.GetReportNameIndicatorTextControl()
                    objReports.PermissionReportCancel = objProcessingDlg.GetHiddenItemrTextControl()
                End If
                If Me.txtCurrentlyProcessedFolderName.Visible = True Then
                    objReports.PermissionReportFolderProcessingTexbox = objProcessingDlg.GetReportItemIndicatorTextControl()
                End If
            End If

            ' Unlike CollectReportEX, this passes the form's own handle instead of the dialog's
            ' cancel handle.
            objReports.Collect(objSelectionInfo.ReportKey, CInt(Me.Handle), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.SharedFolderList, strCollectStatus, Nothing, False)

            Me.txtCurrentlyProcessedFolderName.Visible = False
            Me.txtStatus.Text = "Loading data..."
            ' Painting stays locked until LockWindowUpdate(0) near the end of this method.
            LockWindowUpdate(Me.Handle.ToInt32())

            If (ADConnectionManager.BackEndDatabase = 0) Then
                mGlob.WriteToLog(Err.Number, "After collect - GObj_DataHandler - " & GObj_DataHandler.GStr_Resource, gstrMODULENAME, "CollectReport")
                strDBName = GObj_DataHandler.DbName("Reports")
                mGlob.WriteToLog(Err.Number, "After collect - GObj_DataHandler", gstrMODULENAME, "CollectReport")
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                strDBName = GObj_DataHandler.SingleSQLDbName("Reports")
            End If
            Dim strreportQueryList As New StringBuilder()
            Dim strSingleSQLReportQuery As String = String.Empty
            ' The loop ends at UBound - 1, so the last slot of SharedFolderList is never queried:
            ' with indices 0 to 2 only 0 and 1 are used.
            For intCtr = 0 To UBound(objSelectionInfo.SharedFolderList) - 1
                blnIsFirstIteration = (intCtr = 0)
                If (Not ISEmpty(Trim(objSelectionInfo.SharedFolderList(intCtr)))) Then
                    objReports.PutUNCFolderPathName(objSelectionInfo.SharedFolderList(intCtr))
                    strQuery = objReports.Query
                    If ADConnectionManager.BackEndDatabase = 1 Then
                        ' On the SQL backend every query except the one at index UBound - 1 loses
                        ' its " ORDER BY ..." tail, so only the last unioned select keeps its
                        ' ordering: "SELECT a FROM t ORDER BY a" becomes "SELECT a FROM t".
                        If (Not intCtr = UBound(objSelectionInfo.SharedFolderList) - 1) And strQuery.Contains("ORDER BY") Then
                            Dim index As Integer = strQuery.IndexOf(" ORDER BY")
                            Dim OrderConvert As String = String.Empty
                            OrderConvert = strQuery.Substring(0, index)
                            strQuery = String.Empty
                            strQuery = OrderConvert
                        End If
                    End If
                    ' Each query is followed by " Union All " (11 characters), including the last
                    ' one.
                    strreportQueryList.Append(strQuery & " Union All ")
                End If
            Next
            Dim strSingleSqlQueryList As String = String.Empty
            strSingleSqlQueryList = strreportQueryList.ToString()
            ' Cuts the trailing 11-character separator: "Q1 Union All Q2 Union All " becomes "Q1
            ' Union All Q2". With no non-blank folder the builder is empty and Substring gets a
            ' negative length, which throws ArgumentOutOfRangeException.
            strSingleSQLReportQuery = strSingleSqlQueryList.Substring(0, strSingleSqlQueryList.Length - 11)
            Dim strSingleSQLQueryrun As String = String.Empty
            strSingleSQLQueryrun = strSingleSQLReportQuery
            If (ADConnectionManager.BackEndDatabase = 0) Then
                ' After the loop the first-iteration flag holds the last loop value: with UBound 1
                ' only index 0 runs and it is True; with UBound 3 the last index is 2 and it is
                ' False; with UBound 0 the loop does not run and the initial True stays.
                FillDGridMDBEx(lstView, grdView, strSingleSQLQueryrun, strDBName, "", False, blnIsFirstIteration, False, dsData)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                FillDGridSQLEX(lstView, grdView, strSingleSQLQueryrun, strDBName, "", False, blnIsFirstIteration, False, dsData)
            End If
            Me.ReportViewerSQLQuery = strSingleSQLQueryrun
            Me.ReportDBName = strDBName
            Me.ReportHeaderName = objSelectionInfo.ReportName
            ' The same query and database are also published on DomainTreeBuilder's shared fields,
            ' with a 12-hour time and AM/PM marker as the report date.
            DomainTreeBuilder.ReportViewerSQLQuery = strSingleSQLQueryrun
            DomainTreeBuilder.ReportDBName = strDBName
            DomainTreeBuilder.ReportDate = DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss tt")
            Me.txtStatus.Visible = False
            Me.txtCurrentlyProcessedFolderName.Visible = False
        Else
            Try
                ' When called off the UI thread, the lock call is run on the form's thread with
                ' Invoke.
                If Me.InvokeRequired Then
                    Me.Invoke(New MethodInvoker(Sub() LockWindowUpdate(Me.Handle.ToInt32())))
                Else
                    LockWindowUpdate(Me.Handle.ToInt32())
                End If
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, ex.Message, gstrMODULENAME, "Collect Report")
            End Try

            If (ADConnectionManager.BackEndDatabase = 0) Then
                strDBName = GObj_DataHandler.DbName("Reports")
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                strDBName = GObj_DataHandler.SingleSQLDbName("Reports")
            End If
            objReports.EnumMode = ADConnectionManager.EnumerationMode
            ' Report display name used below to choose the progress description text.
            ReportName = objSelectionInfo.ReportName

            ' Domains and servers together also force a refresh; the groups list is passed only
            ' when GroupsRequired is set. This case calls Reports directly without Invoke.
            If objSelectionInfo.ServerCounter > 0 And objSelectionInfo.DomainCounter > 0 Then
                blnRefresh = True
                If (objSelectionInfo.GroupsRequired = False) Then
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)
                Else
                    objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, objSelectionInfo.GroupsList)
                End If
            ElseIf objSelectionInfo.DomainCounter > 0 Then
                blnRefresh = True
                If (objSelectionInfo.GroupsRequired = False) Then
                    ' Descriptions are matched on exact display names; a name not listed leaves
                    ' the dialog description unchanged.
                    If ReportName = "List of trusted and trusting domains" Then
                        objProcessingDlg.SetReportDescription("Collecting trusted informations...")
                    ElseIf ReportName = "List of Windows Servers" Then
                        objProcessingDlg.SetReportDescription("Collecting windows servers...")
                    ElseIf ReportName = "List of Domain Controllers" Then
                        objProcessingDlg.SetReportDescription("Collecting Domain Controllers...")
                    ElseIf ReportName = "List of machines with their OS and service pack" Then
                        objProcessingDlg.SetReportDescription("Collecting OS and service pack informations...")
                    ElseIf ReportName = "List of Application Servers (IIS, Exchange Server, SQL Server etc.)" Then
                        objProcessingDlg.SetReportDescription("Collecting application servers (IIS, Exchange Server, SQL Server etc.)...")
                    ElseIf ReportName = "List of machines that run TCPIP services (FTP, telnet etc.)" Then
                        objProcessingDlg.SetReportDescription("Collecting machines that run TCPIP services (FTP, telnet etc.)...")
                    ElseIf ReportName = "List of machines that have auditing enabled (or disabled)" Then
                        objProcessingDlg.SetReportDescription("Collecting machines that have auditing enabled (or disabled)...")
                    End If
                    ' Invoke runs the whole collection synchronously on the thread that owns the
                    ' form when called from another thread.
                    If Me.InvokeRequired Then
                        Me.Invoke(New MethodInvoker(Sub() objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, Nothing, Nothing, Nothing, Nothing)))
                    Else
                        objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, Nothing, Nothing, Nothing, Nothing)
                    End If
                Else
                    If Me.InvokeRequired Then
                        Me.Invoke(New MethodInvoker(Sub() objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, Nothing, Nothing, Nothing, objSelectionInfo.GroupsList)))
                    Else
                        objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, objSelectionInfo.DomainList, objSelectionInfo.DomainUserNameList, objSelectionInfo.DomainPasswordList, Nothing, Nothing, Nothing, objSelectionInfo.GroupsList)
                    End If
                End If
            ElseIf objSelectionInfo.ServerCounter > 0 Then
                blnRefresh = True
                If (objSelectionInfo.GroupsRequired = False) Then
                    If objSelectionInfo.ReportName = "List of Users and Groups" Then
                        objProcessingDlg.SetReportDescription("Collecting users and groups for selected host...")
                    ElseIf objSelectionInfo.ReportName = "List of User accounts" Then
                        objProcessingDlg.SetReportDescription("Collecting user accounts for selected host...")
                    ElseIf objSelectionInfo.ReportName = "List of Local and Global groups" Then
                        objProcessingDlg.SetReportDescription("Collecting local and global groups for selected host...")
                    ElseIf objSelectionInfo.ReportName = "List of disabled user accounts" Then
                        objProcessingDlg.SetReportDescription("Collecting disabled user accounts for selected host...")
                    ElseIf objSelectionInfo.ReportName = "List of locked-out user accounts" Then
                        objProcessingDlg.SetReportDescription("Collecting locked-out user accounts for selected host...")
                    ElseIf objSelectionInfo.ReportName = "Password settings of all user accounts (Password never expires etc.)" Then
                        objProcessingDlg.SetReportDescription("Collecting Password settings of users for selected host...")
                    ElseIf objSelectionInfo.ReportName = "Log on rights assigned for all accounts (Log on locally etc.)" Then
                        objProcessingDlg.SetReportDescription("Collecting log on rights for accounts of selected host...")
                    ElseIf objSelectionInfo.ReportName = "Privileges assigned for all accounts" Then
                        objProcessingDlg.SetReportDescription("Collecting privileges for accounts of selected host...")
                    End If
                    If Me.InvokeRequired Then
                        Me.Invoke(New MethodInvoker(Sub() objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)))
                    Else
                        objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, Nothing)
                    End If
                Else
                    If objSelectionInfo.ReportName = "Members of Local Administrators group" Then
                        objProcessingDlg.SetReportDescription("Collecting members of Local Administrators group for selected host...")
                    End If
                    If Me.InvokeRequired Then
                        Me.Invoke(New MethodInvoker(Sub() objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, objSelectionInfo.GroupsList)))
                    Else
                        objReports.CollectBuiltinReports(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), blnRefresh, Nothing, Nothing, Nothing, objSelectionInfo.ServerList, objSelectionInfo.ServerUserNameList, objSelectionInfo.ServerPasswordList, objSelectionInfo.GroupsList)
                    End If
                End If
            End If

            If (ADConnectionManager.BackEndDatabase = 0) Then
                ' A single query here, so the fill is always marked as the first one.
                FillDGridMDBEx(lstView, grdView, objReports.Query, strDBName, "", False, True, False, dsData)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                FillDGridSQLEX(lstView, grdView, objReports.Query, strDBName, "", False, True, False, dsData)
            End If
            DomainTreeBuilder.ReportViewerSQLQuery = objReports.Query
            DomainTreeBuilder.ReportDBName = strDBName
            ReportName = objSelectionInfo.ReportName
            DomainTreeBuilder.ReportDate = DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss tt")
            Try
                ' A failure reading the grid header is logged and does not stop the status
                ' handling below.
                Me.FieldDisplayName = objReports.GetGridHeader
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, ex.Message, gstrMODULENAME, "CollectReport")
            End Try
        End If

        If Grd1.RowCount >= 1 Then
            Grd1.Visible = True
            Me.FraDescription.Visible = False
            Me.StatusPanel.Visible = False
            ' With rows present but a shared record count of zero, the description and status
            ' panels are shown alongside the grid.
            If CollectedRecordCount = 0 Then
                Me.MainSplitContainer.Visible = True
                Me.FraDescription.Visible = True
                Me.StatusPanel.Visible = True
                Me.lblDescription.Enabled = True
                Me.lblDescription.Visible = True
            End If
            ToolbarInvalidate(True)
        Else
            Grd1.Visible = False
            Me.FraDescription.Visible = True
            Me.StatusPanel.Visible = False
            Me.FraDescription.Location = Grd1.Location
            ToolbarInvalidate(False)
        End If

        If Not objSelectionInfo Is Nothing Then
            If (Not objSelectionInfo Is Nothing And objSelectionInfo.IspermissionReport) Then
                Dim objFolder As Object
                Dim blnIsFolderPermissionsGranted As Boolean
                Dim intTotalFolders As Short
                Dim blnFolderPermFullAccess As Boolean
                Dim strFolderKey As String
                ' Every non-blank folder is looked up, but the status string is reset before each
                ' one, so only the last non-blank folder decides the label.
                For Each objFolder In objSelectionInfo.SharedFolderList
                    If (Not ISEmpty(Trim(CStr(objFolder)))) Then
                        blnIsFolderPermissionsGranted = False
                        intTotalFolders = 0
                        blnFolderPermFullAccess = False
                        strReportCollectionStatus = ""
                        strFolderKey = String.Empty
                        GetFolderPermReportLevelOptions(IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), objSelectionInfo.ReportKey, blnFolderPermFullAccess, GObj_DataHandler.GetTableResName("Reports"))
                        GetFolderOptionsForSharedFolder(objFolder, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), objSelectionInfo.ReportKey, blnIsFolderPermissionsGranted, intTotalFolders, GObj_DataHandler.GetTableResName("Reports"))
                        ' Same key layout as in CollectReportEX: folder text, granted flag, folder
                        ' count and full access flag joined by "|".
                        strFolderKey = CStr(objFolder) & "|" & blnIsFolderPermissionsGranted & "|" & intTotalFolders & "|" & blnFolderPermFullAccess
                        GetBuiltinReportStatus(strFolderKey, objSelectionInfo.ReportKey, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), strReportCollectionStatus, GObj_DataHandler.GetTableResName("Reports"), strReportDate)
                    End If
                Next
                If (strReportCollectionStatus = "C") Then
                    Me.lblStatus.Text = "Status: Canceled"
                Else
                    Me.lblStatus.Text = "Status: Success"
                End If
                Me.lblGeneratedDate.Text = "Generated on: " & Me.ReportDate
                ' The status panel is shown only when the grid has rows.
                Me.CollectionStatusPanel.Visible = (Me.Grd1.RowCount > 0)
            ElseIf objSelectionInfo.ReportKey = "Report16" Or objSelectionInfo.ReportKey = "Report17" Then
                strReportCollectionStatus = ""
                strReportDate = ""
                If Not IsNothing(objSelectionInfo.DomainList) Then
                    If Not String.IsNullOrEmpty(objSelectionInfo.DomainList(0)) Then
                        GetBuiltinReportStatusEX(objSelectionInfo.DomainList(0), objSelectionInfo.ReportKey, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), strReportCollectionStatus, GObj_DataHandler.GetTableResName("Reports"), strReportDate)
                    End If
                End If
                If Not IsNothing(objSelectionInfo.ServerList) Then
                    If Not String.IsNullOrEmpty(objSelectionInfo.ServerList(0)) Then
                        GetBuiltinReportStatusEX(objSelectionInfo.ServerList(0), objSelectionInfo.ReportKey, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Reports"), GObj_DataHandler.SingleSQLDbName("Reports")), strReportCollectionStatus, GObj_DataHandler.GetTableResName("Reports"), strReportDate)
                    End If
                End If
                If (strReportCollectionStatus = "C") Then
                    Me.lblStatus.Text = "Status: Canceled"
                Else
                    Me.lblStatus.Text = "Status: Success"
                End If
                Me.lblGeneratedDate.Text = "Generated on: " & Me.ReportDate
                Me.CollectionStatusPanel.Visible = (Me.Grd1.RowCount > 0)
            Else
                Me.CollectionStatusPanel.Visible = False
            End If
        End If

        ' Releases the painting lock taken in either branch; the references are dropped before the
        ' settings reset.
        LockWindowUpdate(0)
        strDBName = Nothing
        objReports = Nothing

        'Clear this report permission setting in case of any report page setting change
        If (objSelectionInfo.IspermissionReport) Then
            ResetPermissionreportScanprofileSettings(objSelectionInfo.ReportKey)
            ResetPermissionreportServerSettings(objSelectionInfo.ReportKey)
        End If
    End Sub

    ''' <summary>
    ''' Collects the Report18 group data for the selected domain and server lists, fills the grid
    ''' from the resulting query, and sets the status from the first domain and then the first
    ''' server. Any exception is logged and the painting lock is released in the handler.
    ''' </summary>
    Public Sub CollectGroupReport(Optional blnRefresh As Boolean = False)
        Dim objReports As Reports = Nothing
        Dim dsData As DataSet
        Dim strDBName As String = String.Empty
        Dim strReportCollectionStatus As String = String.Empty
        dsData = New DataSet()
        Try
            objReports = New Reports()
            If (ADConnectionManager.BackEndDatabase = 1) Then
                GObj_DataHandler.Gstr_TableTimeStamp = "BR"
            End If
            objReports.GObj_DataHandler = GObj_DataHandler
            GObj_DataHandler.GStr_Tab = "Reports-" & objSelectionInfo.ReportKey

            ' The lock is taken inside the Try, so the Catch below can release it.
            LockWindowUpdate(Me.Handle.ToInt32())
            objReports.EnumMode = ADConnectionManager.EnumerationMode
            ' Either list being Nothing throws here; the Catch logs it and unlocks. With both
            ' lists empty no collection runs, but the grid is still filled from Query.
            If (objSelectionInfo.SelectedServersList.Count > 0 And objSelectionInfo.SelectedDomainsList.Count > 0) Then
                blnRefresh = True
                objReports.CollectBuiltinGroupsReport(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), objSelectionInfo.IsAdminGroupOnly, blnRefresh, objSelectionInfo.SelectedDomainsList, objSelectionInfo.SelectedServersList)
            ElseIf (objSelectionInfo.SelectedDomainsList.Count > 0) Then
                blnRefresh = True
                objReports.CollectBuiltinGroupsReport(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), objSelectionInfo.IsAdminGroupOnly, blnRefresh, objSelectionInfo.SelectedDomainsList, Nothing)
            ElseIf (objSelectionInfo.SelectedServersList.Count > 0) Then
                blnRefresh = True
                objReports.CollectBuiltinGroupsReport(objSelectionInfo.ReportKey, Me.Handle.ToInt32(), objSelectionInfo.IsAdminGroupOnly, blnRefresh, Nothing, objSelectionInfo.SelectedServersList)
            End If
            If (ADConnectionManager.BackEndDatabase = 0) Then
                strDBName = GObj_DataHandler.DbName("Reports")
                ' Group report fills always pass False as the first-iteration flag.
                FillDGridMDBEx(lstView, grdView, objReports.Query, strDBName, "", False, False, False, dsData)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                strDBName = GObj_DataHandler.SingleSQLDbName("Reports")
                FillDGridSQLEX(lstView, grdView, objReports.Query, strDBName, "", False, False, False, dsData)
            End If
            Me.ReportViewerSQLQuery = objReports.Query
            DomainTreeBuilder.ReportViewerSQLQuery = objReports.Query
            DomainTreeBuilder.ReportDBName = strDBName
            Me.ReportDBName = strDBName
            Me.ReportHeaderName = objSelectionInfo.ReportName
            If Grd1.RowCount >= 1 Then
                Grd1.Visible = True
                Me.FraDescription.Visible = False
                Me.StatusPanel.Visible = False
                ToolbarInvalidate(True)

            Else
                Grd1.Visible = False
                Me.FraDescription.Visible = True
                Me.StatusPanel.Visible = False
                Me.FraDescription.Location = Grd1.Location
                ToolbarInvalidate(False)
            End If

            strReportCollectionStatus = ""
            strReportDate = ""
            Dim objGroupItem As Object
            ' AndAlso stops at the first failed test, so a Nothing or empty list never reaches the
            ' index. This lookup passes "." to GetTableResName, where the other status lookups
            ' pass "Reports".
            If (Not IsNothing(objSelectionInfo.SelectedDomainsList) AndAlso objSelectionInfo.SelectedDomainsList.Count > 0 AndAlso Not String.IsNullOrEmpty(objSelectionInfo.SelectedDomainsList(0).DomainName)) Then
                objGroupItem = objSelectionInfo.SelectedDomainsList(0)
                ' objGroupItem is typed Object, so DomainName and ServerName are resolved by late
                ' binding at run time.
                GetBuiltinReportStatusEX(objGroupItem.DomainName, objSelectionInfo.ReportKey, strDBName, strReportCollectionStatus, GObj_DataHandler.GetTableResName("."), strReportDate)
            End If

            If (Not IsNothing(objSelectionInfo.SelectedServersList) AndAlso objSelectionInfo.SelectedServersList.Count > 0 AndAlso Not String.IsNullOrEmpty(objSelectionInfo.SelectedServersList(0).ServerName)) Then
                objGroupItem = objSelectionInfo.SelectedServersList(0)
                GetBuiltinReportStatusEX(objGroupItem.ServerName, objSelectionInfo.ReportKey, strDBName, strReportCollectionStatus, GObj_DataHandler.GetTableResName("."), strReportDate)
            End If

            If (strReportCollectionStatus = "C") Then
                Me.lblStatus.Text = "Status: Canceled"
            Else
                Me.lblStatus.Text = "Status: Success"
            End If
            Me.lblGeneratedDate.Text = "Generated on: " & Me.ReportDate
            ' Same rule as CollectReport: the status panel is shown only when the grid has rows.
            Me.CollectionStatusPanel.Visible = (Me.Grd1.RowCount > 0)
            LockWindowUpdate(0)
            objReports = Nothing
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "frmBuiltinReport", "CollectGroupReport")
            LockWindowUpdate(0)
        End Try

    End Sub

    ''' <summary>
    ''' One handler for ten toolbar items, chosen by the clicked item's Name; errors jump to
    ''' ErrHandler, which logs and resumes at CleanUp, so the backend switch below is restored on
    ''' both paths.
    ''' </summary>
    Private Sub tbrTools_ButtonClick(eventSender As Object, eventArgs As EventArgs) Handles refreshex.Click, preview.Click, print.Click, export.Click, filter.Click, customize.Click, exportplus.Click, printplus.Click, favorites.Click, email.Click
        Dim Button As System.Windows.Forms.ToolStripItem = eventSender

        On Error GoTo ErrHandler

        Dim ExportSettingsObj As ExportSettingsInfo = New ExportSettingsInfo()

        ' For "Domains" and "Users and Groups" on the SQL backend, the backend is switched to 0
        ' for this click and the 1 is saved in BackEndDatabaseBackUp for CleanUp to restore.
        If ADConnectionManager.BackEndDatabase = 1 And (objSelectionInfo.ReportCategory = "Domains" Or objSelectionInfo.ReportCategory = "Users and Groups") Then
            ADConnectionManager.BackEndDatabaseBackUp = ADConnectionManager.BackEndDatabase
            ADConnectionManager.BackEndDatabase = 0
        End If

        Select Case Button.Name

            Case "refreshex"

                ' Report18 is cleared by dropping its data source; other reports by removing all
                ' columns.
                If objSelectionInfo.ReportKey = "Report18" Then
                    Grd1.DataSource = Nothing
                Else
                    Grd1.ColumnCount = 0
                End If

                ' Domain and user/group reports, except Report18, refresh through the modal
                ' progress dialog; every other report calls CollectReport directly without opening
                ' a dialog.
                If (((objSelectionInfo.ReportCategory = "Domains")) Or ((objSelectionInfo.ReportCategory = "Users and Groups"))) And Not (objSelectionInfo.ReportKey = "Report18") Then
                    Collect(True)
                Else
                    CollectReport(True)
                End If

            Case "export"
                ReportHeaderName = objSelectionInfo.ReportName
                ' Permission reports rebuild their per-folder queries: SQLQueryList on the SQL
                ' backend and SQLQueryListExpEmail always. The export call itself also gets the
                ' stored database and query.
                If objSelectionInfo.IspermissionReport Then
                    ExportSettingsObj.ReportName = objSelectionInfo.ReportName
                    ExportSettingsObj.Grd = Me.Grd1
                    ExportSettingsObj.ParentForm = Me
                    ExportSettingsObj.ReportGenerateDate = ReportDate
                    ExportSettingsObj.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
                    If (ADConnectionManager.BackEndDatabase = 1) Then
                        CollectSQLExportQuery(ExportSettingsObj, False)
                    End If
                    CollectExportQuery(ExportSettingsObj)
                    ExportReportUsingReportServices(ExportSettingsObj, Me.ReportDBName, Me.ReportViewerSQLQuery)
                Else
                    ' Non-permission exports use the stored query; on the SQL backend SQLQueryList
                    ' also gets the query of a fresh Reports object.
                    ExportSettingsObj.Grd = Me.Grd1
                    ExportSettingsObj.ParentForm = Me
                    ExportSettingsObj.ReportGenerateDate = ReportDate
                    ExportSettingsObj.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
                    ExportSettingsObj.ReportName = ReportHeaderName
                    If (ADConnectionManager.BackEndDatabase = 1) Then
                        CollectSQLExportQuery(ExportSettingsObj, False)
                    End If
                    ExportReportUsingReportServices(ExportSettingsObj, ReportDBName, ReportViewerSQLQuery)
                End If
                ExportSettingsObj = Nothing

            ' These four buttons take no action in this handler.
            Case "preview", "print", "filter", "customize"

            Case "email"
                ' Permission reports on SQL are emailed as one deduplicated UNION ALL query; on
                ' the MDB backend as one query per folder. Other reports send the stored grid
                ' query.
                If objSelectionInfo.IspermissionReport Then
                    ExportSettingsObj.Grd = Me.Grd1
                    ExportSettingsObj.ParentForm = Me
                    ExportSettingsObj.ReportGenerateDate = ReportDate
                    ExportSettingsObj.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
                    ExportSettingsObj.ReportName = ReportHeaderName
                    If (ADConnectionManager.BackEndDatabase = 1) Then
                        CollectEmailQueryForSQL(ExportSettingsObj)
                    Else
                        CollectExportQuery(ExportSettingsObj)
                    End If
                    ' The two "Nothing" arguments are literal text, not null references.
                    EmailReportViewerDataEXForPermissionDataUpdated(ExportSettingsObj.SQLQueryListExpEmail, Me, Me.ReportDBName, "", "Nothing", "Nothing", True, False, ReportDate)
                    ExportSettingsObj = Nothing

                Else
                    ExportSettingsObj.Grd = Me.Grd1
                    ExportSettingsObj.ParentForm = Me
                    ExportSettingsObj.ReportGenerateDate = ReportDate
                    ExportSettingsObj.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
                    ExportSettingsObj.ReportName = ReportHeaderName
                    ExportSettingsObj.SQLQueryListExpEmail.Add(strReportViewerSQLQuery)
                    EmailReportViewerDataEXForPermissionDataUpdated(ExportSettingsObj.SQLQueryListExpEmail, Me, ReportDBName, "", "Nothing", "Nothing", True, False, ReportDate)
                    ExportSettingsObj = Nothing

                End If
        End Select

CleanUp:
        ' Only a saved value of 1 is restored, and the backup is cleared so a later click does not
        ' restore it again.
        If ADConnectionManager.BackEndDatabaseBackUp = 1 Then
            ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
            ADConnectionManager.BackEndDatabaseBackUp = 0
        End If
        Exit Sub

ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "frmEvents", "tbrTools_ButtonClick")
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' True enables preview, export and email and shows the description label; False disables them
    ''' and the label but leaves the label's visibility as it was.
    ''' </summary>
    Private Sub ToolbarInvalidate(blnIsData As Boolean)
        If blnIsData Then
            preview.Enabled = True
            export.Enabled = True
            email.Enabled = True
            lblDescription.Enabled = True
            lblDescription.Visible = True
        Else
            preview.Enabled = False

            Try
                export.Enabled = False
                email.Enabled = False
                lblDescription.Enabled = False
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, ex.Message, "InvalidateToolbar", "")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Runs for every painted cell: merges column 0, column 1 when gblnSortColumn2 is set, and
    ''' every column for the listed permission keys and Report18, so the work per cell grows with
    ''' the column count.
    ''' </summary>
    Private Sub Grd1_CellPainting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) _
        Handles Grd1.CellPainting

        Dim intCtr As Integer
        Try
            MergeSelectedRow(CType(sender, DataGridView), 0, e)
            If (gblnSortColumn2) Then
                MergeSelectedRow(CType(sender, DataGridView), 1, e)
            End If

            If objSelectionInfo.ReportKey = "Report213" Or objSelectionInfo.ReportKey = "Report214" Or objSelectionInfo.ReportKey = "Report215" Or objSelectionInfo.ReportKey = "Report212" Or (objSelectionInfo.ReportKey = "Report211") Or (objSelectionInfo.ReportKey = "Report224") Or (objSelectionInfo.ReportKey = "Report225") Or (objSelectionInfo.ReportKey = "Report222") Or objSelectionInfo.ReportKey = "Report223" Or (objSelectionInfo.ReportKey = "Report18") Then
                For intCtr = 0 To Grd1.ColumnCount - 1
                    MergeSelectedRow(CType(sender, DataGridView), intCtr, e)
                Next
            End If
            ' The last column is set to fill with a 200 pixel minimum on each paint; with no
            ' columns the index is -1, which throws and is logged.
            Grd1.Columns(Grd1.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Grd1.Columns(Grd1.Columns.Count - 1).MinimumWidth = 200
        Catch ex As System.Exception
            mGlob.WriteToLog(Err.Number, Err.Description, gstrMODULENAME, "Grd1_CellPainting")
        End Try
    End Sub

    Private Sub Grd1_Resize(sender As Object, e As EventArgs) Handles Grd1.Resize
        ' Any grid resize repeats the form's resize logic, including the status lookup.
        frmBuiltinReport_Resize(Me, New EventArgs())
    End Sub

    Private Sub txtStatus_TextChanged(sender As Object, e As EventArgs) Handles txtStatus.TextChanged
        ' Repaints the text at once and pumps the message queue so progress text shows while a
        ' long collection holds the UI thread; DoEvents can also run other queued handlers, such
        ' as clicks, inside this call.
        txtStatus.Refresh()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub txtStatus_Enter(sender As Object, e As EventArgs) Handles txtStatus.Enter
        txtStatus.Refresh()
    End Sub

    Private Sub txtCurrentlyProcessedFolderName_TextChanged(sender As Object, e As EventArgs) Handles txtCurrentlyProcessedFolderName.TextChanged
        ' Same immediate repaint and message pumping for the folder name line.
        txtCurrentlyProcessedFolderName.Refresh()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub txtCurrentlyProcessedFolderName_Enter(sender As Object, e As EventArgs)
        txtCurrentlyProcessedFolderName.Refresh()
    End Sub

    Private Sub Grd1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grd1.MouseDown
        ' Only the right button acts: the grid is focused, SetMenuFor is called for "Grid", and
        ' the grid's ContextMenuStrip is shown at the click point and then closed.
        If (e.Button = Windows.Forms.MouseButtons.Right) Then

            Me.Grd1.Focus()
            SetMenuFor("Grid", 0, 0)
            Me.Grd1.ContextMenuStrip.Show(Me.Grd1, New Point(e.X, e.Y))
            Me.Grd1.ContextMenuStrip.Close()

        End If
    End Sub

    ''' <summary>
    ''' Joins the grid's header texts with commas, each in square brackets unless blnSelectedColumns
    ''' is True: headers Name and Path give "[Name],[Path]" or "Name,Path". A grid with no columns
    ''' returns Nothing.
    ''' </summary>
    Private Function CollectSelectedColumns(ByRef Grd As DataGridView, Optional blnSelectedColumns As Boolean = False) As String
        Dim intColCtr As Short
        Dim strSelectedColumns As String = Nothing

        If (Grd.ColumnCount > 0) Then
            If blnSelectedColumns = False Then
                strSelectedColumns = strSelectedColumns & "[" & Grd.Columns(0).HeaderText & "]"
                For intColCtr = 1 To Grd.ColumnCount - 1
                    strSelectedColumns = strSelectedColumns & ",[" & Grd.Columns(intColCtr).HeaderText & "]"
                Next
            Else
                strSelectedColumns &= Grd.Columns(0).HeaderText
                For intColCtr = 1 To Grd.ColumnCount - 1
                    strSelectedColumns = strSelectedColumns & "," & Grd.Columns(intColCtr).HeaderText
                Next
            End If
        End If
        CollectSelectedColumns = strSelectedColumns
    End Function

    ''' <summary>
    ''' Creates an empty Access database at the given path through a late-bound ADOX catalog with
    ''' the Jet 4.0 provider, which is available only to 32-bit processes. Returns True unless an
    ''' error is raised, in which case it logs the error and returns False.
    ''' </summary>
    Public Function CreateMDB(strPath As String) As Boolean

        Dim objCat As Object
        On Error GoTo err_handler
        CreateMDB = True ' Assume success

        objCat = CreateObject("ADOX.Catalog") 'Specify ADO Catalog Object

        ' Set Create database string
        objCat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)

        objCat = Nothing

        Exit Function

err_handler:

        mGlob.WriteToLog(Err.Number, Err.Description, gstrMODULENAME, "CreateMDB")

        CreateMDB = False

    End Function

    Private Sub find_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles find.Click
        ' Same search as pressing Enter in the find box.
        SearchData(txtFind.Text.Trim(), Me.Grd1)
    End Sub

    ''' <summary>
    ''' Fills SQLQueryList for export. For permission reports it adds one query per non-blank
    ''' folder, through the last array slot (CollectReport stops one slot earlier), with IsSQLExport
    ''' set on the matched keys. For other reports it adds the query of a fresh Reports object on
    ''' the SQL backend only.
    ''' </summary>
    Public Sub CollectSQLExportQuery(ByRef InputExportSettings As ExportSettingsInfo, Optional blnRefresh As Boolean = False)

        Dim blnIsFirstIteration As Boolean
        Dim intFolderCtr As Integer
        Dim objReports As Reports
        Dim strDBName As String = String.Empty
        Dim strQuery As String
        objReports = New Reports()

        If (ADConnectionManager.BackEndDatabase = 1) Then
            GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objReports.GObj_DataHandler = GObj_DataHandler
        GObj_DataHandler.GStr_Tab = "Reports-" & objSelectionInfo.ReportKey

        If objSelectionInfo.IspermissionReport Then

            Dim strReportName As String = String.Empty
            strReportName = objSelectionInfo.ReportKey

            If String.Equals(strReportName, "Report214") Or String.Equals(strReportName, "Report211") Or String.Equals(strReportName, "Report222") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                objReports.IsSQLExport = True

            ElseIf String.Equals(strReportName, "Report215") Or String.Equals(strReportName, "Report225") Or String.Equals(strReportName, "Report212") Or String.Equals(strReportName, "Report223") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                objReports.IsSQLExport = True
            ElseIf String.Equals(strReportName, "Report224") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
                objReports.IsSQLExport = True

            End If

            If (ADConnectionManager.BackEndDatabase = 1) Then
                strDBName = GObj_DataHandler.SingleSQLDbName("Reports")
            End If

            For intFolderCtr = 0 To UBound(objSelectionInfo.SharedFolderList)
                blnIsFirstIteration = (intFolderCtr = 0)
                If (Not ISEmpty(Trim(objSelectionInfo.SharedFolderList(intFolderCtr)))) Then
                    objReports.PutUNCFolderPathName(objSelectionInfo.SharedFolderList(intFolderCtr))
                    strQuery = objReports.Query
                    ' One entry per non-blank folder, kept in folder order; duplicates are not
                    ' removed here.
                    InputExportSettings.SQLQueryList.Add(strQuery)
                End If
            Next
        Else

            ' Painting is locked only around the query read and released right after.
            LockWindowUpdate(Me.Handle.ToInt32())
            objReports.EnumMode = ADConnectionManager.EnumerationMode
            If (ADConnectionManager.BackEndDatabase = 1) Then
                InputExportSettings.SQLQueryList.Add(objReports.Query)
            End If
            LockWindowUpdate(0)
        End If
    End Sub


    ''' <summary>
    ''' Adds one query per non-blank shared folder to SQLQueryListExpEmail for permission reports;
    ''' for other reports it adds nothing.
    ''' </summary>
    Public Sub CollectExportQuery(ByRef InputExportSettings As ExportSettingsInfo)

        Dim blnIsFirstIteration As Boolean
        Dim intFolderCtr As Integer
        Dim objReports As Reports
        Dim strQuery As String
        objReports = New Reports()

        If (ADConnectionManager.BackEndDatabase = 1) Then
            GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objReports.GObj_DataHandler = GObj_DataHandler
        GObj_DataHandler.GStr_Tab = "Reports-" & objSelectionInfo.ReportKey

        If objSelectionInfo.IspermissionReport Then

            Dim strReportName As String = String.Empty
            strReportName = objSelectionInfo.ReportKey
            If String.Equals(strReportName, "Report214") Or String.Equals(strReportName, "Report211") Or String.Equals(strReportName, "Report222") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            ElseIf String.Equals(strReportName, "Report215") Or String.Equals(strReportName, "Report225") Or String.Equals(strReportName, "Report212") Or String.Equals(strReportName, "Report223") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            ElseIf String.Equals(strReportName, "Report224") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            End If

            ' Inclusive loop over every slot; blank slots are skipped.
            For intFolderCtr = 0 To UBound(objSelectionInfo.SharedFolderList)
                blnIsFirstIteration = (intFolderCtr = 0)
                If (Not ISEmpty(Trim(objSelectionInfo.SharedFolderList(intFolderCtr)))) Then
                    objReports.PutUNCFolderPathName(objSelectionInfo.SharedFolderList(intFolderCtr))
                    strQuery = objReports.Query
                    InputExportSettings.SQLQueryListExpEmail.Add(strQuery)

                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Builds one email query for permission reports: each folder's query without its ordering is
    ''' deduplicated and joined with " UNION ALL ", then the grouping and ordering text from the
    ''' Reports object is appended once and the result is added to SQLQueryListExpEmail.
    ''' </summary>
    Public Sub CollectEmailQueryForSQL(ByRef InputExportSettings As ExportSettingsInfo)

        Dim blnIsFirstIteration As Boolean
        Dim intFolderCtr As Integer
        Dim objReports As Reports
        Dim pnFinalQuery As String
        ' Case-insensitive set of the query texts already joined, so duplicates are detected
        ' regardless of letter case.
        Dim addedStatements As New System.Collections.Generic.HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
        objReports = New Reports()

        If (ADConnectionManager.BackEndDatabase = 1) Then
            GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objReports.GObj_DataHandler = GObj_DataHandler
        GObj_DataHandler.GStr_Tab = "Reports-" & objSelectionInfo.ReportKey

        If objSelectionInfo.IspermissionReport Then

            Dim strReportName As String = String.Empty
            strReportName = objSelectionInfo.ReportKey

            If String.Equals(strReportName, "Report214") Or String.Equals(strReportName, "Report211") Or String.Equals(strReportName, "Report222") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            ElseIf String.Equals(strReportName, "Report215") Or String.Equals(strReportName, "Report225") Or String.Equals(strReportName, "Report212") Or String.Equals(strReportName, "Report223") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            ElseIf String.Equals(strReportName, "Report224") Then
                objReports.ConnectionMGRObject = gobjConnectionMGR
                objReports.IncludeMembership = objSelectionInfo.IncludeMembership
                objReports.IncludeSID = objSelectionInfo.IncludeSID
            End If

            For intFolderCtr = 0 To UBound(objSelectionInfo.SharedFolderList)
                blnIsFirstIteration = (intFolderCtr = 0)
                If (Not ISEmpty(Trim(objSelectionInfo.SharedFolderList(intFolderCtr)))) Then
                    objReports.PutUNCFolderPathName(objSelectionInfo.SharedFolderList(intFolderCtr))
                    ' A query is skipped when it equals, ignoring case, any query already added,
                    ' so a folder that appears again after a different folder is not unioned twice.
                    If addedStatements.Add(objReports.QueryWithoutOrder) Then
                        ' pnFinalQuery starts as Nothing, which IsNullOrWhiteSpace treats as
                        ' empty, so no separator comes before the first query.
                        If Not String.IsNullOrWhiteSpace(pnFinalQuery) Then
                            pnFinalQuery = pnFinalQuery & Space(1) & "UNION ALL" & Space(1)
                        End If
                        pnFinalQuery = pnFinalQuery & objReports.QueryWithoutOrder
                    End If
                End If
            Next

            ' GroupBy and OrderBy are read after the last folder was set and are joined with no
            ' separator between them. Folders A, B, A give "QA UNION ALL QB " followed by GroupBy
            ' and OrderBy; with no non-blank folder the result is a single space followed by them.
            pnFinalQuery = pnFinalQuery & Space(1) & objReports.GroupBy & objReports.OrderBy
            InputExportSettings.SQLQueryListExpEmail.Add(pnFinalQuery)
            ' Distinct uses the default case-sensitive string comparison, so only exact duplicate
            ' entries in the list are removed.
            InputExportSettings.SQLQueryListExpEmail = InputExportSettings.SQLQueryListExpEmail.Distinct().ToList()
        End If
    End Sub

    Private Sub Grd1_CellStyleChanged(sender As Object, e As DataGridViewCellEventArgs) Handles Grd1.CellStyleChanged

    End Sub

End Class
End Namespace
