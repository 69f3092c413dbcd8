' Saves the report choices made on the wizard into the report configuration table, so each checked
' criterion, detail and domain or server becomes one row tagged with the report ID and the All
' Domains flag. The method opens a connection and a recordset through the ADO helpers for back end
' 0, or the SQL helpers for back end 1. It then reuses the recordset's SELECT text as the base of
' an existence query before each insert, so a value already stored for that report and flag is not
' added again. Both objects are closed at the end.
Imports SELLETOCommon

Namespace ReportSelection
    Partial Friend Class ReportWizardForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' ReportId must be "Report" followed by a number that fits in a Short, because it is
        ''' parsed below. blnStatus set to True also saves the criteria and detail trees. When
        ''' strCriteria2 is omitted, the domain and server tree is read; when it is given, its array
        ''' entries are saved instead.
        ''' </summary>
        Private Sub SaveReportSelections(ByRef ReportId As String, ByRef blnStatus As Boolean, Optional ByRef strCriteria2 As Object = Nothing)

            Dim tvwDetail As TreeView
            Dim objConReporting As Object
            Dim rsConfigTable As Object
            Dim i, intRID As Short
            Dim j As Short
            Dim nodX1 As TreeNode
            Dim blnReportingConStatus As Boolean
            Dim strReportingDBName As String

            objConReporting = Nothing
            rsConfigTable = Nothing
            blnReportingConStatus = False
            strReportingDBName = String.Empty
            ' Back end 0 opens an ADODB connection to the database that the data handler maps to
            ' "Reports". Back end 1 opens the SQL database. Any other value leaves the status
            ' False, so nothing is written.
            If ADConnectionManager.BackEndDatabase = 0 Then
                objConReporting = CreateObject("ADODB.Connection")

                strReportingDBName = GObj_DataHandler.DbName("Reports")

                blnReportingConStatus = mGlob.OpenConnection(objConReporting, strReportingDBName)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strReportingDBName = ADConnectionManager.GetSQLDBName()
                If mGlob.OpenDBConnectionEx(objConReporting, strReportingDBName) Then
                    blnReportingConStatus = True
                End If
            End If

            ' If the connection fails, the whole save is skipped silently, and no error is
            ' returned to the caller.
            If blnReportingConStatus Then
                Dim nodChild As TreeNode
                Dim nodTopLevelChild As TreeNode

                Dim strTempSQL As String = String.Empty

                ' strTempSQL is kept after the recordset opens because every duplicate check below
                ' appends a WHERE clause to it. The SQL path prefixes the table name with the
                ' configured table prefix.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    rsConfigTable = CreateObject("ADODB.Recordset")
                    strTempSQL = "select * from tblReportConfig"
                    mGlob.OpenRecordSet(rsConfigTable, strTempSQL, objConReporting, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    strTempSQL = "select * from [" & ADConnectionManager.GetSQLTablesName() & "BRtblReportConfig]"
                    mGlob.OpenRecordsetEx(objConReporting, rsConfigTable, strTempSQL)
                End If

                If blnStatus = True Then
                    ' Only the root level of tvwCriteria1 is scanned. Each checked node's text is
                    ' stored in the Name column.
                    For i = 0 To CShort(tvwCriteria1.Nodes.Count - 1)
                        If tvwCriteria1.Nodes(i).Checked = True Then
                            ' Quotes are doubled so that names containing apostrophes still form
                            ' valid SQL. The Boolean flag is inserted in its CStr form.
                            If Not (mGlob.HasData(strTempSQL & " Where Name= '" & Replace(tvwCriteria1.Nodes(i).Text, "'", "''") & "' And ReportID= '" & Replace(ReportId, "'", "''") & "' And [All Domains]= " & CStr(blnAllDomains), strReportingDBName)) Then
                                rsConfigTable.AddNew()
                                rsConfigTable("Name") = tvwCriteria1.Nodes(i).Text
                                rsConfigTable("ReportID") = ReportId
                                rsConfigTable("All Domains") = blnAllDomains
                                rsConfigTable.Update()
                            End If
                        End If
                    Next i

                    ' The numeric part of the ID picks the detail tree. For example, "Report12"
                    ' gives 12, which selects tvwCriteria2, and "Report105" gives 105, which
                    ' selects tvwAccounts.
                    intRID = CShort(Replace(ReportId, "Report", ""))
                    If intRID < 100 Then
                        tvwDetail = tvwCriteria2
                    Else
                        tvwDetail = tvwAccounts
                    End If

                    Dim strDetail As String
                    For i = 0 To CShort(tvwDetail.Nodes.Count - 1)
                        If tvwDetail.Nodes(i).Checked = True Then
                            strDetail = String.Empty

                            If intRID < 100 Then
                                strDetail = tvwDetail.Nodes(i).Text
                            Else
                                If tvwDetail.Nodes(i).Tag = "" Then
                                    strDetail = tvwDetail.Nodes(i).Text
                                Else
                                    strDetail = Mid(tvwDetail.Nodes(i).Text, InStr(tvwDetail.Nodes(i).Text, "\") + 1)
                                End If
                            End If

                            If Not (mGlob.HasData(strTempSQL & " Where Detail= '" & Replace(strDetail, "'", "''") & "' And ReportID= '" & Replace(ReportId, "'", "''") & "' And [All Domains]= " & CStr(blnAllDomains), strReportingDBName)) Then
                                rsConfigTable.AddNew()
                                ' The Detail value is recomputed here with the same rules as
                                ' strDetail, so the value stored matches the value that was
                                ' checked for duplicates.
                                If intRID < 100 Then
                                    rsConfigTable("Detail") = tvwDetail.Nodes(i).Text
                                Else
                                    If tvwDetail.Nodes(i).Tag = "" Then
                                        rsConfigTable("Detail") = tvwDetail.Nodes(i).Text
                                    Else
                                        rsConfigTable("Detail") = Mid(tvwDetail.Nodes(i).Text, InStr(tvwDetail.Nodes(i).Text, "\") + 1)
                                    End If
                                End If

                                rsConfigTable("ReportID") = ReportId
                                rsConfigTable("All Domains") = blnAllDomains
                                rsConfigTable.Update()
                            End If
                        End If
                    Next i
                End If

                ' With no array given, the tree is walked by FirstNode and NextNode links. It
                ' starts at the first root node, which must exist.
                If IsNothing(strCriteria2) = True Then
                    nodTopLevelChild = tvwDomServers.Nodes(0)
                    Do While Not (nodTopLevelChild Is Nothing)
                        nodChild = nodTopLevelChild.FirstNode
                        ' A checked top-level node stores only its own text, and its children are
                        ' not visited. This keeps a whole group from being saved alongside its
                        ' members.
                        If nodTopLevelChild.Checked = True Then
                            If Not (mGlob.HasData(strTempSQL & " Where Detail1= '" & Replace(nodTopLevelChild.Text, "'", "''") & "' And ReportID= '" & Replace(ReportId, "'", "''") & "' And [All Domains]= " & CStr(blnAllDomains), strReportingDBName)) Then
                                rsConfigTable.AddNew()
                                rsConfigTable("Detail1") = nodTopLevelChild.Text
                                rsConfigTable("ReportID") = ReportId
                                rsConfigTable("All Domains") = blnAllDomains
                                rsConfigTable.Update()
                            End If
                        Else
                            Do While Not (nodChild Is Nothing)
                                If nodChild.Checked = True Then
                                    If Not (mGlob.HasData(strTempSQL & " Where Detail1= '" & Replace(nodChild.Text, "'", "''") & "' And ReportID= '" & Replace(ReportId, "'", "''") & "' And [All Domains]= " & CStr(blnAllDomains), strReportingDBName)) Then
                                        rsConfigTable.AddNew()
                                        rsConfigTable("Detail1") = nodChild.Text
                                        rsConfigTable("ReportID") = ReportId
                                        rsConfigTable("All Domains") = blnAllDomains
                                        rsConfigTable.Update()
                                    End If
                                End If
                                ' Only grandchildren are included below the second level. Deeper
                                ' descendants are never read.
                                If nodChild.Nodes.Count > 0 Then
                                    For Each nodX1 In nodChild.Nodes
                                        If nodX1.Checked = True Then
                                            If Not (mGlob.HasData(strTempSQL & " Where Detail1= '" & Replace(nodX1.Text, "'", "''") & "' And ReportID= '" & Replace(ReportId, "'", "''") & "' And [All Domains]= " & CStr(blnAllDomains), strReportingDBName)) Then
                                                rsConfigTable.AddNew()
                                                rsConfigTable("Detail1") = nodX1.Text
                                                rsConfigTable("ReportID") = ReportId
                                                rsConfigTable("All Domains") = blnAllDomains
                                                rsConfigTable.Update()
                                            End If
                                        End If
                                    Next
                                End If
                                nodChild = nodChild.NextNode
                            Loop
                        End If
                        nodTopLevelChild = nodTopLevelChild.NextNode
                    Loop
                Else
                    ' Array entries that are empty strings are skipped. All backslashes are
                    ' removed before the check and the insert, so "\\SRV1" becomes "SRV1".
                    For j = 0 To CShort(UBound(strCriteria2))
                        If strCriteria2(j) <> "" Then
                            If Not (mGlob.HasData(strTempSQL & " Where Detail1= '" & Replace(Replace(strCriteria2(j), "\", ""), "'", "''") & "' And ReportID= '" & Replace(ReportId, "'", "''") & "' And [All Domains]= " & CStr(blnAllDomains), strReportingDBName)) Then
                                rsConfigTable.AddNew()
                                rsConfigTable("Detail1") = Replace(strCriteria2(j), "\", "")
                                rsConfigTable("ReportID") = ReportId
                                rsConfigTable("All Domains") = blnAllDomains
                                rsConfigTable.Update()
                            End If
                        End If
                    Next
                End If

                ' Each close call matches the helper family that opened the objects. If back end 0
                ' objects were closed with the SQL helpers, or the reverse, the open objects would
                ' not match.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseRecordset(rsConfigTable, True)
                    mGlob.CloseConnection(objConReporting)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    mGlob.CloseRecordsetEx(rsConfigTable)
                    mGlob.CloseDBConnectionEx(objConReporting)
                End If
            End If

        End Sub

    End Class
End Namespace
