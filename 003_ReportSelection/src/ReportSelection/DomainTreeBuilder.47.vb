' Fills a TreeView with the domain controllers of one Windows domain, read from either the local
' ARKMain.lst database (BackEndDatabase 0, the MDB back end) or a SQL Server database
' (BackEndDatabase 1). FillTreeWithComputers_OnlyDC is the entry point: it locks painting of the
' form, sets the shared Processing flag and then picks a filler by
' ADConnectionManager.EnumerationMode. GetComputersInDomain_OnlyDC reads tblServers, first having
' the ARKInfo COM object fill that table when the domain has no rows. AddNodes_OnlyDC reads
' tblADServers instead. Both fillers work either under a domain node whose first child is a
' placeholder, or as top-level nodes of a cleared tree.
#Region " Imports "

Option Strict Off
Option Explicit On

Imports ARKWECommon

#End Region

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region " Declarations "

    'In our application we need to lock the Tree control while populating with Domains
    'SQL

#End Region

#Region " GetComputersInDomain_OnlyDC() "

    ''' <summary>
    ''' Lists the domain's DC rows from tblServers (MainDBtblServers on SQL) as tree nodes, filling
    ''' the table first if it holds nothing for the domain. The domain name comes from
    ''' ANodeDomain.Text when ABWithRoot is set and a node is given, otherwise from AStr_DomainName.
    ''' The result is set to True before any query and nothing sets it back, and the caller in this
    ''' module ignores it.
    ''' </summary>
    Public Function GetComputersInDomain_OnlyDC(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode,
                                                ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String,
                                                Optional ByRef AStr_DomainName As String = "",
                                                Optional ByRef ABWithRoot As Boolean = True) As Boolean

        ' Any runtime error jumps to the handler at the end, which logs it and resumes at
        ' ErrHandler so the recordsets and connections are still closed.
        On Error GoTo ErrorTrappedGetComputersInDomain_OnlyDC

        'Function return value
        Dim retVal As Boolean

        'VB changes the ByVal objects passed into this function.
        'Therefore we declare new one to hold output values.

        Dim objTempRS As Object = Nothing
        Dim objTempConn As Object = Nothing

        Dim objARKInfo As Object
        'Database ADO Connection Object
        Dim objSQLConnct As Object
        Dim rsSQLConnct As Object
        'The Query will be used in the Select

        Dim TempStr As String = String.Empty

        Dim TempNode As TreeNode
        Dim Tempimg As Short

        ' These two only hold the empty SQL recordset handed to ARKInfo; the cleanup at ErrHandler
        ' closes them only when they are not Nothing.
        objSQLConnct = Nothing
        rsSQLConnct = Nothing

        retVal = False

        Dim bUnknown As Boolean = False

        Dim strDomainName As String

        ' With ABWithRoot set but no node, this falls back to AStr_DomainName, so the top-level
        ' branch below is used.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            strDomainName = ANodeDomain.Text
        Else
            strDomainName = AStr_DomainName
        End If

        GetComputersInDomain_OnlyDC = True

        ' For BackEndDatabase 0 the base query is a shared constant; for 1 it is built from the
        ' SQL table prefix. Any other value leaves TempStr empty.
        If ADConnectionManager.BackEndDatabase = 0 Then
            TempStr = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            TempStr = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
        End If

        ' Single quotes in the domain name are doubled so they cannot end the SQL literal; for
        ' example O'Brien becomes O''Brien. The database argument is the ARKMain.lst path on MDB
        ' and the SQL database name on SQL Server.
        If Not HasData(TempStr & " where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName)) Then

            ' When the domain has no rows yet, the ARKInfo COM object is asked to enumerate the
            ' domain's computers and write them, logging its errors to ARKWEErrorLog.Log.
            objARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
            objARKInfo.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)

            If ADConnectionManager.BackEndDatabase = 0 Then
                objARKInfo.IsMDB = True
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                objARKInfo.IsMDB = False

                ' The condition 1=2 matches no rows, so this opens an empty recordset on
                ' MainDBtblServers that carries only the table's columns, and ARKInfo is given it
                ' to write through. If it cannot be opened the function leaves here with its
                ' result already True.
                If Not GetSQLRecordSet(objSQLConnct, rsSQLConnct, ADConnectionManager.GetSQLDBName, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where 1=2") Then
                    Exit Function
                End If
                objARKInfo.rsSQLConnct = rsSQLConnct
            End If

            ' On MDB the ARKMain.lst path is where ARKInfo writes; on SQL it writes through the
            ' recordset set above.
            objARKInfo.GetComputersInDomain(strDomainName, CurrentPath("ARKMain.lst", True), 0)

            ' The SQL objects are closed and set to Nothing here, so the checks at ErrHandler do
            ' not close them a second time.
            If ADConnectionManager.BackEndDatabase = 1 Then
                CloseRecordsetEx(rsSQLConnct)
                CloseDBConnectionEx(objSQLConnct)
                rsSQLConnct = Nothing
                objSQLConnct = Nothing
            End If
            objARKInfo = Nothing
        End If

        ' Only rows whose Server Type is DC are read, forward-only and read-only, since the loop
        ' below goes through them once without changing them.
        If ADConnectionManager.BackEndDatabase = 0 Then
            'Open the DB to work with
            objTempConn = CreateObject("ADODB.Connection")

            'Create the recordset used to extract/insert information
            objTempRS = CreateObject("ADODB.Recordset")

            'Open Connection with Server
            OpenConnection(objTempConn, CurrentPath("ARKMain.lst", True))

            'Open RecordSet
            OpenRecordSet(objTempRS, "Select * from tblServers where DomainName='" & Replace(strDomainName, "'", "''") & "' and [Server Type]='DC'", objTempConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)

        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            ' If the SQL connection fails, objTempRS stays Nothing and the EOF test below raises
            ' an error, which is logged and ends the fill.
            If OpenDBConnectionEx(objTempConn, ADConnectionManager.GetSQLDBName) Then
                mGlob.OpenRecordsetEx(objTempConn, objTempRS, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where DomainName='" & Replace(strDomainName, "'", "''") & "' and [Server Type]='DC'")
            End If
        End If

        Tempimg = 0 'Initialize variables
        ' In the node mode the caller must have placed a child under ANodeDomain, which is either
        ' relabelled as the empty-result message or removed before the hosts are added.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            If objTempRS.EOF Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                ' The placeholder child at index 0 is removed only when there are hosts to put in
                ' its place.
                ANodeDomain.Nodes.Item(0).Remove()

                Do While Not objTempRS.EOF
                    ' The node key is D plus domain, a backslash and host name, for example
                    ' DCORP\DC01 for host DC01 in domain CORP; both the image and the selected
                    ' image start as AStr_SelPict.
                    TempNode = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & objTempRS("Host Name").Value, objTempRS("Host Name").Value, AStr_SelPict, AStr_SelPict)

                    If ABWithSelectedPicture Then
                        TempNode.SelectedImageKey = "greencomputersel"
                    End If

                    objTempRS.MoveNext()
                Loop
            End If
        Else
            ' With no domain node, the whole tree is cleared and the hosts become its top-level
            ' nodes.
            ATree.Nodes.Clear()

            If objTempRS.EOF Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                Do While Not objTempRS.EOF
                    TempNode = ATree.Nodes.Add("D" & strDomainName & "\" & objTempRS("Host Name").Value, objTempRS("Host Name").Value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then
                        TempNode.SelectedImageKey = "greencomputersel"
                    End If
                    objTempRS.MoveNext()
                Loop
            End If
        End If

' Both the normal path and the error handler end here, so the closing below runs once either way.
ErrHandler:
        If ADConnectionManager.BackEndDatabase = 0 Then
            'Close the used Recordset
            CloseRecordset(objTempRS, True)

            'Close the used Connection
            CloseConnection(objTempConn)
        Else
            CloseRecordsetEx(objTempRS)
            CloseDBConnectionEx(objTempConn)
            If rsSQLConnct IsNot Nothing Then CloseRecordsetEx(rsSQLConnct)
            If objSQLConnct IsNot Nothing Then CloseDBConnectionEx(objSQLConnct)
        End If
        Exit Function

' The error is logged with the module name mGlob, then execution goes back to ErrHandler to close
' the objects.
ErrorTrappedGetComputersInDomain_OnlyDC:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain_OnlyDC")
        Resume ErrHandler

    End Function

#End Region

#Region " FillTreeWithComputers_OnlyDC() "

    ''' <summary>
    ''' Fills the tree with the domain's DCs while painting is locked and Processing is True; the
    ''' Finally block always re-enables the form, clears Processing, unlocks painting and restores
    ''' the cursor, even when a filler throws.
    ''' </summary>
    Public Sub FillTreeWithComputers_OnlyDC(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode,
                                            Optional ByRef ABWithSelectedPicture As Boolean = True,
                                            Optional ByRef AStr_SelPict As String = "greencomputer",
                                            Optional ByRef AStr_DomainName As String = "",
                                            Optional ByRef ABWithRoot As Boolean = True)


        'Set the wait cursor
        Cursor.Current = Cursors.WaitCursor

        ' The tree takes its images from the shared 16 by 16 list, so the keys used by the
        ' fillers, such as greencomputer and domainerror, must exist in that list.
        ATTreeView.ImageList = My.Forms.frmImageList.img16by16
        ATTreeView.Refresh()

        'Prevent flickering
        LockWindowUpdate(ATTreeView.FindForm().Handle.ToInt32())
        ' LockWindowUpdate is called before this Try, so the Finally block that unlocks it only
        ' covers the work after it.
        Try

        'Set the processing flag to know we are populating the tree
        Processing = True

        ' Mode 0 reads tblServers; mode 1 and any other value read tblADServers through
        ' AddNodes_OnlyDC.
        If ADConnectionManager.EnumerationMode = 0 Then         'Use supplied browser
            GetComputersInDomain_OnlyDC(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

        ElseIf ADConnectionManager.EnumerationMode = 1 Then     'Use Windows API. New from version 5.0.

            Dim TempStr_DomainName As String = String.Empty

            ' The domain name is taken the same way as in the fillers, so the credential lookup
            ' and the later table query use the same name.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                TempStr_DomainName = ANodeDomain.Text
            Else
                TempStr_DomainName = AStr_DomainName
            End If

            Dim TempStr As String = String.Empty

            ' On SQL the tblADServers table name gets a MainDB part after the table prefix,
            ' matching MainDBtblADServers, the table that AddNodes_OnlyDC reads.
            If ADConnectionManager.BackEndDatabase = 1 Then
                TempStr = "MainDB"
            End If

            ' GetBindingOptions decides the branch. When it returns True, stored credentials for
            ' the domain are looked up and an enumeration is run before the table is read.
            If ADConnectionManager.GetBindingOptions(TempStr_DomainName) Then  'Credentials of the current logon user can be used.

                ' The credentials are cleared first so that values left from a previous domain are
                ' not reused if GetBindingCredentials sets nothing.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty

                Dim bIsLocal As Boolean = False
                ADConnectionManager.GetBindingCredentials(TempStr_DomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bIsLocal)

                ADConnectionManager.IsLocalBinding = bIsLocal

                ' The enumeration runs before AddNodes_OnlyDC, so the tree is built from whatever
                ' the enumeration has left in tblADServers.
                ADConnectionManager.ShowStatusEnumeration1("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                AddNodes_OnlyDC(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            Else
                ' Otherwise, Zap or ZapSQLTable is called on tblADServers with a filter on this
                ' domain before AddNodes_OnlyDC reads that same table.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(TempStr_DomainName))
                Else
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & TempStr & "tblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Quotes(TempStr_DomainName))
                End If

                AddNodes_OnlyDC(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                ' Without a node, AddNodes_OnlyDC has already shown the message at the top level.
                If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If

        Else    'Use Legacy method of calling getservers

            ' The legacy mode reads tblADServers as it stands, without running any enumeration
            ' first.
            AddNodes_OnlyDC(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            ' The same relabelling as in mode 1 is applied when the domain node shows the error
            ' icon after the fill.
            If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If

        Finally
        'Enable the form again
        ATTreeView.FindForm().Enabled = True
        ' The shared Processing flag is cleared even when a filler throws, so the flag does not
        ' stay set after a failed fill.
        Processing = False

        'Reset the lock that prevents flickering
        LockWindowUpdate(0)

        'Reset the Cursor
        Cursor.Current = Cursors.Default
        End Try

    End Sub

#End Region

#Region " AddNodes_OnlyDC() "

    ''' <summary>
    ''' Lists the domain's DC rows from tblADServers (MainDBtblADServers on SQL) as tree nodes,
    ''' using the same two node layouts and key format as GetComputersInDomain_OnlyDC. Unlike that
    ''' function, it never fills the table itself.
    ''' </summary>
    Public Sub AddNodes_OnlyDC(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode,
                                ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String,
                                Optional ByRef AStr_DomainName As String = "",
                                Optional ByRef ABWithRoot As Boolean = True)


        ' New recordset definition
        Dim objTempRS As Object = Nothing

        Dim objTempConn As Object = Nothing
        Dim objTempNode As TreeNode
        'Temporary image
        Dim objTempImg As Short
        ' bIsOpen records whether the connection opened and bIsOpened whether the recordset did;
        ' if the connection fails, no query is run and the tree is left untouched.
        Dim bIsOpen As Boolean = False

        Dim bIsOpened As Boolean = False

        Dim TempStr_DomainName As String = String.Empty

        Try

            ' The domain name comes from the node text in node mode, otherwise from
            ' AStr_DomainName, exactly as in the other two methods.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                TempStr_DomainName = ANodeDomain.Text
            Else
                TempStr_DomainName = AStr_DomainName
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                objTempConn = CreateObject("ADODB.Connection")

                'Create the recordset used to extract/insert information
                objTempRS = CreateObject("ADODB.Recordset")

                bIsOpen = OpenConnection(objTempConn, CurrentPath("ARKMain.lst", True))
            Else
                bIsOpen = OpenDBConnectionEx(objTempConn, ADConnectionManager.GetSQLDBName)
            End If

            ' The recordset is closed only inside this block, where the connection opened; the
            ' connection close below runs either way.
            If bIsOpen Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    bIsOpened = OpenRecordSet(objTempRS, "Select * from tblADServers where DomainName='" & Replace(TempStr_DomainName, "'", "''") & "' and [Server Type]='DC'", objTempConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                Else
                    bIsOpened = mGlob.OpenRecordsetEx(objTempConn, objTempRS, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where DomainName='" & Replace(TempStr_DomainName, "'", "''") & "' and [Server Type]='DC'")
                End If
                ' If the query fails, the tree is not changed and the method goes on to close the
                ' objects.
                If bIsOpened Then
                    'Initialize variable
                    objTempImg = 0
                    If ABWithRoot And Not ANodeDomain Is Nothing Then
                        If objTempRS.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' Removing the placeholder at index 0 assumes the caller added exactly
                            ' one child before the fill.
                            ANodeDomain.Nodes.Item(0).Remove()

                            Do While Not objTempRS.EOF
                                objTempNode = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & objTempRS("Host Name").Value, objTempRS("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                If ABWithSelectedPicture Then
                                    objTempNode.SelectedImageKey = "greencomputersel"
                                End If
                                objTempRS.MoveNext()
                            Loop
                        End If
                    Else
                        ATree.Nodes.Clear()

                        If objTempRS.EOF Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            Do While Not objTempRS.EOF
                                ' Top-level keys use the resolved domain name rather than a node's
                                ' text, so both modes give keys such as DCORP\DC01.
                                objTempNode = ATree.Nodes.Add("D" & TempStr_DomainName & "\" & objTempRS("Host Name").Value, objTempRS("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                If ABWithSelectedPicture Then
                                    objTempNode.SelectedImageKey = "greencomputersel"
                                End If
                                objTempRS.MoveNext()
                            Loop
                        End If
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objTempRS, True)
                Else
                    CloseRecordsetEx(objTempRS)
                End If
            End If
            ' The connection is closed on each normal path; the back-end type picks the matching
            ' close routine.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objTempConn)
            Else
                CloseDBConnectionEx(objTempConn)
            End If

        Catch ex As Exception
            ' Any exception ends the fill and is logged, leaving the tree as far as it got.
            ' The objects are closed and released here.
            WriteToLog(Err.Number, ex.Message, "mGlob", "AddNodes_OnlyDC")
            ' The checks for Nothing keep the cleanup from using objects that were never created,
            ' for example when the error occurs before CreateObject.
            If objTempRS IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then CloseRecordset(objTempRS, True) Else CloseRecordsetEx(objTempRS)
                objTempRS = Nothing
            End If
            If objTempConn IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then CloseConnection(objTempConn) Else CloseDBConnectionEx(objTempConn)
                objTempConn = Nothing
            End If
        Finally
        End Try

    End Sub

#End Region

End Module
End Namespace
