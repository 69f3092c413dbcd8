' Holds form helpers that store a per-domain scan option, look up a scan profile's type, and fill
' tree views with domains or with computers for share selection. The storage path depends on
' ADConnectionManager.BackEndDatabase: 0 uses ADODB objects with OpenConnection/CloseConnection,
' while other values use the Ex helpers and bracketed, prefixed table names. The two tree fillers
' follow one pattern: show a wait cursor, lock painting of the owning form, set mGlob.Processing,
' branch on ADConnectionManager.EnumerationMode, then undo those settings in reverse order.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic
Imports WelraTor
Imports SELLETOCommon
Imports Microsoft.VisualBasic.FileIO
Imports System.Security
Imports Microsoft.VisualBasic.Compatibility

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaces the stored option with a delete followed by an insert. When strReport or
    ''' strTaskName is empty, the delete is not narrowed by that column. So domain "CORP" with no
    ''' report removes every "CORP" row, whatever its report, before the single new row is added.
    ''' </summary>
    Public Sub SetDomainScanOption(ByRef strDomainName As String, ByRef iScanOption As Short, Optional ByVal strReport As String = "", Optional ByVal strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False)
        On Error GoTo PROC_ERR


        Dim objConnection As Object
        Dim objRecordset As Object
        Dim bConnected As Boolean
        bConnected = False
        Dim bRecordsetOpened As Boolean
        bRecordsetOpened = False
        Dim strSQL, strDbName, strTableName As String
        Dim strResName As String = String.Empty

        ' blnFromSchedule picks the TempScheduleInfo store over Schedule. For the non-zero back
        ' end, the table name is built as "[" + GetSQLTablesName + resource name +
        ' "tblDomainScanOption]" and the database name comes from SingleSQLDbName.
        If ADConnectionManager.BackEndDatabase = 0 Then
            If blnFromSchedule Then
                strTableName = "tblDomainScanOption"
                strDbName = objDbHandler.DbName("TempScheduleInfo")
            Else
                strTableName = "tblDomainScanOption"
                strDbName = objDbHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule Then
                strResName = objDbHandler.GetTableResName("TempScheduleInfo")
                strTableName = "[" & ADConnectionManager.GetSQLTablesName & strResName & "tblDomainScanOption]"
                strDbName = objDbHandler.SingleSQLDbName("TempScheduleInfo")
            Else
                strResName = objDbHandler.GetTableResName("Schedule")
                strTableName = "[" & ADConnectionManager.GetSQLTablesName & strResName & "tblDomainScanOption]"
                strDbName = objDbHandler.SingleSQLDbName("Schedule")
            End If
        End If

        ' Values are embedded through mGlob.Quotes, so the same quoting covers the domain, report
        ' and task filters.
        strSQL = "Delete from " & strTableName & " where DomainName = " & mGlob.Quotes(strDomainName)

        ' Each optional value adds an And clause only when non-empty. For example, domain "CORP"
        ' with task "Nightly" deletes only rows matching both values.
        If Not mGlob.ISEmpty(strReport) Then
            strSQL = strSQL & " And [Report Name] = " & mGlob.Quotes(strReport)
        End If
        If Not mGlob.ISEmpty(strTaskName) Then
            strSQL = strSQL & " And [TaskName] = " & mGlob.Quotes(strTaskName)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            objConnection = CreateObject("ADODB.Connection")
            bConnected = OpenConnection(objConnection, strDbName)
            If bConnected Then
                objRecordset = CreateObject("ADODB.Recordset")
                ' The "where 1=2" filter returns no rows but gives an updatable recordset shaped
                ' like the table, used only to AddNew the replacement row.
                bRecordsetOpened = OpenRecordSet(objRecordset, "Select * from " & strTableName & " where 1=2", objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            End If
        Else
            bConnected = OpenDBConnectionEx(objConnection, strDbName)
            If bConnected Then
                bRecordsetOpened = OpenRecordsetEx(objConnection, objRecordset, "Select * from " & strTableName & " where 1=2")
            End If
        End If

        If bConnected Then
            ' The delete runs whenever the connection opened. If the recordset did not open, the
            ' old rows are removed and no new row is written.
            objConnection.Execute(strSQL, , adExecuteNoRecords)
            If bRecordsetOpened Then
                objRecordset.AddNew()
                objRecordset("DomainName") = strDomainName
                objRecordset("Scan Option") = iScanOption
                ' Optional columns are assigned only when the matching argument is non-empty,
                ' mirroring the delete filters above.
                If Not mGlob.ISEmpty(strReport) Then
                    objRecordset("Report Name") = strReport
                End If
                If Not mGlob.ISEmpty(strTaskName) Then
                    objRecordset("TaskName") = strTaskName
                End If
                objRecordset.Update()
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objRecordset, True)
                Else
                    CloseRecordsetEx(objRecordset)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

' Reached both after a normal finish and via Resume after an error, so the recordset and
' connection are closed here on either path.
PROC_EXIT:
        CloseRecordset(objRecordset, True)
        CloseConnection(objConnection)
        Exit Sub
PROC_ERR:
        ' Errors are logged and swallowed, so the caller receives no indication of whether the
        ' write happened.
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomainScanOption")
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' Returns False when Initialize fails or an error occurs, since the function result is only
    ''' assigned from GetProfileType. Otherwise it returns that call's result, with ProfileType
    ''' filled through ByRef.
    ''' </summary>
    Public Function GetScanProfileType(ByVal strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Boolean
        On Error GoTo PROC_ERR
        ' Setting the default first means callers read Vulnerability whenever the lookup does not
        ' overwrite it.
        ProfileType = ScanProfileTypeEnum.Vulnerability
        Dim objScanProfile As New NorbeVo.ScanProfile
        With objScanProfile
            If .Initialize(CurrentPath(Nothing, True), CurrentPath("SELLETOErrorLog.Log", True), "9.0") Then
                GetScanProfileType = .GetProfileType(strProfileName, ProfileType)
            End If
        End With
PROC_EXIT:
        objScanProfile = Nothing
        Exit Function
PROC_ERR:
        GetScanProfileType = False
        WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "GetScanProfileType")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Fills the tree with domains through either the ADApi path or
    ''' ADConnectionManager.GetADDomainsEX, chosen by EnumerationMode. Any other mode leaves the
    ''' tree untouched. AB_Forced clears existing nodes first, so without it the enumeration works
    ''' against the tree as it stands.
    ''' </summary>
    Public Sub FillTreeWithDomainsEX(ByRef ATTreeView As System.Windows.Forms.TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
        Dim ABaseNode As System.Windows.Forms.TreeNode = Nothing
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        ' Painting of the whole owning form is suspended during the bulk node insertion. The lock
        ' is released with LockWindowUpdate(0) near the end.
        mGlob.LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

        mGlob.Processing = True

        If AB_Forced Then
            ATTreeView.Nodes.Clear()
        End If

        ' The image list is attached before enumeration so the image keys assigned to new nodes
        ' can resolve.
        ATTreeView.ImageList = Me.img16by16
        If ADConnectionManager.EnumerationMode = ADEnumerationMode.ADApi Then
            AddDomainsToTree(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
        ElseIf ADConnectionManager.EnumerationMode = ADEnumerationMode.DirectoryEntry Then
            ADConnectionManager.GetADDomainsEX(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
        End If

        'ABWithRoot = True so expand the root node 
        If ABWithRoot Then
            If ABaseNode IsNot Nothing Then
                ABaseNode.Expand()
                'select the root node of the tree
                ATTreeView.SelectedNode = ABaseNode
            End If
        End If

        mGlob.Processing = False
        mGlob.LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Fills computers under a domain node. The ADApi mode delegates to
    ''' GetComputersInDomainexForShares, while DirectoryEntry first resolves binding options and
    ''' credentials. When enumeration reports a workgroup, the domain node is turned into a single
    ''' server node and isWorkGroup is set through ByRef.
    ''' </summary>
    Public Sub FillTreeWithComputersEXForShares(ByRef ATTreeView As System.Windows.Forms.TreeView, ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef isWorkGroup As Boolean, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        mGlob.LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        mGlob.Processing = True

        Dim bWorkGroup As Boolean = False

        If ADConnectionManager.EnumerationMode = ADEnumerationMode.ADApi Then
            GetComputersInDomainexForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf ADConnectionManager.EnumerationMode = ADEnumerationMode.DirectoryEntry Then
            Dim strDomainName As String = String.Empty
            ' The domain name comes from the node text only when both ABWithRoot is set and a node
            ' is given. Otherwise the explicit AStr_DomainName is used.
            If ABWithRoot And ANodeDomain IsNot Nothing Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If
            Dim bDC As Boolean = False
            If ADConnectionManager.GetBindingOptions(strDomainName, bDC, Nothing) = True Then

                Dim bIsLocalBinding As Boolean

                ' The shared credentials are blanked before GetBindingCredentials fills them, so
                ' values from an earlier domain are not reused when nothing is found.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                bIsLocalBinding = False
                ADConnectionManager.GetBindingCredentials(strDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bIsLocalBinding)
                ADConnectionManager.IsLocalBinding = bIsLocalBinding
                ' ShowStatusEnumeration1 is given the tree, node and options, and it reports
                ' through bWorkGroup whether the target is a workgroup rather than a domain.
                ADConnectionManager.ShowStatusEnumeration1("enumerateex", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, bWorkGroup)
                If bWorkGroup Then
                    ' This assumes the domain node has at least one child. Its first child is
                    ' removed and the node is retagged "server" with the unchecked1 image, so it
                    ' is then treated as a selectable machine.
                    ANodeDomain.Nodes(0).Remove()
                    ANodeDomain.ImageKey = "unchecked1"
                    ANodeDomain.SelectedImageKey = "unchecked1"
                    ANodeDomain.Tag = "server"
                    isWorkGroup = True
                Else

                    AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                End If
            Else
                ' When binding options cannot be resolved, the cached tblADServers rows for this
                ' domain in ARKMain.lst are removed before nodes are added again.
                mGlob.Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & mGlob.Quotes(strDomainName))
                AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' If the domain node ends up with the domainerror image, its first child is
                ' relabelled as a "no machines" entry with the computererror image. This requires
                ' that a first child exists.
                If ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If

        Else
            ' Modes other than ADApi and DirectoryEntry go straight to AddNodesForShares with the
            ' same error relabelling.
            AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            If ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If

        ' The owning form is re-enabled on every exit path, then the busy flag, paint lock and
        ' cursor are restored.
        ATTreeView.FindForm.Enabled = True
        mGlob.Processing = False
        mGlob.LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

End Class

End Namespace
