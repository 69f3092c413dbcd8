' A Windows Forms dialog that lists forest connection entries in dgConnectEntries and lets the
' user add, edit, delete and connect to them. A connect request starts the "Connect" process on
' statusupdater, whose ProcessStart handler calls ConnectWithStatusUpdater. That method picks
' credentials from a saved profile, from ADConnectionManager.ForestTempProfileTable, or from a
' password prompt, and then binds through MakeForestBinding or ConnectToServer. The chosen
' credentials are left in the shared ADConnectionManager.ForestEnumUserName and ForestEnumPassword
' fields, and the grid's status cell and the forest connection table are updated. Each handler
' catches its own exceptions and logs them under MODULE_NAME instead of passing them on.
Imports Pelvera.Windows.Application.UI

Public Class frmForestManager

    ''' <summary>
    ''' Every Catch block passes this to WriteToLog as the source module, next to the name of the
    ''' failing method.
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWE-Main--frmForestManager"

    Public Property EventId As String = String.Empty

    'Define the StatusUpdater
    Private WithEvents statusupdater As New ProcessStatusUpdater(False)

    ''' <summary>
    ''' Runs the strip item's action by its Tag string; a Tag other than the three listed does
    ''' nothing, and edit and delete need a selected row.
    ''' </summary>
    Private Sub Actions_Click(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles OptionsStrip.ItemClicked
        If e.ClickedItem.Tag = "newforest" Then
            MakeNewForestConnection(dgConnectEntries)
        ElseIf e.ClickedItem.Tag = "editforest" Then
            If dgConnectEntries.Rows.Count > 0 Then
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    Dim domaincontoller As String = dgConnectEntries.SelectedRows(0).Cells("forestDCName").Value.ToString
                    EditExistingForestConnection(domaincontoller, dgConnectEntries)
                End If
            End If
        ElseIf e.ClickedItem.Tag = "deleteforest" Then
            If dgConnectEntries.Rows.Count > 0 Then
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    ' The controller name is read before the row is removed, because after
                    ' RemoveAt the selected row no longer refers to this entry.
                    Dim domaincontoller As String = dgConnectEntries.SelectedRows(0).Cells("forestDCName").Value.ToString
                    dgConnectEntries.Rows.RemoveAt(dgConnectEntries.SelectedRows(0).Index)
                    DeleteForestConnectionEntry(domaincontoller, dgConnectEntries)
                End If
            End If
        End If
    End Sub

    Private Sub CmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdOK.Click
        Try
            ' Connecting does not run here directly; StartProcess raises ProcessStart, and
            ' statusupdater_OnProcessStart runs ConnectWithStatusUpdater for the "Connect" name.
            statusupdater.StartProcess(Me, "Connect", Nothing)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CmdOK_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Connects the selected grid entry; parent is the status updater's window, and it is handed to
    ''' ConnectToServer as the owner.
    ''' </summary>
    Public Sub ConnectWithStatusUpdater(ByVal parent As System.Windows.Forms.IWin32Window)
        Dim IsProfileConnected As Boolean = False
        Try
            ' The shared credentials are cleared first, so values left from an earlier connection
            ' cannot be reused for this controller.
            ARKWECommon.ADConnectionManager.ForestEnumUserName = String.Empty
            ARKWECommon.ADConnectionManager.ForestEnumPassword = String.Empty

            If dgConnectEntries.Rows.Count > 0 Then
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    Dim strDCName As String = dgConnectEntries.SelectedRows(0).Cells("forestDCName").Value.ToString
                    Dim Username As String = dgConnectEntries.SelectedRows(0).Cells("forestUserName").Value.ToString
                    Dim Password As String = String.Empty
                    ' A stored profile for the row's user name takes priority: its saved password
                    ' is bound directly, and the temporary profile table is not consulted.
                    If ARKWECommon.ProfileManagment.IsProfileExists(Username) Then
                        Password = ARKWECommon.ProfileManagment.GetPasswordForProfile(Username)
                        If MakeForestBinding(strDCName, Username, Password, False, statusupdater.UpdaterUI) Then
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                            ARKWECommon.ADConnectionManager.ForestEnumUserName = Username
                            ARKWECommon.ADConnectionManager.ForestEnumPassword = Password
                            UpdateForestConnectionTable(strDCName, "Connected")
                        Else
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
                        End If
                    Else
                        ' With no stored profile, the logon context for this controller is checked
                        ' first and may leave IsProfileConnected set.
                        FindLogonContextFromForestConnectionTable(strDCName, IsProfileConnected)
                        ARKWECommon.ADConnectionManager.ForestEnumUserName = Username
                        If Not ARKWECommon.ADConnectionManager.ForestTempProfileTable Is Nothing AndAlso ARKWECommon.ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            ' Rows.Find looks the row up by the table's primary key, here the
                            ' controller name; columns 1 to 3 are read as user name, password and
                            ' a connected flag.
                            Dim TempProfileRow As DataRow = ARKWECommon.ADConnectionManager.ForestTempProfileTable.Rows.Find(strDCName)
                            If Not TempProfileRow Is Nothing Then
                                ARKWECommon.ADConnectionManager.ForestEnumUserName = TempProfileRow(1).ToString()
                                ARKWECommon.ADConnectionManager.ForestEnumPassword = TempProfileRow(2).ToString()
                                ' The flag column is compared without regard to case, so "True"
                                ' and "true" both count as connected.
                                If String.Equals(TempProfileRow(3).ToString(), "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                    IsProfileConnected = True
                                End If
                            End If
                        End If
                        'Check availability of password, if not available ask the user to enter it.
                        If Not IsProfileConnected AndAlso String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.ForestEnumPassword) Then
                            Dim newfrm As New frmPasswordConnect(strDCName, Username)
                            newfrm.IsForestEnum = True
                            ' If the prompt is cancelled, the password stays empty, so the check
                            ' below skips ConnectToServer and the row's status is left as it was.
                            If newfrm.ShowDialog(statusupdater.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                ARKWECommon.ADConnectionManager.ForestEnumUserName = Username
                                ARKWECommon.ADConnectionManager.ForestEnumPassword = newfrm.txtPassword.Text
                            End If
                            newfrm.Dispose()
                        End If
                        'If the profile is already connected or profile is not connected but password is available, then connect with the profile.
                        If Not IsProfileConnected Then
                            If Not String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.ForestEnumUserName) AndAlso Not String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.ForestEnumPassword) Then
                                ConnectToServer(strDCName, IsProfileConnected, parent)
                            End If
                        Else
                            ConnectToServer(strDCName, IsProfileConnected, parent)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectWithStatusUpdater")
        End Try
    End Sub

    ''' <summary>
    ''' IsProcessedConnection may set DialogResult to Retry before Close; otherwise the form closes
    ''' with whatever result it already had.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        IsProcessedConnection()
        Me.Close()
    End Sub

    Private Sub frmConnectionManager_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            ' Runs on every activation, for example when focus returns from a child dialog, so
            ' edit and delete match the current row count.
            InvalidateEditItems()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConnectionManager_Activated")
        End Try
    End Sub

    Private Sub frmConnectionManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim RowIndex As Long = 0
        Dim IsFound As Boolean = False
        Try
            ' The saved entries are loaded first, so that InvalidateEditItems sees the real row
            ' count when it sets edit and delete.
            LoadExistingForestConnection(dgConnectEntries)
            InvalidateEditItems()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConnectionManager_Load")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when statusupdater.StartProcess is called. The status window shows a marquee and
    ''' "Connecting....." before any work begins, and only a process named "Connect" leads to a
    ''' connection attempt.
    ''' </summary>
    Private Sub statusupdater_OnProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles statusupdater.ProcessStart
        statusupdater.MarqueeStyle = True
        statusupdater.OnProcessStatusUpdate("Connecting.....")
        Dim CurrentProcessName As String = e.ProcessName
        Select Case (CurrentProcessName)
            Case "Connect"
                ConnectWithStatusUpdater(statusupdater.UpdaterUI)
        End Select
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Returns True only when DomainToProcess is set and matches, ignoring case, the DomainName of
    ''' the selected row. When the selected row's DomainName is Nothing and the grid has exactly one
    ''' row, row 0 is checked instead. Example: DomainToProcess "Corp.local" and a selected row with
    ''' "corp.local" gives True, while an empty DomainToProcess always gives False.
    ''' </summary>
    Public Function DisableConnect() As Boolean
        Dim DomainToCheck As String = String.Empty
        DisableConnect = False
        Try
            If Not String.IsNullOrEmpty(DomainToProcess) AndAlso dgConnectEntries.Rows.Count > 0 Then
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    If dgConnectEntries.SelectedRows(0).Cells("DomainName").Value IsNot Nothing Then
                        DomainToCheck = dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                        If Not String.IsNullOrEmpty(DomainToCheck) Then
                            If String.Equals(DomainToProcess, DomainToCheck, StringComparison.InvariantCultureIgnoreCase) Then
                                DisableConnect = True
                            End If
                        End If
                    ElseIf dgConnectEntries.Rows.Count = 1 Then
                        If dgConnectEntries.Rows(0).Cells("DomainName").Value IsNot Nothing Then
                            DomainToCheck = dgConnectEntries.Rows(0).Cells("DomainName").Value.ToString
                            If Not String.IsNullOrEmpty(DomainToCheck) AndAlso String.Equals(DomainToProcess, DomainToCheck, StringComparison.InvariantCultureIgnoreCase) Then
                                DisableConnect = True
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
    ''' Binds to strDCName with whatever credentials are in the shared ADConnectionManager fields,
    ''' so callers must fill those first; it also needs a selected grid row for the status cell.
    ''' </summary>
    Public Sub ConnectToServer(ByVal strDCName As String, ByVal IsLocal As Boolean, ByVal parent As System.Windows.Forms.IWin32Window)
        Try
            If MakeForestBinding(strDCName, ARKWECommon.ADConnectionManager.ForestEnumUserName, ARKWECommon.ADConnectionManager.ForestEnumPassword, IsLocal, parent) Then
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                ' After a successful bind the credentials are saved in the temporary table under
                ' the controller name, where a later connect to the same controller can find them
                ' with Rows.Find.
                SaveInForestTempTable(strDCName, ARKWECommon.ADConnectionManager.ForestEnumUserName, ARKWECommon.ADConnectionManager.ForestEnumPassword, IsLocal)
                UpdateForestConnectionTable(strDCName, "Connected")
            Else
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServer")
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, this always enables the OK button, and it is called on every grid repaint.
    ''' </summary>
    Sub InValidateConnectionButton()
        Try
            CmdOK.Enabled = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InValidateConnectionButton")
        End Try
    End Sub

    ''' <summary>
    ''' Edit and delete are enabled exactly when the grid has at least one row, for example after
    ''' the last entry is deleted both turn off.
    ''' </summary>
    Sub InvalidateEditItems()
        Try
            If dgConnectEntries.Rows.Count > 0 Then
                EditForest.Enabled = True
                DeleteForest.Enabled = True
            Else
                EditForest.Enabled = False
                DeleteForest.Enabled = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditItems")
        End Try
    End Sub

    ''' <summary>
    ''' Repainting is used as the hook to keep button states current after any change to the grid.
    ''' </summary>
    Private Sub dgConnectEntries_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles dgConnectEntries.Paint
        InValidateConnectionButton()
        InvalidateEditItems()
    End Sub

    ''' <summary>
    ''' The parameters take the place of the form's grid and its DomainToProcess property within
    ''' this method.
    ''' </summary>
    Public Sub GetSelectDomainStatus(ByVal dgConnectEntries As DataGridView, ByVal DomainToProcess As String)
        Dim RowIndex As Long = 0
        Dim IsFound As Boolean = False
        Try
            If dgConnectEntries.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(DomainToProcess) Then
                    ' The search stops at the first row that has a cell whose value equals
                    ' DomainToProcess. Example: a match in row 2 selects row 2. No match, or an
                    ' empty DomainToProcess, leaves RowIndex at 0, so the first row is selected.
                    For iRow As Integer = 0 To dgConnectEntries.Rows.Count - 1
                        For Each objCell As DataGridViewCell In dgConnectEntries.Rows(iRow).Cells
                            If objCell.Value = DomainToProcess Then
                                RowIndex = iRow
                                IsFound = True
                                Exit For
                            End If
                            If IsFound Then
                                Exit For
                            End If
                        Next
                        If IsFound Then Exit For
                    Next
                End If
                dgConnectEntries.Rows.Item(RowIndex).Selected = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSelectDomainStatus")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same credential steps as ConnectWithStatusUpdater, but the dialog closes with OK
    ''' only on the stored-profile success path; the other paths leave the form open and pass
    ''' Me.Parent as the owner.
    ''' </summary>
    Public Sub ConnectForClose()
        Dim IsProfileConnected As Boolean = False
        Try
            ARKWECommon.ADConnectionManager.ForestEnumUserName = String.Empty
            ARKWECommon.ADConnectionManager.ForestEnumPassword = String.Empty

            If dgConnectEntries.Rows.Count > 0 Then
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    Dim strDCName As String = dgConnectEntries.SelectedRows(0).Cells("forestDCName").Value.ToString
                    Dim Username As String = dgConnectEntries.SelectedRows(0).Cells("forestUserName").Value.ToString
                    Dim Password As String = String.Empty
                    If ARKWECommon.ProfileManagment.IsProfileExists(Username) Then
                        Password = ARKWECommon.ProfileManagment.GetPasswordForProfile(Username)
                        If MakeForestBinding(strDCName, Username, Password, False, statusupdater.UpdaterUI) Then
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                            ARKWECommon.ADConnectionManager.ForestEnumUserName = Username
                            ARKWECommon.ADConnectionManager.ForestEnumPassword = Password
                            UpdateForestConnectionTable(strDCName, "Connected")
                            ' Setting DialogResult before Close lets the caller of ShowDialog tell
                            ' a successful connect apart from a cancel.
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                            Me.Close()
                        Else
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
                        End If
                    Else
                        FindLogonContextFromForestConnectionTable(strDCName, IsProfileConnected)
                        ARKWECommon.ADConnectionManager.ForestEnumUserName = Username
                        If Not ARKWECommon.ADConnectionManager.ForestTempProfileTable Is Nothing AndAlso ARKWECommon.ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            Dim TempProfileRow As DataRow = ARKWECommon.ADConnectionManager.ForestTempProfileTable.Rows.Find(strDCName)
                            If Not TempProfileRow Is Nothing Then
                                ARKWECommon.ADConnectionManager.ForestEnumUserName = TempProfileRow(1).ToString()
                                ARKWECommon.ADConnectionManager.ForestEnumPassword = TempProfileRow(2).ToString()
                                If String.Equals(TempProfileRow(3).ToString(), "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                    IsProfileConnected = True
                                End If
                            End If
                        End If
                        'Check availability of password, if not available ask the user to enter it.
                        If Not IsProfileConnected AndAlso String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.ForestEnumPassword) Then
                            Dim newfrm As New frmPasswordConnect(strDCName, Username)
                            newfrm.IsForestEnum = True
                            If newfrm.ShowDialog(statusupdater.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                ARKWECommon.ADConnectionManager.ForestEnumUserName = Username
                                ARKWECommon.ADConnectionManager.ForestEnumPassword = newfrm.txtPassword.Text
                            End If
                            newfrm.Dispose()
                        End If
                        'If the profile is already connected or profile is not connected but password is available, then connect with the profile.
                        If Not IsProfileConnected Then
                            If Not String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.ForestEnumUserName) AndAlso Not String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.ForestEnumPassword) Then
                                ConnectToServer(strDCName, IsProfileConnected, Me.Parent)
                            End If
                        Else
                            ConnectToServer(strDCName, IsProfileConnected, Me.Parent)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectForClose")
        End Try
    End Sub

    ''' <summary>
    ''' If DomainToProcess already has a connected domain controller, the shared credentials are
    ''' reloaded for it and the dialog result becomes Retry; an empty or unconnected domain leaves
    ''' everything as it was.
    ''' </summary>
    Sub IsProcessedConnection()
        Dim sControllerName As String = String.Empty
        Dim sPassWord As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(DomainToProcess) Then
                If ARKWECommon.ADConnectionManager.IsDomainControlerConnected(DomainToProcess, sControllerName) Then
                    ARKWECommon.ADConnectionManager.ForestEnumUserName = String.Empty
                    ARKWECommon.ADConnectionManager.ForestEnumPassword = String.Empty
                    ' The same sControllerName variable is passed to both calls, and whatever it
                    ' holds afterwards becomes the shared user name.
                    ARKWECommon.ADConnectionManager.FindCredentialsofForestConnectionManager(DomainToProcess, sControllerName, sPassWord)
                    ARKWECommon.ADConnectionManager.ForestEnumUserName = sControllerName
                    ARKWECommon.ADConnectionManager.ForestEnumPassword = sPassWord
                    Me.DialogResult = Windows.Forms.DialogResult.Retry
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsProcessedConnection")
        End Try

    End Sub

    Private Sub EditForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditForest.Click

    End Sub

    ''' <summary>
    ''' Starts the same "Connect" process as CmdOK_Click, so both go through
    ''' statusupdater_OnProcessStart.
    ''' </summary>
    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Connect.Click
        statusupdater.StartProcess(Me, "Connect", Nothing)
    End Sub

    Private Sub NewForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewForest.Click

    End Sub

    ''' <summary>
    ''' Empty by default, which makes DisableConnect return False and IsProcessedConnection do
    ''' nothing until a caller sets DomainToProcess.
    ''' </summary>
    Private _DomainToProcess As String = String.Empty

    Public Property DomainToProcess() As String
        Get
            Return _DomainToProcess
        End Get
        Set(ByVal Value As String)
            _DomainToProcess = Value
        End Set
    End Property

End Class
