' Saves the report and host schedule choices made on this form into the tblSchedules table of the
' TempScheduleInfo store, and reports whether the enterprise tree has a checked server-type node.
' Both save routines open one connection to either the MDB or the SQL back end. For each top-level
' node of the source tree, they clear that tab's rows, store its host input option, and add one
' row per destination node through an empty recordset. The recordset is closed after each tab and
' the connection at the end. The server check walks tvwEnterprise only when _dirty is set;
' otherwise it relies on _checkedNodeCount.
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager
Imports ReportSelection.MainModule
Imports ReportSelection.DomainTreeBuilder
Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each source node name becomes the STab key. The Domains-Trust tab is rewritten only when
    ''' ValidateDomainTrustSelection allows it. Destination nodes are stored by host name, taken
    ''' from the node Text or from the Name up to its first backslash.
    ''' </summary>
    Private Sub SaveApplyToReportsSchedules(ByRef TvVObjectSource As Object, ByRef ObjectDestination As Object, ByRef boolEnableNewSchedule As Boolean, ByRef intRepInputOption As ReportSelection.AppConstants.HostInputOption2, Optional ByVal strHostName As String = "", Optional ByVal enumHostType As ReportSelection.AppConstants.ScanProfileType2 = ReportSelection.AppConstants.ScanProfileType2.spTypeUnknown)
        Dim rsSchedule As Object = Nothing
        Dim cnSchedule As Object = Nothing
        Dim i, j As Short
        Dim strSven As String
        Dim strTemp As String
        Dim bolOpenSchedule As Boolean
        Dim blnOpenRecordset As Boolean
        Dim blnNewDb As Boolean
        ' Passed as the Execute options argument; 128 is ADO's adExecuteNoRecords, so the DELETE
        ' returns no recordset.
        Const c_Options As Short = 128

        bolOpenSchedule = False
        blnOpenRecordset = False
        Dim strrtablename As String = String.Empty
        ' Evaluated once before the loop and used only to decide whether the Domains-Trust tab is
        ' cleared and refilled.
        blnNewDb = ValidateDomainTrustSelection(tvwApplyToReports, gobjReportInfo.IsDomainReport)
        If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            cnSchedule = CreateObject("ADODB.Connection")
            ' With MDB, strrtablename stays empty, so the table name is built from
            ' GetSQLTablesName and "tblSchedules" alone.
            bolOpenSchedule = OpenConnection(cnSchedule, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            bolOpenSchedule = OpenDBConnectionEx(cnSchedule, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strrtablename = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        ' If the connection cannot be opened, nothing is deleted or written and the caller gets no
        ' signal.
        If bolOpenSchedule = True Then
            For j = 0 To TvVObjectSource.Nodes.Count - 1
                strTemp = TvVObjectSource.Nodes(j).Name

                Dim bChatReports As Boolean = True
                ' For every other tab bChatReports stays True, so its old rows are always
                ' replaced.
                If strTemp = "Domains-Trust" Then
                    bChatReports = blnNewDb
                End If
                If bChatReports = True Then
                    cnSchedule.Execute("Delete from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strrtablename & "tblSchedules] where [STab] = " & Quotes(strTemp), , c_Options)
                End If
                Dim strNode As String = Nothing
                ' Runs for every tab, even when bChatReports is False and no schedule rows will be
                ' written for it.
                SaveReportHostInputOption(strTemp, strNode, True, intRepInputOption, strHostName, enumHostType)

                If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                    rsSchedule = CreateObject("ADODB.Recordset")
                    ' The where 1=2 filter returns no rows; the recordset exists only to give
                    ' AddNew the table's columns.
                    blnOpenRecordset = OpenRecordSet(rsSchedule, "Select * from tblSchedules where 1=2", cnSchedule, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                    blnOpenRecordset = OpenRecordsetEx(cnSchedule, rsSchedule, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strrtablename & "tblSchedules] where 1=2")
                End If
                If blnOpenRecordset = True Then
                    For i = 0 To ObjectDestination.Nodes.Count - 1
                        ' A name without a backslash means the node Text is the host name.
                        If InStr(ObjectDestination.Nodes(i).Name, "\") = 0 Then
                            strSven = ObjectDestination.Nodes(i).Text
                        Else
                            ' This skips the first character and stops before the first backslash.
                            ' For example, Name "xHOST\share" has InStr 6, so Mid(Name, 2, 4)
                            ' gives "HOST".
                            strSven = Mid(ObjectDestination.Nodes(i).Name, 2, InStr(ObjectDestination.Nodes(i).Name, "\") - 2)
                        End If
                        If bChatReports = True Then
                            ' Empty names and the placeholder text (compared case-insensitively)
                            ' never produce a row.
                            If Not ISEmpty(strSven) And
                                strSven.ToLower <> "No Servers/Workstations found".ToLower Then
                                rsSchedule.AddNew()
                                If boolEnableNewSchedule Then
                                    rsSchedule("Src Name") = strSven
                                    ' RLevel is the STab text before its first hyphen. For
                                    ' example, "Domains-Trust" gives "Domains".
                                    rsSchedule("RLevel") = Mid(strTemp, 1, InStr(strTemp, "-") - 1)
                                    rsSchedule("STab") = strTemp
                                    rsSchedule("Host Input Option") = intRepInputOption
                                Else
                                    rsSchedule("Src Name") = strSven
                                    rsSchedule("RLevel") = "Reports"
                                    rsSchedule("STab") = strTemp
                                    rsSchedule("Option") = "Selected"
                                End If
                                rsSchedule.Update()
                            End If
                        End If
                    Next i
                    If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                        ' The recordset is closed after each tab because a new one is opened for
                        ' the next tab.
                        CloseRecordset(rsSchedule, True)
                    Else
                        CloseRecordsetEx(rsSchedule)
                    End If
                End If
            Next j
            If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(cnSchedule)
            Else
                CloseDBConnectionEx(cnSchedule)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like SaveApplyToReportsSchedules, except that every tab is cleared unconditionally and
    ''' Src Name holds the full destination node Name rather than an extracted host name.
    ''' </summary>
    Private Sub SaveEnterpriseSchedules(ByRef TvVObjectSource As Object, ByRef ObjectDestination As Object, ByRef boolEnableNewSchedule As Boolean, ByRef intRepInputOption As ReportSelection.AppConstants.HostInputOption2, Optional ByVal strHostname As String = "", Optional ByVal enumHostType As ReportSelection.AppConstants.ScanProfileType2 = ReportSelection.AppConstants.ScanProfileType2.spTypeUnknown)
        Dim rsSchedule As Object = Nothing
        Dim cnSchedule As Object = Nothing
        Dim i, j As Short
        Dim strSven As String
        Dim strStab As String
        Dim bolOpenSchedule As Boolean
        Dim blnOpenRecordset As Boolean
        Const c_Options As Short = 128

        bolOpenSchedule = False
        blnOpenRecordset = False
        Dim strRTableName As String = String.Empty
        If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
            cnSchedule = CreateObject("ADODB.Connection")
            bolOpenSchedule = OpenConnection(cnSchedule, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            bolOpenSchedule = OpenDBConnectionEx(cnSchedule, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strRTableName = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        If bolOpenSchedule = True Then
            For j = 0 To TvVObjectSource.Nodes.Count - 1
                strStab = TvVObjectSource.Nodes(j).Name
                ' Clearing before inserting makes repeated saves replace a tab's rows rather than
                ' duplicate them.
                cnSchedule.Execute("Delete from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strRTableName & "tblSchedules] where [STab] = " & Quotes(strStab), , c_Options)
                Dim strSrcNode As String = Nothing
                SaveReportHostInputOption(strStab, strSrcNode, True, intRepInputOption, strHostname, enumHostType)

                If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                    rsSchedule = CreateObject("ADODB.Recordset")
                    blnOpenRecordset = OpenRecordSet(rsSchedule, "Select * from tblSchedules where 1=2", cnSchedule, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                    blnOpenRecordset = OpenRecordsetEx(cnSchedule, rsSchedule, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strRTableName & "tblSchedules] where 1=2")
                End If
                If blnOpenRecordset = True Then
                    For i = 0 To ObjectDestination.Nodes.Count - 1
                        Dim strTemp As String = Nothing
                        ' The whole Name, including any backslash part, is what gets stored in Src
                        ' Name and checked against empty and the placeholder.
                        strTemp = ObjectDestination.Nodes(i).Name
                        strSven = Mid(strTemp, InStr(strTemp, "\") + 1)
                        If Not ISEmpty(strTemp) And
                                strTemp.ToLower <> "No Servers/Workstations found".ToLower Then
                            rsSchedule.AddNew()
                            If boolEnableNewSchedule Then
                                rsSchedule("Src Name") = strTemp
                                ' Same rule as the other save routine: the level is the text
                                ' before the first hyphen of the tab name.
                                rsSchedule("RLevel") = Mid(strStab, 1, InStr(strStab, "-") - 1)
                                rsSchedule("STab") = strStab
                                rsSchedule("Host Input Option") = intRepInputOption
                            Else
                                rsSchedule("Src Name") = strTemp
                                rsSchedule("RLevel") = "Reports"
                                rsSchedule("STab") = strStab
                                rsSchedule("Option") = "Selected"
                            End If
                            rsSchedule.Update()
                        End If
                    Next i
                    If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(rsSchedule, True)
                    Else
                        CloseRecordsetEx(rsSchedule)
                    End If
                End If
            Next j
            If BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(cnSchedule)
            Else
                CloseDBConnectionEx(cnSchedule)
            End If
        End If

    End Sub

    ''' <summary>
    ''' When _dirty is set, the tree is scanned depth-first. A node qualifies if its ImageKey is
    ''' "checked1" and its Tag is server, scanserver, rootscan or begins with the marker prefix.
    ''' When _dirty is not set, the cached count decides.
    ''' </summary>
    Private Function HasCheckedServerNode() As Boolean
        If _dirty Then
            Dim tagg As String = Nothing
            Dim trVnode As TreeNode = Nothing
            For Each trVnode In tvwEnterprise.Nodes
                tagg = trVnode.Tag
                If trVnode.ImageKey = "checked1" AndAlso (trVnode.Tag = "server" Or
                    trVnode.Tag = "scanserver" Or trVnode.Tag = "rootscan" Or tagg.StartsWith("*$^&@")) Then
                    Return True
                End If
                ' The function's own return variable is passed ByRef, so the recursive search sets
                ' the result directly.
                FindCheckedServerNode(trVnode, HasCheckedServerNode)
                If HasCheckedServerNode = True Then
                    Return True
                End If
            Next
        Else
            ' Only a count of exactly 1 returns True. Any other count falls through and returns
            ' the default False.
            If _checkedNodeCount = 1 Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Depth-first search that sets the ByRef flag on the first qualifying node. It does not
    ''' descend below a node that itself qualifies.
    ''' </summary>
    Private Sub FindCheckedServerNode(ByVal trVnode As TreeNode, ByRef IsCheckedTVandhasNode As Boolean)
        Dim tagg As String = Nothing
        tagg = trVnode.Tag
        If trVnode.ImageKey = "checked1" AndAlso (trVnode.Tag = "server" Or trVnode.Tag = "scanserver" Or
             trVnode.Tag = "rootscan" Or tagg.StartsWith("*$^&@")) Then
            IsCheckedTVandhasNode = True
        Else
            Dim trVCNode As TreeNode = Nothing
            For Each trVCNode In trVnode.Nodes
                ' Stops the loop as soon as a child subtree has set the flag, so the remaining
                ' siblings are not visited.
                FindCheckedServerNode(trVCNode, IsCheckedTVandhasNode)
                If IsCheckedTVandhasNode = True Then Exit Sub
            Next
        End If
    End Sub

End Class
End Namespace
