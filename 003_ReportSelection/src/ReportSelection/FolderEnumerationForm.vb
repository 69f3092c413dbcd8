' Lets the user pick shares on one server and options for listing files or folders with their
' permissions, then hands those choices to a late-bound object. On first activation the form loads
' the server's shares from the Resources database, first calling GetSharesInComputer when the
' table has no rows for that host. It shows the shares as a flat list of root nodes whose image
' key serves as a checkbox. OK validates the choices and writes them onto the shared objForm.
' After closing, callers read the shared fields objForm, mb_Iscancelled and blnFormClosed.
' objectType must be set before Load, and ServerName and DomainName before the first activation.
Imports ARKWECommon
Namespace ReportSelection
Friend Class FolderEnumerationForm
    Inherits System.Windows.Forms.Form
    Const fc_strTitle = "Files and Permissions"
    Const fc_strTitle1 = "Folders and Permissions"
    Const fc_strFormName = "frmFolder"
    ''' <summary>
    ''' Set on the first Activated event so the share list is filled once rather than on every
    ''' refocus; Load resets it to False.
    ''' </summary>
    Dim bNodeblnActivated As Boolean
    ''' <summary>
    ''' When True, the next NodeMouseClick call clears it and skips the toggle; arrow keys set it in
    ''' KeyDown and any other key clears it.
    ''' </summary>
    Dim bNodeSelected As Boolean
    ''' <summary>
    ''' Releases the native icon handle made by Bitmap.GetHicon, after the Icon built from it has
    ''' been cloned.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32" (ByVal hIcon As IntPtr) As Boolean
    ''' <summary>
    ''' Set to True as soon as OK is clicked, even if validation then stops the click; FormClosing
    ''' reads it to decide blnFormClosed.
    ''' </summary>
    Public blnCanProcess As Boolean = False
    Dim mo_objectType As AppConstants.PermissionObjectType
    Dim m_domainName As String = String.Empty
    Dim m_servername As String = String.Empty
    Public Shared mb_Iscancelled As Boolean = False
    ''' <summary>
    ''' Holds the object created in cmdOK_Click and filled with the chosen options; it is Shared so
    ''' the caller can read it after the form is gone.
    ''' </summary>
    Private Shared m_objForm As Object = Nothing
    Public Shared blnFormClosed As Boolean = False
    Public Property DomainName() As String
        Get
            Return m_domainName
        End Get
        Set(ByVal value As String)
            m_domainName = value
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Return m_servername
        End Get
        Set(ByVal value As String)
            m_servername = value
        End Set
    End Property
    Public Shared Property objForm() As Object
        Get
            Return m_objForm
        End Get
        Set(ByVal value As Object)
            m_objForm = value
        End Set
    End Property
    Public Property objectType() As AppConstants.PermissionObjectType
        Get
            objectType = mo_objectType
        End Get
        Set(ByVal Value As AppConstants.PermissionObjectType)
            mo_objectType = Value
        End Set
    End Property
    ''' <summary>
    ''' CheckState converts to Boolean, so Unchecked (0) disables and Checked or Indeterminate
    ''' enables. The level box is enabled only when traverse is both checked and enabled; in the
    ''' And, True becomes -1, so 1 And -1 = 1, which is True.
    ''' </summary>
    Private Sub chkinclude_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkinclude.CheckStateChanged
        chkTraverse.Enabled = chkinclude.CheckState
        lblLevel.Enabled = chkinclude.CheckState
        SubFolderLevelUpDown.Enabled = chkTraverse.CheckState And chkTraverse.Enabled
        SubFolderLevelUpDown.Enabled = chkTraverse.CheckState And chkTraverse.Enabled
        ' Gives an enabled level box the window colour and a disabled one the grey control colour,
        ' converting through OLE colour values.
        SubFolderLevelUpDown.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(SubFolderLevelUpDown.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))

    End Sub


    ''' <summary>
    ''' The level box follows the traverse check, and focus moves there so the user can type a level
    ''' at once.
    ''' </summary>
    Private Sub chkTraverse_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkTraverse.CheckStateChanged
        SubFolderLevelUpDown.Enabled = chkTraverse.CheckState And chkTraverse.Enabled
        SubFolderLevelUpDown.Enabled = chkTraverse.CheckState
        SubFolderLevelUpDown.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(SubFolderLevelUpDown.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))

        If SubFolderLevelUpDown.Enabled Then
            SubFolderLevelUpDown.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Sets the cancel flag before closing so the caller can tell cancel from OK; FormClosing still
    ''' runs afterwards.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        mb_Iscancelled = True
        Me.Close()

    End Sub


    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim iAllFileObj, intSubFolderLevel As Short
        Dim objNode As System.Windows.Forms.TreeNode
        Dim i As Short
        Dim strSelectedShare As String
        Dim strListOption As String
        Dim intResult As Short
        strSelectedShare = ""
        blnCanProcess = True
        ' In selected-shares mode, walks the root nodes until the first one whose image marks it
        ' checked; i stays -1 when none is checked. Nodes.Item(0) is safe here because
        ' EnableFields(False) disables OK when the list is empty.
        If optSelectShare1.Checked = True Then
            i = -1
            objNode = tvwShares.Nodes.Item(0)
            Do
                If objNode.ImageKey = "checkednew" Then
                    i = i + 1
                    Exit Do
                End If
                objNode = objNode.NextNode
            Loop While Not objNode Is Nothing
            If i = -1 Then
                MsgBox("Please select at least one share.", MsgBoxStyle.Information, "ARKWE")
                Exit Sub
            End If
        End If
        ' At least one of the two object-kind boxes must be checked.
        If chkFileObj1.CheckState = CheckState.Unchecked And chkFileObj2.CheckState = CheckState.Unchecked Then
            MsgBox("Please select Folders or Files to enumerate.", MsgBoxStyle.Information, "ARKWE")
            Exit Sub
        End If
        ' A traversal depth of zero or less is rejected only when traversal is on.
        If chkTraverse.CheckState Then
            If SubFolderLevelUpDown.Value <= 0 Then
                MsgBox("Please specify a valid sub-folder level.", MsgBoxStyle.Information, "ARKWE")
                Exit Sub
            End If
        End If
        ' The memory warning appears only in file mode with hiding turned off; 7 is the No result,
        ' and DefaultButton2 makes No the default button.
        If chkHideIdenticalPermissions.CheckState = CheckState.Unchecked Then
            If mo_objectType = AppConstants.PermissionObjectType.ObjectTypeFiles Then
                intResult = MsgBox("You have chosen to include files that have the same permissions as that of the parent folder for viewing. This may consume significantly high memory resources depending on the number of files processed." & vbNewLine & vbNewLine & "Do you wish to proceed?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "ARKWE")
                If intResult = 7 Then
                    Exit Sub
                End If
            End If
        End If
        ' Builds alternating text and key pairs, all shares in all-shares mode and only checked
        ' ones otherwise. For example, checked shares A at \\s\A and B at \\s\B give
        ' "A|\\s\A|B|\\s\B|" before the trailing pipe is trimmed.
        objNode = tvwShares.Nodes.Item(0)
        Do
            If optSelectShare0.Checked = False Then
                If objNode.ImageKey = "checkednew" Then
                    strSelectedShare = strSelectedShare & objNode.Text & "|" & objNode.Name & "|"
                End If
            Else
                strSelectedShare = strSelectedShare & objNode.Text & "|" & objNode.Name & "|"
            End If
            objNode = objNode.NextNode
        Loop While Not objNode Is Nothing
        ' Trims the final separator; an empty string is left unchanged because Right of "" is "".
        If Strings.Right(strSelectedShare, 1) = "|" Then
            strSelectedShare = Mid(strSelectedShare, 1, Len(strSelectedShare) - 1)
        End If
        strListOption = IIf(Optlist0.Checked, "Contents", "Permissions")
        ' Encodes the object kinds: the first box adds 1 and the second adds 2. Both checked gives
        ' 3, and Mod 3 turns that into 0, so 1 means first only, 2 means second only and 0 means
        ' both.
        If chkFileObj1.CheckState = CheckState.Checked Then
            iAllFileObj = iAllFileObj + 1
        End If
        If chkFileObj2.CheckState = CheckState.Checked Then
            iAllFileObj = iAllFileObj + 2
        End If
        iAllFileObj = iAllFileObj Mod 3
        ' Depth is nonzero only when both include and traverse are checked; for example, include
        ' checked with traverse unchecked gives 0.
        If chkinclude.CheckState Then
            If chkTraverse.CheckState Then
                intSubFolderLevel = SubFolderLevelUpDown.Value
            Else
                intSubFolderLevel = 0
            End If
        Else
            intSubFolderLevel = 0
        End If
        ' The properties below are resolved at run time on the returned object, so a misspelt name
        ' fails only when this code runs.
        objForm = DomainTreeBuilder.CreateObjectForWelraTor("Resource")
        With objForm
            .ListOfShares = strSelectedShare
            .ListOption = strListOption
            .SubFolderLevel = intSubFolderLevel
            .Enumerate = chkinclude.CheckState = CheckState.Checked
            .HideIdenticalPermissions = chkHideIdenticalPermissions.CheckState = CheckState.Checked
        End With
        ' Closing with blnCanProcess already True leaves blnFormClosed False in FormClosing.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Refresh paints the form before the slow share load; with no shares, EnableFields(False)
    ''' greys out every option and OK.
    ''' </summary>
    Private Sub frmFolder_Activated(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        If bNodeblnActivated Then

        Else

            bNodeblnActivated = True
            Me.Refresh()
            FillTreeWithShares(tvwShares)
            EnableFields(tvwShares.Nodes.Count > 0)
        End If
    End Sub


    ''' <summary>
    ''' Picks the title, checkbox wording and icon from objectType. The icon is cloned so the GDI
    ''' handle can be destroyed at once. Default control values are then applied.
    ''' </summary>
    Private Sub frmFolder_Load(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        If objectType = AppConstants.PermissionObjectType.ObjectTypeFiles Then
            Me.Text = fc_strTitle
            chkHideIdenticalPermissions.Text = "&Do not display files that have the same permissions as the parent folder"
            Dim bmp As Bitmap = CType(frmImageList.iml16by16BMP.Images("files"), Bitmap)
            Dim hIcon As IntPtr = bmp.GetHicon
            Me.Icon = CType(System.Drawing.Icon.FromHandle(hIcon).Clone(), System.Drawing.Icon)
            DestroyIcon(hIcon)
        ElseIf objectType = AppConstants.PermissionObjectType.ObjectTypeFolders Then
            Me.Text = fc_strTitle1
            chkHideIdenticalPermissions.Text = "&Do not display folders that have the same permissions as the parent folder"
            Dim bmp As Bitmap = CType(frmImageList.iml16by16BMP.Images("folders"), Bitmap)
            Dim hIcon As IntPtr = bmp.GetHicon
            Me.Icon = CType(System.Drawing.Icon.FromHandle(hIcon).Clone(), System.Drawing.Icon)
            DestroyIcon(hIcon)
        End If
        chkHideIdenticalPermissions.CheckState = CheckState.Checked
        mb_Iscancelled = False
        bNodeblnActivated = False
        tvwShares.ImageList = frmImageList.img16by16
        optSelectShare0.Checked = True
        SubFolderLevelUpDown.Value = 1
        ' Called directly so the dependent traversal controls match the include box's starting
        ' state, whether or not its event fired.
        chkinclude_CheckStateChanged(chkinclude, New System.EventArgs())
        Optlist1.Checked = True
        chkFileObj1.CheckState = CheckState.Checked


    End Sub

    ''' <summary>
    ''' True re-enables only the top-level options and leaves the traversal controls to the check
    ''' handlers; False disables everything, including those dependents and the hide-identical box.
    ''' </summary>
    Private Sub EnableFields(Optional ByVal Value As Boolean = True)
        optSelectShare0.Enabled = Value
        optSelectShare1.Enabled = Value
        Optlist0.Enabled = Value
        Optlist1.Enabled = Value
        chkFileObj1.Enabled = Value
        chkFileObj2.Enabled = Value
        cmdOK.Enabled = Value
        chkinclude.Enabled = Value
        If Value = False Then
            chkTraverse.Enabled = Value
            SubFolderLevelUpDown.Enabled = Value
            SubFolderLevelUpDown.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(Value, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))
            SubFolderLevelUpDown.Enabled = Value
            lblLevel.Enabled = Value
            chkHideIdenticalPermissions.Enabled = Value
        End If
    End Sub

    ''' <summary>
    ''' blnFormClosed becomes True for any close without a prior OK click, such as Cancel or the
    ''' title-bar button. Cancel is read and written back unchanged, so closing always proceeds.
    ''' </summary>
    Private Sub frmFolder_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        blnFormClosed = False
        If blnCanProcess = False Then
            blnFormClosed = True
        End If
        eventArgs.Cancel = Cancel

    End Sub

    ''' <summary>
    ''' Toggles the hide-identical box between Checked and Unchecked, so clicking the label acts
    ''' like clicking the box.
    ''' </summary>
    Private Sub Label1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        If chkHideIdenticalPermissions.CheckState = CheckState.Checked Then
            chkHideIdenticalPermissions.CheckState = CheckState.Unchecked
        Else
            chkHideIdenticalPermissions.CheckState = CheckState.Checked
        End If
    End Sub
    ''' <summary>
    ''' eventSender is used late-bound. The tree is enabled only when the newly checked button has
    ''' TabIndex 1, so share picking depends on the designer tab order.
    ''' </summary>
    Private Sub optSelectShare_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optSelectShare1.CheckedChanged, optSelectShare0.CheckedChanged
        Dim Index As Short
        With eventSender
            If .Checked Then
                Index = .TabIndex
                tvwShares.Enabled = (Index = 1)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Disables the form and locks window redraw during the load. If the Resources table has no
    ''' rows for "\\SERVER" (compared in upper case), it fetches the domain credentials and calls
    ''' GetSharesInComputer. It then reads the host's rows ordered by share name and adds one
    ''' unchecked root node per row.
    ''' </summary>
    Private Sub FillTreeWithShares(ByRef c_tree As System.Windows.Forms.TreeView)
        Dim Href As String
        Dim objShare As System.Windows.Forms.TreeNode

        Href = String.Empty
        Me.Enabled = False

        Dim objConn, objRSet As Object
        objConn = Nothing
        objRSet = Nothing
        Dim objrs As Object
        Dim strComputerName As String
        objrs = Nothing
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32())
        Dim strSQL As String = String.Empty

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            strComputerName = ServerName
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                strSQL = "Select * from tblShares Where UCase([Host Name])=" & mGlob.Quotes("\\" & UCase(strComputerName))
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ' The SQL back end prefixes the table name with the configured table-name prefix.
                strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName & "ResourcetblShares] Where UPPER([Host Name])=" & mGlob.Quotes("\\" & UCase(strComputerName))
            End If
            If mGlob.HasData(strSQL, CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Resources"), MainModule.GObj_DataHandler.SingleSQLDbName("Resources")))) = False Then

                c_tree.Nodes.Clear()
                Dim strdomain As String = String.Empty
                Dim strpwd As String = String.Empty
                ARKWECommon.ADConnectionManager.GetUserNamePasswordForDomain(DomainName, strdomain, strpwd)
                ' The "where 1=2" queries match no rows; they pass only the table layout along
                ' with the database name, host and credentials.
                ARKWECommon.Utilities.GetSharesInComputer(CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Resources"), ADConnectionManager.GetSQLDBName)), CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, "Select * from tblShares where 1=2", "Select * from [" & ADConnectionManager.GetSQLTablesName & "ResourcetblShares] where 1=2")), strComputerName, strdomain, strpwd, Me.Handle.ToInt32())
                System.Windows.Forms.Cursor.Current = Cursors.Default
                Me.BringToFront()
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Default
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                objRSet = CreateObject("ADODB.Recordset")
                ARKWECommon.mGlob.OpenConnection(objConn, MainModule.GObj_DataHandler.DbName("Resources"))
                ARKWECommon.mGlob.OpenRecordSet(objRSet, "Select * from tblShares where [Host Name] = " & mGlob.Quotes("\\" & strComputerName) & " order by [Shares Name]", objConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                If mGlob.OpenDBConnectionEx(objConn, MainModule.GObj_DataHandler.SingleSQLDbName("Resources")) = True Then
                    ARKWECommon.mGlob.OpenRecordsetEx(objConn, objRSet, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & MainModule.GObj_DataHandler.GetTableResName("Resources") & "tblShares] where [Host Name] = " & mGlob.Quotes("\\" & strComputerName) & " order by [Shares Name]")
                End If
            End If
            ' Clears the tree again, so any earlier nodes are replaced by the database rows.
            tvwShares.Nodes.Clear()
            Do While Not objRSet.EOF
                ' The key is the trimmed share path and the text is the share name; cmdOK sends
                ' both as a pair.
                objShare = tvwShares.Nodes.Add(Trim(CStr(objRSet("Shares Path").Value)), CStr(objRSet("Shares Name").Value), "uncheckednew", "uncheckednew")
                objRSet.movenext()
            Loop

            ' The redraw unlock and re-enable are repeated in Catch; without them a failed load
            ' would leave the window frozen and disabled.
            DomainTreeBuilder.LockWindowUpdate(0)
            Me.Enabled = True
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ARKWECommon.mGlob.CloseRecordset(objRSet, True)
                ARKWECommon.mGlob.CloseConnection(objConn)
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                mGlob.CloseRecordsetEx(objRSet)
                mGlob.CloseDBConnectionEx(objConn)
            End If

        Catch ex As Exception
            ' Err.Number and Err.Description are filled from the caught exception by the Visual
            ' Basic runtime.
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, fc_strFormName, "FillTreeWithShares")
            DomainTreeBuilder.LockWindowUpdate(0)
            Me.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Arrow keys only move the selection, so they set bNodeSelected; any other key clears it.
    ''' </summary>
    Private Sub tvwShares_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwShares.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        ' KeyData divided by &H10000 moves the modifier bits down to small values, for example
        ' Shift gives 1.
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        Select Case KeyCode
            Case System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Down
                bNodeSelected = True
            Case Else
                bNodeSelected = False
        End Select
    End Sub

    ''' <summary>
    ''' Enter (13) or Space (32) toggles the selected node by calling NodeMouseClick with no mouse
    ''' button. The flag is cleared first so arrow navigation just before does not make the toggle
    ''' skip.
    ''' </summary>
    Private Sub tvwShares_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles tvwShares.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = 13 Or KeyAscii = 32 Then
            KeyAscii = 0
            bNodeSelected = False
            tvwShares_NodeMouseClick(tvwShares, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwShares.SelectedNode, MouseButtons.None, 0, 0, 0))
        End If

        ' A zeroed key is marked handled, so the tree does no default processing for Enter or
        ' Space.
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Flips a node between the unchecked and checked image keys, setting both ImageKey and
    ''' SelectedImageKey so a selected node shows the same state. cmdOK_Click reads ImageKey as the
    ''' checked state. Nodes with any other image key are left unchanged.
    ''' </summary>
    Private Sub tvwShares_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwShares.NodeMouseClick
        Dim Node As System.Windows.Forms.TreeNode
        Node = e.Node
        If bNodeSelected Then
            bNodeSelected = False
            Exit Sub

        End If
        If Node.ImageKey = "uncheckednew" Then
            Node.ImageKey = "checkednew"
            Node.SelectedImageKey = "checkednew"
        ElseIf Node.ImageKey = "checkednew" Then
            Node.ImageKey = "uncheckednew"
            Node.SelectedImageKey = "uncheckednew"
        End If
    End Sub

End Class
End Namespace
