' Fills WinForms combo boxes with domain and computer names, and moves or copies selections in a
' DataGridView. The list builders work as cache-then-read: if the MDB or SQL tables hold no rows,
' a COM ARKInfo object fills them, and then a fresh recordset is read back into the combo.
' ADConnectionManager's BackEndDatabase picks the storage path and its EnumerationMode picks the
' discovery route. The two Fill routines set the shared Processing flag and the wait cursor around
' this work, then clear them and release any LockWindowUpdate lock.
Imports ARKWECommon
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Pelvera.Win.Management
Imports Microsoft.VisualBasic.Compatibility

Namespace ReportSelection
Partial Module DomainTreeBuilder

 ''' <summary>
 ''' Moves the selection one row down. The selected row(s) are cleared, and the row after the row at
 ''' SelectedRows(0) is selected. With rows 0 to 4 and row 2 selected, row 3 ends up selected. If
 ''' row 4 was selected, 5 is not below Rows.Count, so no row stays selected. No value is ever
 ''' assigned to the return value.
 ''' </summary>
 Public Function MoveToNextElement(ByRef grd As DataGridView) As Boolean
  Try
   Dim curIndex As Integer
   Dim lstIndex As New ArrayList
   Dim lngRow As Long
   Dim temp_row As Integer
   ' With nothing selected, the grid is left as it is.
   If grd.SelectedRows.Count > 0 Then
    If grd.SelectedRows.Count = 1 Then
     For lngRow = 0 To grd.SelectedRows.Count - 1
      curIndex = grd.SelectedRows.Item(lngRow).Index
      grd.Rows(curIndex).Selected = False
     Next lngRow
     If curIndex + 1 < grd.Rows.Count Then
      grd.Rows(curIndex + 1).Selected = True
     End If
    ElseIf grd.SelectedRows.Count > 1 Then
     ' With several rows selected, only the row at SelectedRows(0) decides the new position. The
     ' rest are just cleared.
     curIndex = grd.SelectedRows.Item(0).Index
     ' The indices are copied into lstIndex first, because clearing Selected removes rows from
     ' SelectedRows and would shift the collection during the loop.
     For lngRow = 0 To grd.SelectedRows.Count - 1
      temp_row = grd.SelectedRows.Item(lngRow).Index
      lstIndex.Add(temp_row)
     Next lngRow
     Dim j As Integer
     For Each j In lstIndex
      grd.Rows(j).Selected = False
     Next
     If curIndex + 1 < grd.Rows.Count Then
      grd.Rows(curIndex + 1).Selected = True
     End If
     grd.Refresh()
    End If
   End If
  Catch ex As Exception

   ' Errors are logged through the VB Err object rather than the caught exception. The grid keeps
   ' whatever selection was reached before the failure.
   WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "MoveToNextElement")

  End Try
 End Function


 'move the selected computers into the treelistview
 Public Sub AddSelectedRowsToListView(ByRef objlistview As ListView, ByRef row As DataGridViewRow)
  ' Column 0 gives both the key and the text of the new item, column 1 the subitem text and column
  ' 2 its Tag. A cell whose Value is Nothing makes ToString throw. Duplicate keys are accepted by
  ' ListView.
  With row
   Dim lvi As System.Windows.Forms.ListViewItem
   lvi = objlistview.Items.Add(.Cells(0).Value.ToString, .Cells(0).Value.ToString, "")
   ' A freshly added item normally has one subitem (itself), so the Else branch is the usual path.
   ' It inserts the second column at position 1.
   If lvi.SubItems.Count > 1 Then
    lvi.SubItems(0).Text = .Cells(1).Value.ToString
    lvi.SubItems(0).Tag = .Cells(2).Value.ToString
   Else
    Dim subitemLevel As New System.Windows.Forms.ListViewItem.ListViewSubItem
    With subitemLevel
     .Text = row.Cells(1).Value.ToString
     .Tag = row.Cells(2).Value.ToString
    End With
    lvi.SubItems.Insert(1, subitemLevel)

   End If
  End With

 End Sub

