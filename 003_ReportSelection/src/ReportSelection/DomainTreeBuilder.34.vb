' Keeps checkbox selections for the compare view in an XML file next to the executable. It also
' sorts report titles into category pairs, appends styled text to a RichTextBox and fills tree
' views of archive names. SaveSelectedItems_Compared writes one row per main item into the
' Selecteddetails table. IsAlreadySelected_Compared reports whether such a row exists, and
' GetPreviousSelectedItems_Compared reads the row back by column position, so all three share one
' column layout. GetRootCategoryForStandardReports returns the text after the first hyphen, which
' GetCategoryForReports and both tree builders use as a group name.
Imports System.IO
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Save checked items for compare results
    ''' </summary>
    ''' <param name="mainitem"></param>
    ''' <param name="subitems"></param>
    ''' <remarks></remarks>
    Public Sub SaveSelectedItems_Compared(ByVal mainitem As String, ByVal subitems As List(Of String), Optional ByVal IsPresentAlready As Boolean = False)
        ' The DataSet and table are built fresh on each call; the file is the only state shared
        ' between this method and the two readers below.
        Dim xmlDS As DataSet = New DataSet("ComparedSelection")
        Dim xmlDt As DataTable = New DataTable("Selecteddetails")
        Dim dtr As DataRow
        Try
            ' False appends a new row without looking for an existing one, and an empty subitems
            ' list then leaves the file untouched. True first removes every row whose mainitem
            ' matches, then appends; with an empty list it only deletes.
            If IsPresentAlready = False Then
                If subitems.Count <> 0 Then
                    CheckCreateTempFileForReference()
                    xmlDS.ReadXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
                    If xmlDt.Columns.Contains("mainitem") = False Then
                        xmlDt.Columns.Add("mainitem")
                    End If
                    If xmlDt.Columns.Contains("itemcount") = False Then
                        xmlDt.Columns.Add("itemcount")
                    End If
                    ' Names are numbered from 2 so each matches the column's index in the row:
                    ' three subitems give mainitem, itemcount, selecteditem2, selecteditem3 and
                    ' selecteditem4.
                    For shnt As Integer = 1 To subitems.Count

                        If xmlDt.Columns.Contains("selecteditem" & shnt + 1) = False Then
                            xmlDt.Columns.Add("selecteditem" & shnt + 1)
                        End If
                    Next
                    ' Values are placed by index, not by name: 0 holds the main item, 1 the count,
                    ' and subitem i lands at i + 2, which is the layout
                    ' GetPreviousSelectedItems_Compared reads back.
                    dtr = xmlDt.NewRow
                    dtr(0) = mainitem
                    dtr(1) = subitems.Count
                    For i1 As Integer = 0 To subitems.Count - 1
                        dtr(i1 + 2) = subitems(i1).ToString
                    Next
                    xmlDt.Rows.Add(dtr)
                    dtr = Nothing
                    ' On the first save the file holds no Selecteddetails table, so the new table
                    ' is attached whole. Otherwise Merge appends the row to the table read from
                    ' the file and adds any selecteditem columns the wider row needs, since
                    ' neither table has a primary key to match on.
                    If xmlDS.Tables.Contains(xmlDt.TableName) = False Then
                        xmlDS.Tables.Add(xmlDt)
                    Else
                        xmlDS.Merge(xmlDt)
                    End If

                    ' WriteXml rewrites the whole file from the DataSet, so the rows read from it
                    ' earlier are kept.
                    xmlDS.WriteXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
                End If

            Else

                'First delete old entry and insert new entries
                Dim strFilter As String = String.Empty

                ' The old row for this main item is removed before the replacement is built, so
                ' this branch leaves at most one row for it, even if earlier appends created
                ' several.
                xmlDS.ReadXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
                ' Single quotes are doubled to escape them in the DataTable.Select expression; a
                ' main item a'b gives the filter [mainitem] ='a''b'.
                strFilter = "[mainitem] ='" & Replace(mainitem, "'", "''") & "'"

                ' Select returns a separate array, so removing its rows from the table inside the
                ' loop does not disturb the enumeration.
                Dim dr1() As DataRow = xmlDS.Tables("Selecteddetails").Select(strFilter)
                For Each dr2 As DataRow In dr1
                    xmlDS.Tables("Selecteddetails").Rows.Remove(dr2)
                Next


                If subitems.Count <> 0 Then
                    CheckCreateTempFileForReference()
                    If xmlDt.Columns.Contains("mainitem") = False Then
                        xmlDt.Columns.Add("mainitem")
                    End If
                    If xmlDt.Columns.Contains("itemcount") = False Then
                        xmlDt.Columns.Add("itemcount")
                    End If
                    For shnt As Integer = 1 To subitems.Count

                        If xmlDt.Columns.Contains("selecteditem" & shnt + 1) = False Then
                            xmlDt.Columns.Add("selecteditem" & shnt + 1)
                        End If
                    Next
                    dtr = xmlDt.NewRow
                    dtr(0) = mainitem
                    dtr(1) = subitems.Count
                    For i1 As Integer = 0 To subitems.Count - 1
                        dtr(i1 + 2) = subitems(i1).ToString
                    Next
                    xmlDt.Rows.Add(dtr)
                    dtr = Nothing
                    If xmlDS.Tables.Contains(xmlDt.TableName) = False Then
                        xmlDS.Tables.Add(xmlDt)
                    Else
                        xmlDS.Merge(xmlDt)
                    End If

                    ' Rows removed above reach the file through this write, or through the one
                    ' below when subitems is empty.
                    xmlDS.WriteXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
                Else
                    xmlDS.WriteXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Checks if the Item is already selected
    ''' </summary>
    ''' <param name="mainitem"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsAlreadySelected_Compared(ByVal mainitem As String) As Boolean
        ' Returns True when at least one row matches the main item. A file with no tables gives
        ' False. Any failure, such as a missing file, is swallowed and the function runs off its
        ' end, returning the Boolean default False.
        Dim xmlDS As DataSet = New DataSet("ComparedSelection")
        Dim strFilter As String = String.Empty
        Dim blnFound As Boolean = False
        Try
            xmlDS.ReadXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
            ' Quote doubling as in the save keeps an apostrophe in the item from ending the string
            ' literal of the filter.
            strFilter = "[mainitem]='" & Replace(mainitem, "'", "''") & "'"
            If xmlDS.Tables.Count > 0 Then
                Dim dr1() As DataRow = xmlDS.Tables("Selecteddetails").Select(strFilter)
                For Each dr2 As DataRow In dr1
                    blnFound = True
                Next
                If blnFound = False Then
                    Return False
                End If
            End If
            Return blnFound
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' get the previously selected items
    ''' </summary>
    ''' <param name="mainitem"></param>
    ''' <param name="selecteditems"></param>
    ''' <remarks></remarks>
    Public Sub GetPreviousSelectedItems_Compared(ByVal mainitem As String, ByRef selecteditems As List(Of String))
        ' Appends the stored subitems for the main item to selecteditems in saved order, without
        ' clearing the list first, and repeats this for every matching row.
        Dim xmlDS As DataSet = New DataSet("ComparedSelection")

        Dim strfilter As String = String.Empty
        Dim itemcount As Integer
        Try
            xmlDS.ReadXml(IO.Path.Combine(My.Application.Info.DirectoryPath, "ComparedSelecteddetails.xml"))
            strfilter = "[mainitem]='" & Replace(mainitem, "'", "''") & "'"
            Dim dr1() As DataRow = xmlDS.Tables("Selecteddetails").Select(strfilter)
            For Each dr2 As DataRow In dr1
                ' Column 1 holds the count written at save time, as text. It bounds the positional
                ' reads, so columns added for wider rows are not read: a row saved with two
                ' subitems has itemcount 2, and only columns 2 and 3 are read.
                itemcount = CInt(dr2(1).ToString())

                For i1 As Integer = 0 To itemcount - 1
                    selecteditems.Add(dr2(i1 + 2).ToString())
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds each .csv file name in path to grp, without its folder or extension, unless grp already
    ''' holds it, so calls over several folders add no duplicates. A missing folder leaves grp as it
    ''' was, and errors are swallowed.
    ''' </summary>
    Public Sub LoadFiles(ByVal path As String, ByRef grp As List(Of String))
        Try
            If Directory.Exists(path) Then
                For Each fileName As String In Directory.GetFiles(path, "*.csv")
                    If grp.Contains(System.IO.Path.GetFileNameWithoutExtension(fileName)) = False Then
                        grp.Add(System.IO.Path.GetFileNameWithoutExtension(fileName))
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps a report title to a root category and a sub category through the ByRef outputs. Exact
    ''' titles of the built-in reports are matched first. The substring tests run only when either
    ''' output is still empty afterwards, so values the caller passes in already filled can skip
    ''' that stage.
    ''' </summary>
    Public Sub GetCategoryForReports(ByVal ReportName As String, ByRef RootCategory As String, ByRef SubRootcategory As String)
        Try
            Select Case ReportName
                Case "List of permissions for specific users and groups on folders", "List of permissions for folders", "List of permissions for specific users and groups on files", "List of all permissions for folders (Inherited & Explicit)", "List of effective permissions for users and groups on folders", "List of effective permissions for specific users and groups on folders", "List of effective permissions for users and groups on files", "List of effective permissions for specific users and groups on files"
                    RootCategory = "Builtin-reports"
                    SubRootcategory = "Permission"
                Case "List of trusted and trusting domains", "List of machines with their OS and service pack", "List of Windows Servers", "List of Domain Controllers", "List of Application Servers (IIS, Exchange Server, SQL Server etc.)", "List of machines that run TCPIP services (FTP, telnet etc.)", "List of machines that have auditing enabled (or disabled)"
                    RootCategory = "Builtin-reports"
                    SubRootcategory = "Domains"
                Case "List of Shares", "List of Shares with permissions", "List of printers", "List of machines with their logical drives and their size", "List of scheduled tasks", "List of applications installed in a machine"
                    RootCategory = "Builtin-reports"
                    SubRootcategory = "Shares and Resources"
                Case "List of Users and Groups", "List of User accounts", "List of Local and Global groups", "List of disabled user accounts", "List of locked-out user accounts", "Password settings of all user accounts (Password never expires etc.)", "Members of Local Administrators group", "Log on rights assigned for all accounts (Log on locally etc.)", "List of currently logged on users", "Privileges assigned for all accounts"
                    RootCategory = "Builtin-reports"
                    SubRootcategory = "User and Groups"

            End Select

            ' Domain titles are tested before server titles, and the sub category is the text
            ' after the first hyphen. Hardware Info-BIOS Info yields Domain reports and BIOS Info;
            ' Users and Groups-Group-Members yields Server reports and Group-Members. A title
            ' matching neither list leaves both outputs as they were.
            If (String.IsNullOrEmpty(RootCategory) = True Or String.IsNullOrEmpty(SubRootcategory) = True) Then
                ' Or evaluates every Contains even after a match. Because these are substring
                ' tests, a title with extra text around one of these phrases still matches.
                If ReportName.Contains("Domains-Trust") Or ReportName.Contains("Current Status-Summary") Or ReportName.Contains("Display Configuration-Monitor Info") Or ReportName.Contains("Display Configuration-Video Adapter Info") Or ReportName.Contains("Domains-Applications") Or ReportName.Contains("Domains-Shares") Or ReportName.Contains("Domains-Summary") Or ReportName.Contains("Environment Info-Summary") Or ReportName.Contains("Hardware Info-BIOS Info") Or ReportName.Contains("Hardware Info-Disk Drives") Or ReportName.Contains("Hardware Info-Physical Memory") Or ReportName.Contains("Hardware Info-Processors") Or ReportName.Contains("Hardware Info-Summary") Or ReportName.Contains("Internet Explorer Configuration-Summary") Or ReportName.Contains("Network Configuration-IP Configuration") Or ReportName.Contains("Network Configuration-Login Profiles") Or ReportName.Contains("Network Configuration-Network Adapters") Or ReportName.Contains("Network Configuration-Network Protocols") Or ReportName.Contains("Operating System & Hot Fixes-Hot Fixes") Or ReportName.Contains("Operating System & Hot Fixes-Operating System Configuration") Or ReportName.Contains("Printer Info-Printers") Then
                    RootCategory = "Domain reports"
                    Call GetRootCategoryForStandardReports(ReportName, SubRootcategory)
                ElseIf ReportName.Contains("Events-Application") Or ReportName.Contains("Events-Security") Or ReportName.Contains("Events-System") Or ReportName.Contains("Policies-Account Lockout") Or ReportName.Contains("Policies-Audit") Or ReportName.Contains("Policies-IP Security") Or ReportName.Contains("Policies-Password") Or ReportName.Contains("Policies-Security Options") Or ReportName.Contains("Policies-User Rights Assignment") Or ReportName.Contains("Services-Control") Or ReportName.Contains("Services-Dependency") Or ReportName.Contains("Services-General") Or ReportName.Contains("Shares and Resources-Current Sessions") Or ReportName.Contains("Shares and Resources-Data Sources") Or ReportName.Contains("Shares and Resources-Disks") Or ReportName.Contains("Shares and Resources-Open Files") Or ReportName.Contains("Shares and Resources-Others") Or ReportName.Contains("Shares and Resources-Printers") Or ReportName.Contains("Shares and Resources-Replication") Or ReportName.Contains("Shares and Resources-Scheduled Tasks") Or ReportName.Contains("Shares and Resources-Shares") Or ReportName.Contains("Users and Groups-General") Or ReportName.Contains("Users and Groups-Group-Members") Or ReportName.Contains("Users and Groups-Logon") Or ReportName.Contains("Users and Groups-Privileges") Or ReportName.Contains("Users and Groups-Status") Or ReportName.Contains("Users and Groups-User-Groups") Then
                    RootCategory = "Server reports"
                    Call GetRootCategoryForStandardReports(ReportName, SubRootcategory)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns through Rootname everything after the first hyphen, keeping later hyphens because
    ''' Split is limited to two parts, or the whole name when it has no hyphen: A-B-C gives B-C, and
    ''' ABC gives ABC. An empty name comes back unchanged.
    ''' </summary>
    Public Sub GetRootCategoryForStandardReports(ByVal ReportName As String, ByRef Rootname As String)
        Try
            If Not ReportName = "" And ReportName.Contains("-") Then
                Dim sp() As String = Split(ReportName, "-", 2)
                Rootname = sp(1)
            Else
                Rootname = ReportName
            End If
        Catch ex As Exception
            ' A Nothing name fails in Contains, since And evaluates both sides; the error is
            ' logged and Rootname keeps its incoming value.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetRootCategoryForStandardReports")
        End Try
    End Sub

    ''' <summary>
    ''' Appends inputtext at the end of the box in bold black Tahoma 10. Putting the caret at the
    ''' end first leaves an empty selection there, so the font and color apply to the inserted text.
    ''' Moving the caret to the end again makes the next call insert after this one, so MakeBold,
    ''' MakeNormal and MakeUnderline can be called in turn to build mixed-style text.
    ''' </summary>
    Public Sub MakeBold(ByVal inputtext As String, ByVal item As Windows.Forms.RichTextBox)
        With item
            .SelectionStart = Len(.Text)
            .SelectionFont = New Font("Tahoma", 10, FontStyle.Bold)
            .SelectionColor = Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With
    End Sub
    ''' <summary>
    ''' Same append as MakeBold, in regular weight.
    ''' </summary>
    Public Sub MakeNormal(ByVal inputtext As String, ByVal item As Windows.Forms.RichTextBox)
        With item
            .SelectionStart = Len(.Text)
            .SelectionFont = New Font("Tahoma", 10, FontStyle.Regular)
            .SelectionColor = Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With
    End Sub
    ''' <summary>
    ''' Same append as MakeBold, with bold and underline combined by Or on the FontStyle flags.
    ''' </summary>
    Public Sub MakeUnderline(ByVal inputtext As String, ByVal item As Windows.Forms.RichTextBox)
        With item
            .SelectionStart = Len(.Text)
            .SelectionFont = New Font("Tahoma", 10, FontStyle.Bold Or FontStyle.Underline)
            .SelectionColor = Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With
    End Sub
    ''' <summary>
    ''' Fills strPrimarykeys with the non-empty Key1 to Key7 values of the first tblPrimaryKeyList
    ''' row for the report, in key order. The list is cleared before anything else, so a failure to
    ''' open the source, run the query or find a row leaves it empty.
    ''' </summary>
    Private Sub GetReportKeys(ByVal strReportname As String, ByRef strPrimarykeys As List(Of String))
        ' Declared as Object, so members such as Eof, value and Close are resolved at run time.
        Dim conn As Object = New Object
        Dim rs As Object = New Object
        Dim FileName As String = "ARKInfo" & SourceFileExtension
        Dim strQuery As String = String.Empty
        Dim IntColcount As Integer
        strPrimarykeys.Clear()
        Try
            If OpenConnection(conn, CurrentPath(FileName)) = True Then
                strQuery = "Select * from [tblPrimaryKeyList] where [Report Name]=" & Quotes(strReportname)

                If OpenRecordSet(rs, strQuery, conn) = True Then
                    If rs.Eof = False Then
                        ' Only the first record is read. The seven key columns are checked in
                        ' order and blanks are skipped without leaving gaps, so a row with only
                        ' Key1 and Key3 filled gives a two-item list.
                        For IntColcount = 1 To 7
                            If Not rs("Key" & IntColcount).value = "" Then
                                strPrimarykeys.Add(rs("Key" & IntColcount).value)
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        Finally
            ' Each Close has its own Try, so a failure closing the recordset still lets the
            ' connection close.
            Try
                rs.Close()
            Catch
            End Try
            Try
                conn.Close()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Returns the formatted Archive name and time
    ''' </summary>
    ''' <param name="inputpath">Archive file path</param>
    ''' <returns>Formatted Archive name and time</returns>
    ''' <remarks></remarks>
    Public Function GetArchiveFormatDetails(ByVal inputpath As String) As String
        ' Builds display text from the date and time that GetExportDateandTime fills from the
        ' archive's file name. The date is parsed by CDate under the current culture and shown in
        ' long date form, followed by two spaces and the time string as given. Any failure, such
        ' as a date CDate cannot parse, returns the empty string assigned below.
        Dim strFilename As String = String.Empty
        Dim strDate As String = String.Empty
        Dim strTime As String = String.Empty
        GetArchiveFormatDetails = String.Empty
        Try
            ' Only the file name is passed, so the folders in inputpath play no part in the parse.
            GetExportDateandTime(System.IO.Path.GetFileName(inputpath), strDate, strTime)
            strFilename = FormatDateTime(CDate(strDate), DateFormat.LongDate)
            strFilename = strFilename & Space(2) & strTime
            Return strFilename
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Used in Result Compare only for loading archive names from left side report contents
    ''' </summary>
    ''' <param name="Itemstoload">List to load</param>
    ''' <param name="displaytext">Label text</param>
    ''' <param name="trvview">Treeview</param>
    ''' <remarks></remarks>
    Public Sub LoadTreeviewItemsResultWindowCompareresults(ByVal Itemstoload As List(Of String), ByVal displaytext As String, ByVal trvview As TreeView)
        ' Rebuilds the tree from scratch with three levels: a root keyed ArchiveNamesRootNode
        ' showing displaytext, a group node for each distinct text after an item's first hyphen,
        ' and a leaf per item. Items are added in list order, and a repeated item adds no second
        ' leaf. Nothing for Itemstoload leaves the tree empty, while an empty list leaves only the
        ' root.
        Try
            trvview.Nodes.Clear()

            If Not Itemstoload Is Nothing Then
                'Create Root nodes and sub nodes

                trvview.Nodes.Add("ArchiveNamesRootNode", displaytext)
                ' Nodes are found again by key after Add, so every lookup key must be built the
                ' same way as the key passed to Add.
                trvview.Nodes("ArchiveNamesRootNode").ForeColor = Color.Blue

                trvview.Nodes("ArchiveNamesRootNode").ImageKey = "root"
                trvview.Nodes("ArchiveNamesRootNode").SelectedImageKey = "root"
                Dim item, rootname As String
                For Each item In Itemstoload
                    rootname = String.Empty
                    ' Items sharing the text after their first hyphen share one group even when
                    ' their prefixes differ: Domains-Summary and Hardware Info-Summary both go
                    ' under Summary.
                    GetRootCategoryForStandardReports(item, rootname)
                    If Not trvview.Nodes("ArchiveNamesRootNode").Nodes.ContainsKey("ArchiveNamesSubNodes" & rootname) Then
                        trvview.Nodes("ArchiveNamesRootNode").Nodes.Add("ArchiveNamesSubNodes" & rootname, rootname)
                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).ImageKey = "root1"
                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).SelectedImageKey = "root1"
                        'Check if new sub nodes needs to be added...
                        If Not trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.ContainsKey("ArchiveNamesSubNodes1" & item) Then
                            trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.Add("ArchiveNamesSubNodes1" & item, item)
                        End If
                    Else
                        'Check if new sub nodes needs to be added...
                        If Not trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.ContainsKey("ArchiveNamesSubNodes1" & item) Then
                            trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.Add("ArchiveNamesSubNodes1" & item, item)
                        End If

                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes("ArchiveNamesSubNodes1" & item).ImageKey = "root2"
                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes("ArchiveNamesSubNodes1" & item).SelectedImageKey = "root2"

                    End If

                Next


            End If
            ' Runs even when Itemstoload is Nothing, so a call that raises no error always ends
            ' with the tree fully expanded.
            trvview.ExpandAll()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds the same three-level tree as LoadTreeviewItemsResultWindowCompareresults, keyed and
    ''' grouped the same way, but logs failures through WriteToLog instead of discarding them.
    ''' </summary>
    Public Sub LoadTreeviewItemsResultWindow(ByVal Itemstoload As List(Of String), ByVal displaytext As String, ByVal trvview As TreeView, ByVal IsCompareall As Boolean)
        Try
            trvview.Nodes.Clear()

            If Not Itemstoload Is Nothing Then
                'Create Root nodes and sub nodes

                trvview.Nodes.Add("ArchiveNamesRootNode", displaytext)
                trvview.Nodes("ArchiveNamesRootNode").ForeColor = Color.Blue

                trvview.Nodes("ArchiveNamesRootNode").ImageKey = "root"
                trvview.Nodes("ArchiveNamesRootNode").SelectedImageKey = "root"
                Dim item, rootname As String
                For Each item In Itemstoload
                    rootname = String.Empty
                    GetRootCategoryForStandardReports(item, rootname)
                    If Not trvview.Nodes("ArchiveNamesRootNode").Nodes.ContainsKey("ArchiveNamesSubNodes" & rootname) Then
                        trvview.Nodes("ArchiveNamesRootNode").Nodes.Add("ArchiveNamesSubNodes" & rootname, rootname)
                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).ImageKey = "root1"
                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).SelectedImageKey = "root1"
                        'Check if new sub nodes needs to be added...
                        If Not trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.ContainsKey("ArchiveNamesSubNodes1" & item) Then
                            trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.Add("ArchiveNamesSubNodes1" & item, item)
                        End If
                    Else
                        'Check if new sub nodes needs to be added...
                        If Not trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.ContainsKey("ArchiveNamesSubNodes1" & item) Then
                            trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes.Add("ArchiveNamesSubNodes1" & item, item)
                        End If

                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes("ArchiveNamesSubNodes1" & item).ImageKey = "root2"
                        trvview.Nodes("ArchiveNamesRootNode").Nodes("ArchiveNamesSubNodes" & rootname).Nodes("ArchiveNamesSubNodes1" & item).SelectedImageKey = "root2"

                    End If

                Next


            End If
            trvview.ExpandAll()
        Catch ex As Exception
            ' Because Clear has already run, a failure leaves the tree holding only the nodes
            ' added before the error.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadTreeViewItemsResultWindow")
        End Try
    End Sub


End Module
End Namespace
