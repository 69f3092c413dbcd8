' Stores report host-input and host-list settings in a reports or search database, and keeps each
' main item's checked sub-items in XML files in the application folder. The database methods pick
' a database from the backend type (0 is the file database, otherwise SQL Server) and from whether
' the report is a search report, build a bracketed table name, and delete the rows for one report
' name. The save methods write one row per main item into ReferenceSelecteddetails.xml: the main
' item, a count, then that many sub-item values. The Get methods read those rows back using the
' count, and the SelectPreviousItems methods tick matching ListView items. Most methods swallow
' exceptions, so a failure leaves outputs empty or partly filled rather than raising an error.
Imports SELLETOCommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Always deletes every stored host-input row for the report first, then writes a new row only
    ''' when the option is HostInputOptionFromScanProfile. Any other option therefore leaves the
    ''' report with no stored row. Search reports are keyed by strSearchReportName instead of
    ''' strReportName.
    ''' </summary>
    Public Sub SavePermissionReportHostInputOption(ByRef strReportName As String, ByRef ReportHostInputOption As AppConstants.HostInputOption2, ByRef strProfileName As String, ByRef ScanProfileType As AppConstants.ScanProfileType2, ByVal Stepno As Integer, Optional ByVal IsSearchReport As Boolean = False, Optional ByVal strSearchReportName As String = Nothing)

        ''===========================================================================================================
        '' Routine Name                         : SavePermissionReportHostInputOption
        '' Functionality                        : To save the host input option that user choose from the
        ''                                        permission view
        '' Inputs                               : strReportName      -- Name of the report user selected
        ''                                        ReportHostInputOption -- Host input option user selected
        ''                                        strProfileName      -- Profile name that user selected
        ''                                        ScanProfileType     -- What kind of profile user selected
        ''==========================================================================================================

        Dim strTableName As String
        Dim strSQLDbName As String

        Dim strSQLQuery As String
        ' Stays empty on the file database, so the table name there has no resource segment.
        Dim strResource As String = String.Empty

        If (ADConnectionManager.BackEndDatabase = 0) Then '' If it is MDB
            If Not IsSearchReport Then
                strSQLDbName = GObj_DataHandler.DbName("Reports")
            Else
                strSQLDbName = GObj_DataHandler.DbName(POWER_SEARCH)
            End If
        Else '' If it SQL SERVER Database
            If Not IsSearchReport Then
                strSQLDbName = GObj_DataHandler.SingleSQLDbName("Reports")
                strResource = GObj_DataHandler.GetTableResName("Reports")
            Else
                strSQLDbName = GObj_DataHandler.SingleSQLDbName(POWER_SEARCH)
                strResource = GObj_DataHandler.GetTableResName(POWER_SEARCH)
            End If
        End If

        ' For a table prefix P and resource part R, the name becomes
        ' [PRtblReportHostInputSettings]; on the file database it is
        ' [PtblReportHostInputSettings].
        strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strResource & "tblReportHostInputSettings" & "]"

        '' To remove all the  values which we have in the configuration table for this report

        If (Not IsSearchReport) Then
            ' Normal reports are matched on the [Report Name] column, search reports on the
            ' [TaskName] column, so the same table holds both kinds under different keys.
            strSQLQuery = "[Report Name] = " & Quotes(strReportName)
        Else
            strSQLQuery = "[TaskName] = " & Quotes(strSearchReportName)
        End If
        strSQLQuery = strSQLQuery

        If (ADConnectionManager.BackEndDatabase = 0) Then  '' If the back end database is MS-Access
            ' Both delete helpers take the same table, database and filter; only the backend
            ' decides which one runs.
            Zap(strTableName, strSQLDbName, strSQLQuery)
        Else  '' If the back end database is SQL Server
            ZapSQLTable(strTableName, strSQLDbName, strSQLQuery)
        End If

        '' only if user selected as given in the profile, need to save to db
        If (ReportHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile) Then
            ' strSearchReportName is passed through even for normal reports, where it is Nothing
            ' unless the caller supplied it.
            SetPermissionReportHostInputOption(strReportName, ReportHostInputOption, strProfileName, ScanProfileType, strSearchReportName)
        End If

    End Sub

    ''' <summary>
    ''' Chooses the search database when the report name equals REPORT_ID, otherwise the reports
    ''' database, then deletes all host-input rows whose [Report Name] matches. Backend values other
    ''' than 0 and 1 select a database but delete nothing. Errors are logged, not rethrown, so
    ''' callers cannot tell whether the delete happened.
    ''' </summary>
    Public Sub ResetPermissionreportScanprofileSettings(ByVal strReportName As String)

        ''=========================================================================================
        ''        Routine Name : ResetPermissionreportScanprofileSettings
        ''        Input        : strReportName
        ''        Functionality: It removes the host input settings saved for the report
        ''=========================================================================================

        Dim strTableName As String
        Dim strSQLDbName As String

        Dim strSQLQuery As String
        Dim strResource As String = String.Empty

        strSQLDbName = String.Empty : strSQLQuery = String.Empty
        Dim strHostsSelected As String = String.Empty

        Try
            ' The REPORT_ID comparison stands in for the IsSearchReport flag used by
            ' SavePermissionReportHostInputOption.
            If (ADConnectionManager.BackEndDatabase = 0) Then '' If it is MDB
                If (strReportName = REPORT_ID) Then
                    strSQLDbName = GObj_DataHandler.DbName(POWER_SEARCH)
                Else
                    strSQLDbName = GObj_DataHandler.DbName("Reports")
                End If
            Else '' If it SQL SERVER Database
                If (strReportName = REPORT_ID) Then
                    strSQLDbName = GObj_DataHandler.SingleSQLDbName(POWER_SEARCH)
                    strResource = GObj_DataHandler.GetTableResName(POWER_SEARCH)
                Else
                    strSQLDbName = GObj_DataHandler.SingleSQLDbName("Reports")
                    strResource = GObj_DataHandler.GetTableResName("Reports")
                End If
            End If

            strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strResource & "tblReportHostInputSettings" & "]"

            '' To remove all the  values which we have in the configuration table for this report

            strSQLQuery = "[Report Name] = " & Quotes(strReportName)
            ' Only backend 0 and backend 1 reach a delete; any other value falls through without
            ' touching the table.
            If (ADConnectionManager.BackEndDatabase = 0) Then  '' If the back end database is MS-Access
                Zap(strTableName, strSQLDbName, strSQLQuery)
            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then  '' If the back end database is SQL Server
                If (strReportName = REPORT_ID) Then
                    ' On SQL Server, both branches delete in the database returned by GetSQLDBName
                    ' rather than in strSQLDbName; the resource part chosen above still shapes the
                    ' table name.
                    ZapSQLTable(strTableName, ADConnectionManager.GetSQLDBName(), strSQLQuery)
                Else
                    ZapSQLTable(strTableName, ADConnectionManager.GetSQLDBName(), strSQLQuery)
                End If
            End If

        Catch ex As Exception
            ' WriteToLog receives the Err number and description, not the caught exception object.
            WriteToLog(Err.Number, Err.Description, "mGlob", "ResetPermissionreportScanprofileSettings")
        End Try

    End Sub

    ''' <summary>
    ''' Works like ResetPermissionreportScanprofileSettings, but clears the
    ''' tblHostsListForObjectEnum table and compares the backend against the DatabaseType.MDB and
    ''' DatabaseType.SQL values.
    ''' </summary>
    Public Sub ResetPermissionreportServerSettings(ByVal strreportname As String)
        Dim strTableName As String
        Dim strSQLDbName As String

        Dim strSQLQuery As String
        Dim strResource As String = String.Empty

        strSQLDbName = String.Empty : strSQLQuery = String.Empty
        Dim strHostsSelected As String = String.Empty

        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then '' If it is MDB
                If strreportname = DomainTreeBuilder.REPORT_ID Then
                    strSQLDbName = GObj_DataHandler.DbName(POWER_SEARCH)
                Else
                    strSQLDbName = GObj_DataHandler.DbName("Reports")
                End If
            Else '' If it SQL SERVER Database
                If strreportname = DomainTreeBuilder.REPORT_ID Then
                    strSQLDbName = GObj_DataHandler.SingleSQLDbName(POWER_SEARCH)
                    strResource = GObj_DataHandler.GetTableResName(POWER_SEARCH)
                Else
                    strSQLDbName = GObj_DataHandler.SingleSQLDbName("Reports")
                    strResource = GObj_DataHandler.GetTableResName("Reports")
                End If

            End If

            ' Same naming scheme as the host-input table: prefix, then the resource part (empty on
            ' the file database), then the fixed table name, all in brackets.
            strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strResource & "tblHostsListForObjectEnum" & "]"


            '' To remove all the  values which we have in the configuration table for this report
            strSQLQuery = "[Report Name] = " & Quotes(strreportname)
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then  '' If the back end database is MS-Access
                Zap(strTableName, strSQLDbName, strSQLQuery)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then  '' If the back end database is SQL Server
                If strreportname = DomainTreeBuilder.REPORT_ID Then
                    ZapSQLTable(strTableName, ADConnectionManager.GetSQLDBName(), strSQLQuery)
                Else
                    ZapSQLTable(strTableName, ADConnectionManager.GetSQLDBName(), strSQLQuery)
                End If
            End If

        Catch ex As Exception
            ' The failure is logged under the name of this routine and then swallowed.
            WriteToLog(Err.Number, Err.Description, "mGlob", "ResetPermissionreportServerSettings")
        End Try

    End Sub

    ''' <summary>
    ''' Reads and writes _cachedTextValue directly with no validation, so every caller of this
    ''' module shares one value.
    ''' </summary>
    Public Property SelectedCategory() As String
        Get
            Return _cachedTextValue
        End Get
        Set(ByVal value As String)
            _cachedTextValue = value
        End Set
    End Property
    ''' <summary>
    ''' Removes both selection files so the next save starts from an empty file created by the
    ''' CheckCreateTempFile methods. Errors are ignored, so a file that cannot be deleted is left in
    ''' place, and the second file is skipped if the first delete throws.
    ''' </summary>
    Public Sub CleanupSettingsFile()
        Try
            If System.IO.File.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml")) = True Then
                System.IO.File.Delete(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
            End If

            If System.IO.File.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml")) = True Then
                System.IO.File.Delete(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Clears the ListView, reads export settings from a fixed absolute path, and adds one item per
    ''' distinct date and time. The date and time come from the file name in column 3 of each row
    ''' whose ArchiveName matches. Any exception ends the load, and items already added stay in the
    ''' list.
    ''' </summary>
    Public Sub LoadArchiveTimeDetails(ByVal archivename As String, ByVal Displayarea As ListView)
        Dim Dds As New DataSet("Test")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow
        Dim valuecontainer, timecontainer As String


        Dim Itemchoosed As ListViewItem
        Try

            Displayarea.Items.Clear()
            ' Single quotes are doubled for DataTable.Select syntax, so an archive name such as
            ' Q1'Audit becomes the literal 'Q1''Audit'.
            strquery = "[ArchiveName]='" & Replace(archivename, "'", "''") & "'"
            Dds.ReadXml("C:\Documents and Settings\All Users\Application Data\SELLETO 7.x\ARKWEEXPORTSETTINGS.XML")


            ' Only the first table in the file is searched; column positions below refer to that
            ' table.
            dtrow = Dds.Tables(0).Select(strquery)

            For Each dr As DataRow In dtrow

                valuecontainer = String.Empty

                timecontainer = String.Empty

                ' Only the file name part of column 3 is split; a folder path in front of it is
                ' dropped before the split.
                GetExportDateandTime(System.IO.Path.GetFileName(dr.Item(3).ToString), valuecontainer, timecontainer)

                Dim finalstring As String = String.Empty

                ' CDate throws if the first ten characters are not a date. The exception is caught
                ' outside the loop, so the remaining rows are not loaded.
                finalstring = FormatDateTime(CDate(valuecontainer), DateFormat.LongDate)
                finalstring = finalstring & Space(1) & timecontainer
                ' The formatted text serves as both the item text and the key, and the full
                ' column-3 value goes into Tag so the caller can find the export again.
                Itemchoosed = New ListViewItem(finalstring, finalstring)
                Itemchoosed.Tag = dr.Item(3).ToString
                Itemchoosed.Name = finalstring
                ' The duplicate check uses the item Name, which is the formatted text, so two
                ' exports with identical date and time text show only once.
                If Not Displayarea.Items.ContainsKey(finalstring) Then
                    Displayarea.Items.Add(Itemchoosed)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Splits the text into a ten-character date and a time taken from the twelfth character
    ''' onward; the eleventh character is treated as a separator and dropped. Empty input leaves
    ''' both outputs unchanged. With exactly ten characters, outputstring is set and then
    ''' Substring(11) throws, which is caught and leaves times unchanged. With eleven characters,
    ''' times becomes empty.
    ''' </summary>
    Public Sub GetExportDateandTime(ByVal inputstring As String, ByRef outputstring As String, ByRef times As String)


        Try
            If inputstring <> "" Then

                outputstring = inputstring.Substring(0, 10)
                times = inputstring.Substring(11)

            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns True when any Selecteddetails row has this main item. A missing file, or a file
    ''' without that table, throws inside the Try, and the function then returns False.
    ''' </summary>
    Public Function IsAlreadySelected(ByVal mainitem As String) As Boolean
        Dim Dds As New DataSet("ReferenceSelection")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow

        Dim retvalue As Boolean = False


        Try
            Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
            strquery = "[mainitem]='" & Replace(mainitem, "'", "''") & "'"

            ' A file freshly created by CheckCreateTempFileForReference loads with no tables,
            ' which this check catches before the table lookup.
            If Dds.Tables.Count > 0 Then


                dtrow = Dds.Tables("Selecteddetails").Select(strquery)

                ' One matching row is enough; the number of matches does not change the result.
                For Each dr As DataRow In dtrow

                    retvalue = True
                Next
                If Not retvalue Then
                    retvalue = False
                End If

            End If
        Catch ex As Exception

        End Try

        Return retvalue

    End Function
    ''' <summary>
    ''' Same lookup as IsAlreadySelected, but against SelectedReportdetails. The extra Contains
    ''' check returns False when only the other table exists, without relying on an exception.
    ''' </summary>
    Public Function IsAlreadySelectedReport(ByVal mainitem As String) As Boolean
        Dim Dds As New DataSet("ReferenceSelection")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow

        Dim retvalue As Boolean = False


        Try
            Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
            strquery = "[mainitem]='" & Replace(mainitem, "'", "''") & "'"

            If Dds.Tables.Count > 0 Then
                If Dds.Tables.Contains("SelectedReportdetails") Then
                    dtrow = Dds.Tables("SelectedReportdetails").Select(strquery)

                    For Each dr As DataRow In dtrow

                        retvalue = True
                    Next
                    If Not retvalue Then
                        retvalue = False
                    End If

                End If

            End If
        Catch ex As Exception

        End Try

        Return retvalue

    End Function
    ''' <summary>
    ''' Writes an empty dataset so that later ReadXml calls find a file. An existing file is never
    ''' overwritten.
    ''' </summary>
    Public Sub CheckCreateTempFileForReference()
        Dim Dds As New DataSet("ReferenceSelection")
        Try


            If System.IO.File.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml")) = False Then
                Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' When IsPresentAlready is False, appends a new row for the main item without checking for
    ''' existing rows, so repeated calls store several rows that GetPreviousSelectedItems would all
    ''' return. When it is True, removes the main item's rows and writes a replacement row unless
    ''' the list is empty. An empty list on the first path writes nothing.
    ''' </summary>
    Public Sub SaveSelectedItems(ByVal mainitem As String, ByVal subitems As List(Of String), Optional ByVal IsPresentAlready As Boolean = False)
        Dim Dds As New DataSet("ReferenceSelection")
        Dim DTT As New DataTable("Selecteddetails")
        Dim DRR As DataRow
        Try
            If Not IsPresentAlready Then
                If subitems.Count <> 0 Then
                    CheckCreateTempFileForReference()
                    ' The whole file is loaded first, so the write below keeps the
                    ' SelectedReportdetails table that SaveSelectedItemsbyreports stores in the
                    ' same file.
                    Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                    If Not DTT.Columns.Contains("mainitem") Then
                        DTT.Columns.Add("mainitem")
                    End If
                    If Not DTT.Columns.Contains("itemcount") Then
                        DTT.Columns.Add("itemcount")
                    End If
                    ' Sub-item columns are named from selecteditem2 upward. For example, three
                    ' sub-items give the columns selecteditem2, selecteditem3 and selecteditem4,
                    ' and the row [main, 3, a, b, c].
                    For i As Integer = 1 To subitems.Count
                        If Not DTT.Columns.Contains("selecteditem" & i + 1) Then
                            DTT.Columns.Add("selecteditem" & i + 1)
                        End If
                    Next
                    DRR = DTT.NewRow
                    DRR.Item(0) = mainitem
                    ' The count is what the readers use to know how many columns to take, because
                    ' a merged table can be wider than this row.
                    DRR.Item(1) = subitems.Count
                    For i As Integer = 0 To subitems.Count - 1

                        DRR.Item(i + 2) = subitems.Item(i).ToString

                    Next
                    DTT.Rows.Add(DRR)
                    DRR = Nothing
                    If Not Dds.Tables.Contains(DTT.TableName) Then
                        Dds.Tables.Add(DTT)
                    Else
                        ' Merge adds any columns missing from the stored table, so a row with more
                        ' sub-items than earlier rows still fits; shorter rows leave the extra
                        ' columns empty.
                        Dds.Merge(DTT)
                    End If

                    ' Rewrites the entire file from the in-memory dataset, including any tables
                    ' just loaded.
                    Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                End If

            Else

                Dim strquery As String = String.Empty
                Dim dtrow() As DataRow
                Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                strquery = "[mainitem] ='" & Replace(mainitem, "'", "''") & "'"

                ' If the file has no Selecteddetails table, this lookup returns Nothing and the
                ' call throws. The exception is swallowed and nothing is written.
                dtrow = Dds.Tables("Selecteddetails").Select(strquery)

                For Each dr As DataRow In dtrow

                    ' Removing rows while looping is allowed because the loop runs over the array
                    ' returned by Select, not the table's row collection.
                    Dds.Tables("Selecteddetails").Rows.Remove(dr)
                Next

                ' The rows removed above are dropped in memory first. With an empty subitems list
                ' the file is rewritten here without them.
                If subitems.Count = 0 Then
                    Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                End If
                If subitems.Count <> 0 Then
                    ' The file already exists at this point because the read above succeeded, so
                    ' this call only guards the write.
                    CheckCreateTempFileForReference()

                    If Not DTT.Columns.Contains("mainitem") Then
                        DTT.Columns.Add("mainitem")
                    End If
                    If Not DTT.Columns.Contains("itemcount") Then
                        DTT.Columns.Add("itemcount")
                    End If
                    For i As Integer = 1 To subitems.Count
                        If Not DTT.Columns.Contains("selecteditem" & i + 1) Then
                            DTT.Columns.Add("selecteditem" & i + 1)
                        End If
                    Next
                    DRR = DTT.NewRow
                    DRR.Item(0) = mainitem
                    DRR.Item(1) = subitems.Count
                    For i As Integer = 0 To subitems.Count - 1

                        DRR.Item(i + 2) = subitems.Item(i).ToString

                    Next
                    DTT.Rows.Add(DRR)
                    DRR = Nothing
                    If Not Dds.Tables.Contains(DTT.TableName) Then
                        Dds.Tables.Add(DTT)
                    Else
                        Dds.Merge(DTT)
                    End If

                    Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))


                End If

            End If

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Appends to selecteditems without clearing it first, reading the count from column 1 and then
    ''' that many values starting at column 2. If the file or table is missing, the list is left
    ''' unchanged; an error part way through leaves the items added so far.
    ''' </summary>
    Public Sub GetPreviousSelectedItems(ByVal mainitem As String, ByRef selecteditems As List(Of String))

        Dim Dds As New DataSet("ReferenceSelection")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow
        Dim noofitems As Integer

        Try
            Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
            strquery = "[mainitem]='" & Replace(mainitem, "'", "''") & "'"

            dtrow = Dds.Tables("Selecteddetails").Select(strquery)

            For Each dr As DataRow In dtrow
                noofitems = 0
                ' A count of 3 reads columns 2, 3 and 4. A non-numeric count makes CInt throw,
                ' which ends the whole read.
                noofitems = CInt(dr.Item(1).ToString)

                For i As Integer = 0 To noofitems - 1

                    selecteditems.Add(dr.Item(i + 2).ToString)

                Next

            Next

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Same reading rules as GetPreviousSelectedItems, applied to the SelectedReportdetails table
    ''' written by SaveSelectedItemsbyreports.
    ''' </summary>
    Public Sub GetPreviousSelectedReportItems(ByVal mainitem As String, ByRef selecteditems As List(Of String))

        Dim Dds As New DataSet("ReferenceReportSelection")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow
        Dim noofitems As Integer

        Try
            Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
            strquery = "[mainitem]='" & Replace(mainitem, "'", "''") & "'"

            dtrow = Dds.Tables("SelectedReportdetails").Select(strquery)

            For Each dr As DataRow In dtrow
                noofitems = 0
                noofitems = CInt(dr.Item(1).ToString)

                For i As Integer = 0 To noofitems - 1

                    selecteditems.Add(dr.Item(i + 2).ToString)

                Next

            Next

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Checks every ListView item whose Text exactly equals a saved string, using an ordinal,
    ''' case-sensitive comparison. It never unchecks items, so checks already set stay set. The
    ''' ListView is scanned once for each saved string.
    ''' </summary>
    Public Sub SelectPreviousItems(ByVal items As List(Of String), ByVal displayarea As ListView)

        Try
            For Each item As String In items

                For Each xyz As ListViewItem In displayarea.Items
                    If String.Equals(item, xyz.Text) Then
                        xyz.Checked = True
                    End If
                Next
            Next
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Also requires the item to belong to the given group, compared by object reference, so equal
    ''' text in another group stays unchecked.
    ''' </summary>
    Public Sub SelectPreviousItemsbygroup(ByVal items As List(Of String), ByVal displayarea As ListView, ByVal groupname As ListViewGroup)

        Try
            For Each item As String In items
                For Each xyz As ListViewItem In displayarea.Items
                    If String.Equals(item, xyz.Text) AndAlso xyz.Group Is groupname Then
                        xyz.Checked = True
                    End If
                Next
            Next
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Clears grp, then adds the root category derived from column 1 of each export-settings row,
    ''' skipping repeats. Categories keep the order in which they first appear. A failed read leaves
    ''' grp empty.
    ''' </summary>
    Public Sub GetArchiveRootCategory(ByRef grp As List(Of String))

        Dim Dds As New DataSet("Test")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow
        Dim rootstring As String

        Try
            grp.Clear()
            Dds.ReadXml(CurrentPath("NTFSAUDITOREXPORTSETTINGS.XML", True))

            dtrow = Dds.Tables(0).Select()

            For Each dr As DataRow In dtrow
                rootstring = String.Empty
                GetRootCategoryForStandardReports(dr.Item(1).ToString, rootstring)
                If Not grp.Contains(rootstring) Then
                    grp.Add(rootstring)

                End If

            Next

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Same as GetArchiveRootCategory, but adds the column-1 value itself rather than its root
    ''' category.
    ''' </summary>
    Public Sub GetArchiveReports(ByRef grp As List(Of String))

        Dim Dds As New DataSet("Test")
        Dim strquery As String = String.Empty
        Dim dtrow() As DataRow
        Dim rootstring As String

        Try
            grp.Clear()
            Dds.ReadXml(CurrentPath("NTFSAUDITOREXPORTSETTINGS.XML", True))

            dtrow = Dds.Tables(0).Select()

            For Each dr As DataRow In dtrow
                rootstring = String.Empty
                If Not grp.Contains(dr.Item(1).ToString) Then
                    grp.Add(dr.Item(1).ToString)

                End If

            Next

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Mirrors SaveSelectedItems, including the append-versus-replace rule, but stores rows in
    ''' SelectedReportdetails within the same file. Because it reads the file first, the
    ''' Selecteddetails table is kept when the file is rewritten.
    ''' </summary>
    Public Sub SaveSelectedItemsbyreports(ByVal mainitem As String, ByVal subitems As List(Of String), Optional ByVal IsPresentAlready As Boolean = False)
        Dim Dds As New DataSet("ReferenceReportSelection")
        Dim DTT As New DataTable("SelectedReportdetails")
        Dim DRR As DataRow
        Try
            If Not IsPresentAlready Then
                If subitems.Count <> 0 Then
                    CheckCreateTempFileForReference()
                    Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                    If Not DTT.Columns.Contains("mainitem") Then
                        DTT.Columns.Add("mainitem")
                    End If
                    If Not DTT.Columns.Contains("itemcount") Then
                        DTT.Columns.Add("itemcount")
                    End If
                    For i As Integer = 1 To subitems.Count
                        If Not DTT.Columns.Contains("selecteditem" & i + 1) Then
                            DTT.Columns.Add("selecteditem" & i + 1)
                        End If
                    Next
                    DRR = DTT.NewRow
                    DRR.Item(0) = mainitem
                    DRR.Item(1) = subitems.Count
                    For i As Integer = 0 To subitems.Count - 1

                        DRR.Item(i + 2) = subitems.Item(i).ToString

                    Next
                    DTT.Rows.Add(DRR)
                    DRR = Nothing
                    If Not Dds.Tables.Contains(DTT.TableName) Then
                        Dds.Tables.Add(DTT)
                    Else
                        Dds.Merge(DTT)
                    End If

                    Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                End If

            Else
                Dim strquery As String = String.Empty
                Dim dtrow() As DataRow
                Dds.ReadXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                strquery = "[mainitem] ='" & Replace(mainitem, "'", "''") & "'"

                ' Throws if the file has no SelectedReportdetails table yet; the exception is
                ' swallowed and the file is left as it was.
                dtrow = Dds.Tables("SelectedReportdetails").Select(strquery)

                For Each dr As DataRow In dtrow

                    Dds.Tables("SelectedReportdetails").Rows.Remove(dr)
                Next
                ' With an empty list, this write persists the removal and nothing new is added.
                If subitems.Count = 0 Then
                    Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))
                End If


                If subitems.Count <> 0 Then
                    CheckCreateTempFileForReference()

                    If Not DTT.Columns.Contains("mainitem") Then
                        DTT.Columns.Add("mainitem")
                    End If
                    If Not DTT.Columns.Contains("itemcount") Then
                        DTT.Columns.Add("itemcount")
                    End If
                    For i As Integer = 1 To subitems.Count
                        If Not DTT.Columns.Contains("selecteditem" & i + 1) Then
                            DTT.Columns.Add("selecteditem" & i + 1)
                        End If
                    Next
                    DRR = DTT.NewRow
                    DRR.Item(0) = mainitem
                    DRR.Item(1) = subitems.Count
                    For i As Integer = 0 To subitems.Count - 1

                        DRR.Item(i + 2) = subitems.Item(i).ToString

                    Next
                    DTT.Rows.Add(DRR)
                    DRR = Nothing
                    If Not Dds.Tables.Contains(DTT.TableName) Then
                        Dds.Tables.Add(DTT)
                    Else
                        Dds.Merge(DTT)
                    End If
                    Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ReferenceSelecteddetails.xml"))


                End If
            End If

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Creates an empty ComparedSelecteddetails.xml only when the file is absent, in the same way
    ''' as CheckCreateTempFileForReference. CleanupSettingsFile deletes this file along with the
    ''' reference file.
    ''' </summary>
    Public Sub CheckCreateTempFileForCompared()
        Dim Dds As New DataSet("ComparedSelection")
        Try


            If System.IO.File.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml")) = False Then
                Dds.WriteXml(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
            End If

        Catch ex As Exception

        End Try

    End Sub

End Module
End Namespace