#Region "Fill Domains Combo"

 ''' <summary>
 ''' Only the BrowserService and ActiveDirectory modes do anything. Any other mode still toggles the
 ''' cursor and Processing but leaves the combo unchanged. There is no error handler here, so
 ''' Processing is reset only when the chosen routine returns normally.
 ''' </summary>
 Public Sub FillComboWithDomains(ByRef cboReference As ComboBox, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)

  System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
  Processing = True
  If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
   GetDomainsCombo(cboReference, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
  ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
   ADConnectionManager.GetDomainsComboAD(cboReference, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
  End If

  Processing = False
  ' Passing 0 releases any window that an earlier LockWindowUpdate call froze, so the combo
  ' repaints.
  LockWindowUpdate(0)
  System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
 End Sub



 ''' <summary>
 ''' Every path returns True, since bl_outcome is never changed. Errors jump to L1, are logged, and
 ''' resume at L0, which closes whatever was opened. Existing combo entries are kept, and names are
 ''' added only if not already present.
 ''' </summary>
 Public Function GetDomainsCombo(ByRef cboRefernce As ComboBox, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
  On Error GoTo L1
  Dim objConn As Object = Nothing
  Dim objRS As Object = Nothing
  Dim objARK As Object
  Dim bl_open_connection As Boolean
  Dim temp_sql As String = String.Empty
  Dim objSQLConn As Object = Nothing
  Dim objRsSQLConnct As Object = Nothing
  Dim bl_open_recordset As Boolean = False
  Dim bl_outcome As Boolean = True
  ' A forced refresh empties both the domain and server caches. The HasData check below then finds
  ' nothing and the domain list is rebuilt from scratch.
  If ABForced Then
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
    Zap("tblDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
    Zap("tblServers", mGlob.CurrentPath("ARKMain.lst", True), "")
    temp_sql = ARKWE_MDB_DOMAIN_QUERY
   ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName, "")
    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]", ADConnectionManager.GetSQLDBName, "")
    temp_sql = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]"
   End If
  Else
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
    temp_sql = ARKWE_MDB_DOMAIN_QUERY
   ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
    temp_sql = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]"
   End If
  End If

  ' HasData gets the SQL database name or the MDB file path to match the backend. The rebuild runs
  ' only when the domain table is empty.
  If Not HasData(temp_sql, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL, ADConnectionManager.GetSQLDBName, mGlob.CurrentPath("ARKMain.lst", True))) Then
   If AStr_SelPict = "greencomputer" Then
    ' The refresh time is recorded only for the "greencomputer" picture, not the default
    ' "computers".
    TreeLastRefreshed = Now
   End If
   objARK = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
   objARK.ErrorLogFileName = mGlob.CurrentPath("ARKWEErrorLog.Log", True)
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
    objARK.IsMDB = True
   Else
    objARK.IsMDB = False
    ' The "where 1=2" condition is always false, so this recordset has the table's columns but no
    ' rows before it is handed to ARKInfo. If it cannot be opened, the function returns without
    ' filling the combo.
    If Not GetSQLRecordSet(objSQLConn, objRsSQLConnct, ADConnectionManager.GetSQLDBName, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains] where 1=2") Then
     Return bl_outcome
    End If
    objARK.rsSQLConnct = objRsSQLConnct
   End If
   objARK.GetDomainList(mGlob.CurrentPath("ARKMain.lst", True))
   ' The helper SQL connection is needed only while ARKInfo runs, so it is closed right after
   ' GetDomainList.
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
    CloseRecordsetEx(objRsSQLConnct)
    CloseDBConnectionEx(objSQLConn)
   End If
   objARK = Nothing

  End If

  If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
   objConn = CreateObject("ADODB.Connection")
   objRS = CreateObject("ADODB.Recordset")
   ' The MDB read opens the database named by the data handler for "DomainList", not the
   ' ARKMain.lst path used for the cache check.
   bl_open_connection = mGlob.OpenConnection(objConn, MainModule.GObj_DataHandler.DbName("DomainList"))
   If bl_open_connection Then
    bl_open_recordset = mGlob.OpenRecordSet(objRS, ARKWE_MDB_DOMAIN_QUERY, objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
   End If
  ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
   bl_open_connection = OpenDBConnectionEx(objConn, MainModule.GObj_DataHandler.SingleSQLDbName("DomainList"))
   If bl_open_connection Then
    bl_open_recordset = OpenRecordsetEx(objConn, objRS, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]")
   End If
  End If

  ' If either open fails, the loop is skipped and the combo keeps its existing items.
  If bl_open_connection Then
   If bl_open_recordset Then
    Do While Not objRS.EOF
     If cboRefernce.Items.Contains(objRS("DomainName").Value) = False Then
      cboRefernce.Items.Add(objRS("DomainName").Value)
     End If
     objRS.MoveNext()
    Loop
   End If
  End If

' Shared exit for the normal and error paths. Each backend closes with its own helper pair.
L0:
  If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
   mGlob.CloseRecordset(objRS, True)
   mGlob.CloseConnection(objConn)
   Return bl_outcome
  Else
   CloseRecordsetEx(objRS)
   CloseDBConnectionEx(objConn)
   Return bl_outcome
  End If
L1:
  WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainsCombo")
  ' Resume L0 clears the error state and runs the cleanup once.
  Resume L0
 End Function

#End Region

#Region "Fill Computers Combo"

 Public Sub FillComboWithComputers(ByRef cboReference As ComboBox, ByRef ANodeDomain As String, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)

  System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
  Processing = True

  If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
   GetComputersInDomainForCombo(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
  ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
   Dim DomainName As String = String.Empty
   Dim bindingOptions As String = String.Empty

   ' The tree node's domain is used when ABWithRoot is set and a node domain exists. Otherwise the
   ' explicit AStr_DomainName is used, the same rule as in GetComputersInDomainForCombo.
   If ABWithRoot And (Not ANodeDomain Is Nothing) Then
    DomainName = ANodeDomain
   Else
    DomainName = AStr_DomainName
   End If
   Dim strTableName As String = String.Empty
   ' Only SQL table names carry the "MainDB" part. The MDB branch below uses the bare tblADServers
   ' name.
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then strTableName = "MainDB"

   If ADConnectionManager.GetBindingOptions(DomainName, bindingOptions, Nothing) Then
    Dim bl_IsThisALocalMachine As Boolean
    ' The credentials are blanked before the lookup. These are properties passed ByRef, so VB
    ' writes back whatever GetBindingCredentials leaves in them.
    ADConnectionManager.ServerEnumUserName = String.Empty
    ADConnectionManager.ServerEnumPassword = String.Empty
    bl_IsThisALocalMachine = False
    ADConnectionManager.GetBindingCredentials(DomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bl_IsThisALocalMachine)
    ADConnectionManager.IsLocalBinding = bl_IsThisALocalMachine
    ADConnectionManager.ShowStatusEnumerationCombo(bindingOptions, "enumerateCombo", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
    AddComboItems(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
   Else
    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
     Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(DomainName))
    Else
     ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & strTableName & "tblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Quotes(DomainName))
    End If
    AddComboItems(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
   End If
  Else
   AddComboItems(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
  End If

  Processing = False
  LockWindowUpdate(0)
  System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

 End Sub


 ''' <summary>
 ''' Every path returns True. Errors are logged at L1, and L0 closes the recordset and connection.
 ''' </summary>
 Public Function GetComputersInDomainForCombo(ByRef cboReferenceCommbo As ComboBox, ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
  On Error GoTo L1
  Dim objConn As Object = Nothing
  Dim objRS As Object = Nothing
  Dim objARK As Object
  Dim bl_open_connection As Boolean
  Dim temp_sql As String = String.Empty
  Dim strDom As String = String.Empty
  Dim objSQLConn As Object = Nothing
  Dim objRsSQLConnct As Object = Nothing
  Dim bl_open_recordset As Boolean = False
  Dim bl_outcome As Boolean = True
  If (ABWithRoot And (Not ANodeDomain Is Nothing)) = True Then
   strDom = ANodeDomain
  Else
   strDom = AStr_DomainName
  End If

  If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
   temp_sql = ARKWE_MDB_COMPUTER_QUERY
  ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
   temp_sql = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
  End If

  ' Single quotes are doubled for the SQL literal, so a domain written AB'C is queried as 'AB''C'.
  ' The ARKInfo fetch runs only when no server rows exist for that domain.
  If Not HasData(temp_sql & " where DomainName='" & Replace(strDom, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
   objARK = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
   objARK.ErrorLogFileName = mGlob.CurrentPath("ARKWEErrorLog.Log", True)
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
    objARK.IsMDB = True
   ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
    objARK.IsMDB = False
    ' A zero-row recordset with the servers table's columns is handed to ARKInfo. If opening it
    ' fails, the function returns before reading anything.
    If Not GetSQLRecordSet(objSQLConn, objRsSQLConnct, ADConnectionManager.GetSQLDBName, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where 1=2") Then
     Return bl_outcome
    End If
    objARK.rsSQLConnct = objRsSQLConnct
   End If
   objARK.GetComputersInDomain(strDom, mGlob.CurrentPath("ARKMain.lst", True), GET_COMPUTER_FOR_TYPE.COMBO_DATA_FOR_SINGLE_DOMAIN)
   If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
    CloseRecordsetEx(objRsSQLConnct)
    CloseDBConnectionEx(objSQLConn)
   End If
   objARK = Nothing
  End If

  ' On the MDB side the open results are not checked. A failed open surfaces at objRS.EOF below
  ' and goes to the error handler.
  If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
   objConn = CreateObject("ADODB.Connection")
   objRS = CreateObject("ADODB.Recordset")
   mGlob.OpenConnection(objConn, mGlob.CurrentPath("ARKMain.lst", True))
   mGlob.OpenRecordSet(objRS, "Select * from tblServers where DomainName='" & Replace(strDom, "'", "''") & "'", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
  ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
   bl_open_connection = OpenDBConnectionEx(objConn, ADConnectionManager.GetSQLDBName)
   If bl_open_connection Then bl_open_recordset = OpenRecordsetEx(objConn, objRS, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where DomainName='" & Replace(strDom, "'", "''") & "'")
  End If
  'fill the combo box with the computers of the domain
  If ABWithRoot And (Not ANodeDomain Is Nothing) Then
   If Not objRS.EOF Then
    Do While Not objRS.EOF
     If cboReferenceCommbo.Items.Contains(objRS("Host Name").value) = False Then
      cboReferenceCommbo.Items.Add(objRS("Host Name").value)
     End If
     objRS.MoveNext()
    Loop
   End If
  Else
   If Not objRS.EOF Then
    Do While Not objRS.EOF
     If cboReferenceCommbo.Items.Contains(objRS("Host Name").value) = False Then
      cboReferenceCommbo.Items.Add(objRS("Host Name").value)
     End If
     objRS.MoveNext()
    Loop
   End If
  End If
L0:
  If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
   mGlob.CloseRecordset(objRS, True)
   mGlob.CloseConnection(objConn)
   Return bl_outcome
  Else
   CloseRecordsetEx(objRS)
   CloseDBConnectionEx(objConn)
   Return bl_outcome
  End If
L1:
  WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainForCombo")
  ' Control returns to L0, so the connection and recordset are closed even after a failure.
  Resume L0
 End Function

#End Region

End Module
End Namespace
