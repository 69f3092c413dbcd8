' Dialog form that lists domain connection entries in a grid and connects to the selected domain
' with alternate credentials. It keeps three things in step: the grid's ConnectionStatus column,
' the shared ADConnectionManager credentials and its connection table. The Connect button starts a
' named process on a ProcessStatusUpdater, whose ProcessStart handler shows a marquee and routes
' "Connect" or "ConnectDom" to one of two connect routines. Each routine clears ServerEnumUserName
' and ServerEnumPassword, then takes credentials from a stored profile, from
' ADConnectionManager.TempProfileTable or from a password prompt, and binds through
' ADConnectionManager.MakeBinding. The "Connect" routines close the form with OK on success, while
' the present-domain variants leave it open. The Cancel and close handlers set DialogResult and
' ADConnectionManager.blnEmptyClose for the code that showed the dialog.
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.IO
Imports Pelvera.Windows.Application.UI
''' <summary>
''' Results left for the caller are DialogResult OK after a successful connect, Retry when Cancel
''' finds DomainToProcess already connected, and ADConnectionManager.blnEmptyClose, which is set on
''' every close.
''' </summary>
Public Class frmConnectionManager

    ''' <summary>
    ''' Label passed to every WriteToLog call in this form except the one in
    ''' WriteExistingConnection, which logs under "ARKWE-Main".
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWE-Main--frmConnectionManager"
    ''' <summary>
    ''' Domain the caller asked for, with empty meaning none was given. It drives the window title
    ''' on load, the row selected on load and activation, DisableConnect and IsProcessedConnection.
    ''' </summary>
    Private mstrDomainToProcess As String = String.Empty
    Private mstrEventId As String = String.Empty
    Private mfrmHwnd As New System.Windows.Forms.Form
    ''' <summary>
    ''' Progress control whose ProcessStart event runs the connect work. Its UpdaterUI is the owner
    ''' window for MakeBinding and the password prompt, and InvokeRequired checks on it decide
    ''' whether UI calls must be marshaled.
    ''' </summary>
    Private WithEvents statusupdater As New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
    ''' <summary>
    ''' Stays True unless the Cancel button is clicked, so closing by any other route, including a
    ''' successful connect, makes FormClosed report blnEmptyClose = True.
    ''' </summary>
    Private usercancel As Boolean = True
    ''' <summary>
    ''' Set only by Cancel when the grid has no rows; FormClosed checks it first, so it forces
    ''' blnEmptyClose to True whatever usercancel holds.
    ''' </summary>
    Private blnemptyrowstatus As Boolean = False
    Public Property EventId() As String
        Get
            Return mstrEventId
        End Get
        Set(ByVal value As String)
            mstrEventId = value
        End Set
    End Property
    Public Property DomainToProcess() As String
        Get
            Return Me.mstrDomainToProcess
        End Get
        Set(ByVal value As String)
            Me.mstrDomainToProcess = value
        End Set
    End Property
    ''' <summary>
    ''' Routes toolbar clicks by the clicked item's Tag. Edit and delete act on the first selected
    ''' row's DomainName and do nothing when the grid is empty or nothing is selected; tags other
    ''' than the three listed are ignored.
    ''' </summary>
    Private Sub tsbItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles OptionsStrip.ItemClicked
        Try
            ' Tag is an Object, so this is a late-bound string comparison; an item whose Tag is
            ' Nothing compares as an empty string and falls through every branch.
            If e.ClickedItem.Tag = "newconnection" Then
                ADConnectionManager.MakeNewConnection(Me.dgConnectEntries)
            ElseIf e.ClickedItem.Tag = "editconnection" Then
                If Me.dgConnectEntries.Rows.Count > 0 Then
                    If Me.dgConnectEntries.SelectedRows.Count > 0 Then
                        Dim strDomainName As String = Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                        ADConnectionManager.EditExistingConnection(strDomainName, Me.dgConnectEntries)
                    End If
                End If
            ElseIf e.ClickedItem.Tag = "deleteconnection" Then
                If Me.dgConnectEntries.Rows.Count > 0 Then
                    If Me.dgConnectEntries.SelectedRows.Count > 0 Then
                        Dim strDomainName As String = Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                        ADConnectionManager.DeleteConnectionEntry(strDomainName, Me.dgConnectEntries)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ToolStrip1_ItemClicked")
        End Try
    End Sub
    ''' <summary>
    ''' This is the important routine that connects to the selected domain with the specifed credential
    ''' On successful connection they are saved on the connection table ser that it does not have to prompt
    ''' the user for the credential again the when the application re starts it automatically connects with
    ''' the credential for the domain
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ConnectWithStatusUpdater(ByVal parent As IWin32Window)
        ' IsLoggedIn chooses between two paths. When True, the routine connects with the stored
        ' logon context, passed as IsLocal to ConnectToServer. When False, it connects only when
        ' both a user name and a password are present.
        Dim IsLoggedIn As Boolean = False
        Dim errMsg As String = String.Empty
        Dim cothread As New Form
        Dim ctrlSource As Pelvera.Windows.Application.UI.ProcessStatusUpdater = Nothing
        Try
            ' Credentials are cleared first so values left from an earlier domain do not carry
            ' into this attempt; later steps write them back only from a profile, TempProfileTable
            ' or the prompt.
            ADConnectionManager.ServerEnumUserName = String.Empty
            ADConnectionManager.ServerEnumPassword = String.Empty
            ' Nothing happens unless a row is selected; the first selected row supplies the domain
            ' and user name, and its ConnectionStatus cell receives the outcome.
            If Me.dgConnectEntries.Rows.Count > 0 Then
                If Me.dgConnectEntries.SelectedRows.Count > 0 Then
                    Dim selDomainToConnect As String = Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                    Dim strUserName As String = Me.dgConnectEntries.SelectedRows(0).Cells("UserName").Value.ToString
                    Dim strPassword As String = String.Empty
                    ' Profile path: a saved profile for the grid's user name supplies the password
                    ' directly, with no prompt.
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        'handling the case for non present domains
                        strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
                        ' IsLocal is passed as False here, so the profile path always binds with
                        ' the explicit profile credentials and reports progress through the status
                        ' updater's UI.
                        If ADConnectionManager.MakeBinding(selDomainToConnect, strUserName, strPassword, False, statusupdater.UpdaterUI, errMsg, False) Then
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Green
                            ADConnectionManager.ServerEnumUserName = strUserName
                            ADConnectionManager.ServerEnumPassword = strPassword
                            ' On success the row turns green, the credentials become the shared
                            ' ServerEnum values, and the connection table is marked Connected
                            ' before it is written to ConnectionDetails.xml, so the saved file
                            ' carries the new status.
                            ADConnectionManager.UpdateConnectionTable(selDomainToConnect, "Connected")
                            'saving clicked domain creds on xml.
                            WriteExistingConnection(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
                            'closing when creds are valid.
                            If Me.InvokeRequired Then
                                ' The ProcessStart handler can run off the form's thread, so
                                ' DialogResult and Close are marshaled through Invoke in that
                                ' case; form members must be touched on their owning thread.
                                cothread = Me
                                Me.Invoke(New MethodInvoker(Sub()
                                                                cothread.DialogResult = Windows.Forms.DialogResult.OK
                                                                cothread.Close()
                                                            End Sub))
                            Else
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                                Me.Close()
                            End If

                        Else
                            ' A failed bind only marks the row red and leaves the form open, so
                            ' another row or other credentials can be tried.
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Red
                        End If
                    Else
                        'for password enterred domain names
                        ADConnectionManager.FindLogonContextFromConnectionTable(selDomainToConnect, IsLoggedIn)
                        ' The grid's user name is the default, and a TempProfileTable row for this
                        ' domain overrides it. Rows.Find searches by the table's primary key, here
                        ' the domain name, and returns Nothing when no row matches.
                        ADConnectionManager.ServerEnumUserName = strUserName
                        If Not ADConnectionManager.TempProfileTable Is Nothing Then
                            If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                                Dim dr As DataRow = ADConnectionManager.TempProfileTable.Rows.Find(selDomainToConnect)
                                If Not dr Is Nothing Then
                                    ' Columns are read by position: 1 is the user name, 2 the
                                    ' password and 3 a logged-in flag stored as text.
                                    ADConnectionManager.ServerEnumUserName = dr(1).ToString
                                    ADConnectionManager.ServerEnumPassword = dr(2).ToString
                                    ' The comparison ignores case, so "True", "TRUE" or "true" all
                                    ' set IsLoggedIn; any other text leaves it as it was.
                                    If String.Equals(dr(3).ToString, "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                        IsLoggedIn = True
                                    End If
                                End If
                            End If
                        End If
                        ' The prompt appears only when the domain is not logged in and
                        ' TempProfileTable gave no password. A cancelled prompt leaves the
                        ' password empty, so the check further down skips the connection and the
                        ' row keeps its old status.
                        If Not IsLoggedIn Then
                            If String.IsNullOrEmpty(ADConnectionManager.ServerEnumPassword) Then
                                'password token for un saved  enter dom
                                Dim pConnect As New frmPasswordConnect(selDomainToConnect, strUserName)
                                ' The dialog must be shown on the thread that owns its owner
                                ' window. When the updater UI lives on another thread, the whole
                                ' prompt runs inside Invoke, including reading txtPassword and
                                ' disposing. Invoke blocks until the dialog closes, so the
                                ' credentials are set before the connect check below.
                                If statusupdater.UpdaterUI.InvokeRequired Then
                                    ctrlSource = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                    ctrlSource = statusupdater
                                    statusupdater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                                         If pConnect.ShowDialog(ctrlSource.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                                                                             ADConnectionManager.ServerEnumUserName = strUserName
                                                                                             ADConnectionManager.ServerEnumPassword = pConnect.txtPassword.Text
                                                                                         End If
                                                                                         pConnect.Dispose()
                                                                                     End Sub))

                                Else
                                    ' When already on the owner's thread, the same prompt is shown
                                    ' directly, and the dialog is disposed only after its text box
                                    ' has been read.
                                    Dim diagrslt As Boolean = pConnect.ShowDialog(statusupdater.UpdaterUI) = Windows.Forms.DialogResult.OK
                                    If diagrslt Then
                                        ADConnectionManager.ServerEnumUserName = strUserName
                                        ADConnectionManager.ServerEnumPassword = pConnect.txtPassword.Text
                                    End If
                                    pConnect.Dispose()
                                End If
                            End If
                        End If
                        ' Worked example: with the logged-in flag True, ConnectToServer runs even
                        ' with empty credentials and IsLocal = True. With the flag False, a user
                        ' name and a cancelled prompt leave the password empty, so ConnectToServer
                        ' is not called.
                        If Not IsLoggedIn Then
                            If Not String.IsNullOrEmpty(ADConnectionManager.ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ADConnectionManager.ServerEnumPassword) Then
                                ConnectToServer(selDomainToConnect, IsLoggedIn, parent)
                            End If
                        Else
                            ConnectToServer(selDomainToConnect, IsLoggedIn, parent)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectWithStatusUpdater")
        End Try
    End Sub
    ''' <summary>
    ''' Before closing, IsProcessedConnection may load credentials and switch DialogResult to Retry
    ''' when DomainToProcess is already connected. Clearing usercancel then marks this close as an
    ''' explicit cancel for FormClosed.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        IsProcessedConnection()
        ' An empty grid at cancel time is recorded so FormClosed reports blnEmptyClose = True
        ' regardless of usercancel.
        If Me.dgConnectEntries.Rows.Count = 0 Then
            blnemptyrowstatus = True
        End If
        usercancel = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Runs each time the form gains focus, reselecting DomainToProcess and refreshing button
    ''' states. Connect and the OK button, relabelled "C&amp;onnect", are offered only when the
    ''' selected row reads "Not Connected"; any other status hides the OK button.
    ''' </summary>
    Private Sub frmConnectionManager_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            'disable or enable buttons
            ADConnectionManager.SelectDomainInGrid(Me.dgConnectEntries, Me.DomainToProcess)
            InvalidateEditItems()

            If Me.dgConnectEntries.Rows.Count > 0 Then
                ' Reads the first selected row, relying on SelectDomainInGrid having left one
                ' selected; any exception here is caught and logged.
                If Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected" Then
                    Me.tsbConnect.Enabled = True
                    Me.CmdOK.Text = "C&onnect"
                    Me.CmdOK.Enabled = True
                    Me.CmdOK.Visible = True
                Else
                    Me.tsbConnect.Enabled = False
                    Me.CmdOK.Enabled = False
                    Me.CmdOK.Visible = False
                End If
            Else
                ' With an empty grid no button state is changed here beyond what
                ' InvalidateEditItems already did, and only a log entry is written.
                WriteToLog(Err.Number, "Connnection manager is Empty ", MODULE_NAME, "frmConnectionManager_Activated")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConnectionManager_Activated")
        End Try
    End Sub
    ''' <summary>
    ''' Turns the way the form closed into ADConnectionManager.blnEmptyClose. It is True for Cancel
    ''' with an empty grid and for any close other than Cancel, and False only when Cancel was
    ''' clicked with rows present.
    ''' </summary>
    Private Sub frmConnectionManager_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If blnemptyrowstatus Then
            ADConnectionManager.blnEmptyClose = True
        ElseIf usercancel Then
            ADConnectionManager.blnEmptyClose = True
        Else
            ADConnectionManager.blnEmptyClose = False
        End If
    End Sub
    ''' <summary>
    ''' Here the connection table is loaded to show the avaliable domains
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub frmConnectionManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim errCount As Long = 0
        Dim blnErrorFlag As Boolean = False
        Try

            ' Example: DomainToProcess "sales.local" gives the title "Connection credentials for
            ' 'sales.local'", and an empty value gives "Domain Credentials".
            If Not String.IsNullOrEmpty(DomainToProcess) Then
                Me.Text = "Connection credentials for" + Space(1) + "'" + Me.DomainToProcess + "'"
            Else
                Me.Text = "Domain Credentials"
            End If
            Me.lblDescription.Text = "Manage alternate credentials for Domain / Directory Servers. Specify an account name that has admin privileges to the selected domain. The specified credentials will be used to connect to all computers in the domain to retrieve report information. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
            ' Order matters: the grid is filled first, then the row for DomainToProcess is
            ' selected, then Edit and Delete are enabled according to the row count.
            ADConnectionManager.LoadExistingConnection(Me.dgConnectEntries)
            ADConnectionManager.SelectDomainInGrid(Me.dgConnectEntries, Me.DomainToProcess)
            InvalidateEditItems()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConnectionManager_Load")
        End Try
    End Sub
    ''' <summary>
    ''' Does the work for a process started on statusupdater; cmdOK_Click starts "Connect". It
    ''' switches the bar to marquee, posts "Connecting....." on the updater UI's thread, then
    ''' dispatches by ProcessName. Names other than the two cases only get the status text.
    ''' </summary>
    Private Sub statusupdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles statusupdater.ProcessStart
        Dim ctrlSource As Pelvera.Windows.Application.UI.ProcessStatusUpdater
        statusupdater.MarqueeStyle = True
        ctrlSource = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
        If statusupdater.UpdaterUI.InvokeRequired Then
            ctrlSource = statusupdater
            ctrlSource.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                              ctrlSource.OnProcessStatusUpdate("Connecting.....")
                                                          End Sub))

        Else
            statusupdater.OnProcessStatusUpdate("Connecting.....")
        End If
        ' "Connect" closes the form on success, while "ConnectDom" uses the present-domains
        ' routine, which leaves it open. Both pass the updater UI on as the owner window for
        ' binding.
        Select Case e.ProcessName
            Case "Connect"
                Me.ConnectWithStatusUpdater(statusupdater.UpdaterUI)
            Case "ConnectDom"
                Me.ConnectWithStatusUpdaterForPresentDomains(statusupdater.UpdaterUI)
        End Select
    End Sub
    ''' <summary>
    ''' Function to check if the domain is connected or not
    ''' </summary>
    ''' <returns>enabled/disabled buttons on connection table based on connection</returns>
    ''' <remarks></remarks>
    Public Function DisableConnect() As Boolean
        ' Returns True when the selected row belongs to DomainToProcess, either because its
        ' DomainName or its ForestName equals it, compared without regard to case. It returns
        ' False for an empty DomainToProcess, an empty grid, no selection, or an exception, which
        ' is logged.
        Dim dngconnectstatus As String = String.Empty
        DisableConnect = False
        Dim forestName As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(Me.DomainToProcess) AndAlso Me.dgConnectEntries.Rows.Count > 0 Then
                If Me.dgConnectEntries.SelectedRows.Count > 0 Then
                    If Not Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value Is Nothing Then
                        dngconnectstatus = Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                        forestName = Me.dgConnectEntries.SelectedRows(0).Cells("ForestName").Value.ToString
                        If Not String.IsNullOrEmpty(dngconnectstatus) Then
                            ' Example: DomainToProcess "CORP.LOCAL" and a selected row with
                            ' DomainName "corp.local" give True. A row with DomainName
                            ' "eu.corp.local" and ForestName "corp.local" also gives True through
                            ' the forest match.
                            If String.Equals(Me.DomainToProcess, dngconnectstatus, StringComparison.InvariantCultureIgnoreCase) Then
                                DisableConnect = True
                            ElseIf String.Equals(forestName, Me.DomainToProcess, StringComparison.InvariantCultureIgnoreCase) Then
                                DisableConnect = True
                            End If
                        End If
                    Else
                        If Me.dgConnectEntries.Rows.Count = 1 AndAlso Not Me.dgConnectEntries.Rows(0).Cells("DomainName").Value Is Nothing Then
                            dngconnectstatus = Me.dgConnectEntries.Rows(0).Cells("DomainName").Value.ToString
                            If Not String.IsNullOrEmpty(dngconnectstatus) Then
                                If String.Equals(Me.DomainToProcess, dngconnectstatus, StringComparison.InvariantCultureIgnoreCase) Then
                                    DisableConnect = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DisableConnect")
        End Try

    End Function
    ''' <summary>
    ''' Binds with whatever ServerEnumUserName and ServerEnumPassword the caller left in
    ''' ADConnectionManager, passing IsLocal through to MakeBinding. On success the credentials and
    ''' IsLocal are stored with SaveInTempTable, the table is marked Connected and the form closes
    ''' with OK. The first selected grid row receives the status, so a row must be selected.
    ''' </summary>
    Public Sub ConnectToServer(ByVal strDomainName As String, ByVal IsLocal As Boolean, ByVal parent As IWin32Window)

        Try
            'Added the business logic for makeing alternate credentila connectability.
            Dim ConnectionCheck As Boolean = ADConnectionManager.MakeBinding(strDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, IsLocal, parent, Nothing, False)
            If ConnectionCheck Then
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Green
                ADConnectionManager.SaveInTempTable(strDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, IsLocal)
                ADConnectionManager.UpdateConnectionTable(strDomainName, "Connected")
                'check whether active directory connection manager is opened as a discrete dialog 
                'in this case external controls are passed as null or if it is passed as control
                If Me.InvokeRequired Then
                    ' Uses the same thread marshaling as the profile path of
                    ' ConnectWithStatusUpdater before setting the OK result and closing.
                    mfrmHwnd = Me
                    Me.Invoke(New MethodInvoker(Sub()
                                                    Me.DialogResult = Windows.Forms.DialogResult.OK
                                                    Me.Close()
                                                End Sub))
                Else
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            Else
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Red
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServer")
        End Try
    End Sub
    Public Sub InValidateConnectionButton()
        Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InValidateConnectionButton")
        End Try
    End Sub
    ''' <summary>
    ''' Edit and Delete are available whenever the grid has rows; with no rows they and the Connect
    ''' toolbar button are disabled. Connect is never re-enabled here; the Activated and CellClick
    ''' handlers do that from the row status.
    ''' </summary>
    Public Sub InvalidateEditItems()
        Try
            If Me.dgConnectEntries.Rows.Count > 0 Then
                Me.EditConnection.Enabled = True
                Me.DeleteConnection.Enabled = True
            Else
                Me.EditConnection.Enabled = False
                Me.DeleteConnection.Enabled = False
                Me.tsbConnect.Enabled = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditItems")
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the Connect and OK button state from the first selected row's ConnectionStatus
    ''' after every cell click, by the same rule as the Activated handler.
    ''' </summary>
    Private Sub dgConnectEntries_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgConnectEntries.CellClick

        'disable or enable buttons
        If Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected" Then
            Me.tsbConnect.Enabled = True
            Me.CmdOK.Text = "C&onnect"
            Me.CmdOK.Enabled = True
            Me.CmdOK.Visible = True
        Else
            Me.tsbConnect.Enabled = False
            Me.CmdOK.Enabled = False
            Me.CmdOK.Visible = False
        End If

    End Sub

    Private Sub AddForest_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgConnectEntries.CellContentClick

    End Sub

    Private Sub AddForest_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgConnectEntries.CellEnter

    End Sub

    Private Sub AddForest_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgConnectEntries.CellValueChanged

    End Sub

    Private Sub dgConnectEntries_EditModeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgConnectEntries.EditModeChanged

    End Sub

    ''' <summary>
    ''' Runs on every repaint of the grid, so Edit and Delete availability follows the row count
    ''' after rows are added or removed by the other handlers.
    ''' </summary>
    Private Sub dgConnectEntries_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles dgConnectEntries.Paint
        InValidateConnectionButton()
        InvalidateEditItems()
    End Sub


    ''' <summary>
    ''' Selects the first row of the passed grid in which any cell's value equals DomainToProcess;
    ''' the parameters shadow the form's own grid and property. If nothing matches, or
    ''' DomainToProcess is empty, row 0 is selected. Example: with rows for "a.local" and "b.local",
    ''' the value "b.local" selects row 1 and "c.local" selects row 0.
    ''' </summary>
    Public Sub GetSelectDomainStatus(ByVal dgConnectEntries As DataGridView, ByVal DomainToProcess As String)
        Dim blnFound As Boolean = False
        Try
            Dim rowindex As Long = 0
            Dim dgcell As DataGridViewCell
            If dgConnectEntries.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(DomainToProcess) Then
                    For i As Integer = 0 To dgConnectEntries.Rows.Count - 1
                        For Each dgcell In dgConnectEntries.Rows.Item(i).Cells
                            ' Every cell of the row is compared, not only DomainName, so a match
                            ' in another column also selects that row.
                            If dgcell.Value = DomainToProcess Then
                                rowindex = i
                                blnFound = True
                                Exit For
                            End If
                            If blnFound Then
                                Exit For
                            End If
                        Next
                        If blnFound Then Exit For
                    Next
                End If
                dgConnectEntries.Rows(rowindex).Selected = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSelectDomainStatus")
        End Try
    End Sub
    ''' <summary>
    ''' Same credential sources in the same order as ConnectWithStatusUpdater, but with no Invoke
    ''' marshaling and no XML write. On the TempProfileTable path it passes Me.Parent as the owner
    ''' window to ConnectToServer. It shows the prompt and closes the form directly, so a caller on
    ''' another thread would have to marshal the call.
    ''' </summary>
    Public Sub ConnectForClose()
        Dim IsLoggedIn As Boolean = False
        Try
            ADConnectionManager.ServerEnumUserName = String.Empty
            ADConnectionManager.ServerEnumPassword = String.Empty
            If Me.dgConnectEntries.Rows.Count > 0 Then
                If Me.dgConnectEntries.SelectedRows.Count > 0 Then
                    Dim selDomainToConnect As String = Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                    Dim strUserName As String = Me.dgConnectEntries.SelectedRows(0).Cells("UserName").Value.ToString
                    Dim strPassword As String = String.Empty
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        'handling the case of non present domain
                        strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
                        If ADConnectionManager.MakeBinding(selDomainToConnect, strUserName, strPassword, False, statusupdater.UpdaterUI, Nothing, False) Then
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Green
                            ADConnectionManager.ServerEnumUserName = strUserName
                            ADConnectionManager.ServerEnumPassword = strPassword
                            ADConnectionManager.UpdateConnectionTable(selDomainToConnect, "Connected")
                            ' The profile path here closes with OK without writing the connection
                            ' table to ConnectionDetails.xml.
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                            Me.Close()
                        Else
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Red
                        End If
                    Else
                        'for password enterred domain names
                        ADConnectionManager.FindLogonContextFromConnectionTable(selDomainToConnect, IsLoggedIn)
                        ADConnectionManager.ServerEnumUserName = strUserName
                        If Not ADConnectionManager.TempProfileTable Is Nothing Then
                            If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                                Dim dr As DataRow = ADConnectionManager.TempProfileTable.Rows.Find(selDomainToConnect)
                                If Not dr Is Nothing Then
                                    ADConnectionManager.ServerEnumUserName = dr(1).ToString
                                    ADConnectionManager.ServerEnumPassword = dr(2).ToString
                                    If String.Equals(dr(3).ToString, "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                        IsLoggedIn = True
                                    End If
                                End If
                            End If
                        End If
                        If Not IsLoggedIn Then
                            If String.IsNullOrEmpty(ADConnectionManager.ServerEnumPassword) Then
                                'password token for un saved  enter dom
                                Dim pConnect As New frmPasswordConnect(selDomainToConnect, strUserName)
                                ' The prompt is shown directly with the updater UI as owner; its
                                ' password becomes the shared credential only when it returns OK.
                                If pConnect.ShowDialog(statusupdater.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                    ADConnectionManager.ServerEnumUserName = strUserName
                                    ADConnectionManager.ServerEnumPassword = pConnect.txtPassword.Text
                                End If
                                pConnect.Dispose()
                            End If
                        End If
                        If Not IsLoggedIn Then
                            If Not String.IsNullOrEmpty(ADConnectionManager.ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ADConnectionManager.ServerEnumPassword) Then
                                ConnectToServer(selDomainToConnect, IsLoggedIn, Me.Parent)
                            End If
                        Else
                            ConnectToServer(selDomainToConnect, IsLoggedIn, Me.Parent)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectForClose")
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when DomainToProcess is non-empty and IsDomainConnected reports it connected.
    ''' strUserName and strPassword pass through IsDomainConnected and
    ''' FindCredentailsOfConnectionManager, then are copied into the shared credentials. Nothing
    ''' changes when the domain is empty, not connected, or an exception occurs.
    ''' </summary>
    Public Sub IsProcessedConnection()
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(Me.mstrDomainToProcess) AndAlso ADConnectionManager.IsDomainConnected(Me.mstrDomainToProcess, strUserName) Then
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                ADConnectionManager.FindCredentailsOfConnectionManager(Me.mstrDomainToProcess, strUserName, strPassword)
                ADConnectionManager.ServerEnumUserName = strUserName
                ADConnectionManager.ServerEnumPassword = strPassword
                ' Retry becomes the result the caller sees for this close; on a modal form,
                ' setting DialogResult also closes the form once the handler returns.
                Me.DialogResult = Windows.Forms.DialogResult.Retry
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsProcessedConnection")
        End Try
    End Sub

    Private Sub tsbConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewConnection.Click

    End Sub
    ''' <summary>
    ''' Only starts the "Connect" process; the connect work then runs from
    ''' statusupdater_ProcessStart rather than in this handler.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdOK.Click
        statusupdater.StartProcess(Me, "Connect", Nothing)
    End Sub

    ''' <summary>
    ''' Handles tsbConnect clicks: it shows the "LDAPCONNECTION" process status for the grid, then
    ''' reloads the grid.
    ''' </summary>
    Private Sub tsbRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbConnect.Click
        Dim status As String = "LDAPCONNECTION"
        ADConnectionManager.ShowProcessStatus(status, Me.dgConnectEntries)
        ADConnectionManager.LoadExistingConnection(Me.dgConnectEntries)
    End Sub
    ''' <summary>
    ''' Same credential order as ConnectWithStatusUpdater, but the form stays open: success only
    ''' marks the row. The grid is reloaded at the end on every path, including when no row was
    ''' selected. The prompt is shown without Invoke marshaling.
    ''' </summary>
    Public Sub ConnectWithStatusUpdaterForPresentDomains(ByVal parent As IWin32Window)
        Dim IsLoggedIn As Boolean = False
        Try
            ADConnectionManager.ServerEnumUserName = String.Empty
            ADConnectionManager.ServerEnumPassword = String.Empty
            If Me.dgConnectEntries.Rows.Count > 0 Then
                If Me.dgConnectEntries.SelectedRows.Count > 0 Then
                    Dim selDomainToConnect As String = Me.dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                    Dim strUserName As String = Me.dgConnectEntries.SelectedRows(0).Cells("UserName").Value.ToString
                    Dim strPassword As String = String.Empty
                    ' The logon context is looked up before the profile check here, so IsLoggedIn
                    ' reaches MakeBinding on the profile path too; the other connect routines pass
                    ' False there.
                    ADConnectionManager.FindLogonContextFromConnectionTable(selDomainToConnect, IsLoggedIn)
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        'handling the case of non present domain
                        strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
                        If ADConnectionManager.MakeBinding(selDomainToConnect, strUserName, strPassword, IsLoggedIn, statusupdater.UpdaterUI, Nothing, False) Then
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Green
                            ADConnectionManager.ServerEnumUserName = strUserName
                            ADConnectionManager.ServerEnumPassword = strPassword
                            ADConnectionManager.UpdateConnectionTable(selDomainToConnect, "Connected")
                        Else
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                            Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Red
                        End If
                    Else
                        'for password enterred domain names
                        ADConnectionManager.FindLogonContextFromConnectionTable(selDomainToConnect, IsLoggedIn)
                        ADConnectionManager.ServerEnumUserName = strUserName
                        If Not ADConnectionManager.TempProfileTable Is Nothing Then
                            If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                                Dim dr As DataRow = ADConnectionManager.TempProfileTable.Rows.Find(selDomainToConnect)
                                If Not dr Is Nothing Then
                                    ADConnectionManager.ServerEnumUserName = dr(1).ToString
                                    ADConnectionManager.ServerEnumPassword = dr(2).ToString
                                    If String.Equals(dr(3).ToString, "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                        IsLoggedIn = True
                                    End If
                                End If
                            End If
                        End If
                        If Not IsLoggedIn Then
                            If String.IsNullOrEmpty(ADConnectionManager.ServerEnumPassword) Then
                                'password token for un saved  enter dom
                                Dim pConnect As New frmPasswordConnect(selDomainToConnect, strUserName)
                                If pConnect.ShowDialog(statusupdater.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                    ADConnectionManager.ServerEnumUserName = strUserName
                                    ADConnectionManager.ServerEnumPassword = pConnect.txtPassword.Text
                                End If
                                pConnect.Dispose()
                            End If
                        End If
                        If Not IsLoggedIn Then
                            If Not String.IsNullOrEmpty(ADConnectionManager.ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ADConnectionManager.ServerEnumPassword) Then
                                ConnectToServerForPresentDomains(selDomainToConnect, IsLoggedIn, parent)
                            End If
                        Else
                            ConnectToServerForPresentDomains(selDomainToConnect, IsLoggedIn, parent)
                        End If
                    End If
                End If
            End If
            ' The reload runs after success, failure or no selection alike, so the grid is
            ' refreshed from the stored connections, not just from the cells set above.
            ADConnectionManager.LoadExistingConnection(Me.dgConnectEntries)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectWithStatusUpdaterForPresentDomains")
        End Try
    End Sub
    ''' <summary>
    ''' Binding and bookkeeping are the same as ConnectToServer, including SaveInTempTable and the
    ''' Connected update, but the form is not closed, so the dialog stays usable for further rows.
    ''' </summary>
    Public Sub ConnectToServerForPresentDomains(ByVal strDomainName As String, ByVal IsLocal As Boolean, ByVal parent As IWin32Window)

        Try
            'Added the business logic for makeing alternate credentila connectability.
            Dim ConnectionCheck As Boolean = ADConnectionManager.MakeBinding(strDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, IsLocal, parent, Nothing, False)
            If ConnectionCheck Then
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Green
                ADConnectionManager.SaveInTempTable(strDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, IsLocal)
                ADConnectionManager.UpdateConnectionTable(strDomainName, "Connected")
            Else
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                Me.dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = System.Drawing.Color.Red
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerForPresentDomains")
        End Try
    End Sub
    ''' <summary>
    ''' Enumerates domains of another forest through ADConnectionManager and reloads the grid
    ''' afterward; if the enumeration throws, the reload is skipped and the exception is logged.
    ''' </summary>
    Private Sub tsbAddForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbAddForest.Click
        Try
            ADConnectionManager.EnumerateDomainsInForest()
            ADConnectionManager.LoadExistingConnection(Me.dgConnectEntries)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "tsbAddForest_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Writes ADConnectionManager.ConnectionTable as XML to the given path only when that file
    ''' already exists. A missing file means nothing is written, so this method never creates it,
    ''' and errors are logged under the "ARKWE-Main" label.
    ''' </summary>
    Private Sub WriteExistingConnection(ByVal strPath As String)
        Try
            If Not File.Exists(strPath) Then
                Exit Sub
            End If
            ADConnectionManager.ConnectionTable.WriteXml(strPath)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "WriteExistingConnection")
        End Try
    End Sub
    Private Sub DeleteConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteConnection.Click

    End Sub
End Class
