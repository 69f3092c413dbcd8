' A WPF user control that shows one built-in report in a list view and lets the user refresh,
' export, email and sort it. Callers fill its properties with the report's selection info, query
' text, database name and generation date. Refresh rebuilds the report through BuiltinReportForm
' and then reads the query and database name back from DomainTreeBuilder's shared members. Export
' and email fill an ExportSettingsInfo, pick a query-collecting method by the backend database
' type, and pass the result to DomainTreeBuilder. Each collecting method first writes shared
' MainModule.GObj_DataHandler state, then configures a Reports object from the selection info. For
' permission reports, some of these methods join per-folder queries with UNION ALL.
Imports ARKWE
Imports WelraTor
Imports ARKWECommon
Imports ReportSelection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Text
Imports System.ComponentModel
Imports System.Data
Namespace ARKWE
Partial Public Class ReportWindowBR
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Public variables
    ''' </summary>
    ''' <remarks></remarks>
    Public blnFrmLoaded As Boolean = False

    ''' <summary>
    ''' Private variables
    ''' </summary>
    ''' <remarks></remarks>
    Private m_strTabName As String
    Private m_strResourceName As String
    Private m_strReportName As String
    Private m_strReportKey As String
    Private m_strReportCategory As String
    Private m_strSelectedReportQuery As String
    Private m_strSelectedReportDB As String
    Private m_strReportGeneratedDate As String
    ''' <summary>
    ''' Module name passed to mGlob.WriteToLog with every logged exception in this class, next to
    ''' the name of the failing method.
    ''' </summary>
    Dim m_ModuleName As String = "ReportWindowBR"
    ''' <summary>
    ''' Starts as an empty instance, so the refresh and query-collecting code can read it before any
    ''' caller assigns a different one.
    ''' </summary>
    Private m_objBRSelectionInfo As BuiltinReportSelectionInfo = New BuiltinReportSelectionInfo()
    Private mlitReports As System.Windows.Controls.ListBoxItem
    ''' <summary>
    ''' Together with lvdSortDirection, remembers the previous header click, so a repeat click on
    ''' the same header flips the sort direction instead of restarting at ascending.
    ''' </summary>
    Dim lviLastColumnClicked As GridViewColumnHeader = Nothing
    Dim lvdSortDirection As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending

    ''' <summary>
    ''' Selected_Report
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Selected_Report() As ListBoxItem
        Get
            Return mlitReports
        End Get
        Set(ByVal Value As ListBoxItem)
            mlitReports = Value
        End Set
    End Property


    ''' <summary>
    ''' TabName property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TabName() As String
        Get
            Return m_strTabName
        End Get
        Set(ByVal Value As String)
            m_strTabName = Value
        End Set
    End Property

    ''' <summary>
    ''' ResourceName property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ResourceName() As String
        Get
            Return m_strResourceName
        End Get
        Set(ByVal Value As String)
            m_strResourceName = Value
        End Set
    End Property

    ''' <summary>
    ''' ReportName property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReportName() As String
        Get
            Return m_strReportName
        End Get
        Set(ByVal Value As String)
            m_strReportName = Value
        End Set
    End Property

    ''' <summary>
    ''' ReportKey property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReportKey() As String
        Get
            Return m_strReportKey
        End Get
        Set(ByVal Value As String)
            m_strReportKey = Value
        End Set
    End Property

    ''' <summary>
    ''' ReportCategory property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReportCategory() As String
        Get
            Return m_strReportCategory
        End Get
        Set(ByVal Value As String)
            m_strReportCategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Selected_ReportQuery property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Selected_ReportQuery() As String
        Get
            ' Set by the refresh handler from DomainTreeBuilder.ReportViewerSQLQuery. For
            ' non-permission reports, the collecting methods hand this text back as the query to
            ' export or email.
            Return m_strSelectedReportQuery
        End Get
        Set(ByVal Value As String)
            m_strSelectedReportQuery = Value
        End Set
    End Property

    ''' <summary>
    ''' Selected_ReportDB property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Selected_ReportDB() As String
        Get
            ' Set by the refresh handler from DomainTreeBuilder.ReportDBName. Both export branches
            ' pass it to ExportReportUsingReportServices, so an export made before any refresh
            ' uses whatever a caller assigned here.
            Return m_strSelectedReportDB
        End Get
        Set(ByVal Value As String)
            m_strSelectedReportDB = Value
        End Set
    End Property

    ''' <summary>
    ''' Property to hold the current report generation date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Selected_ReportGenerated() As String
        Get
            Return m_strReportGeneratedDate
        End Get
        Set(ByVal Value As String)
            m_strReportGeneratedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Property for holding the BR selection information
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property mobjBRSelectonInfo() As BuiltinReportSelectionInfo
        Get
            ' Source of the report key, the permission-report flag, the shared folder list and the
            ' membership and SID options read by the refresh handler and the query-collecting
            ' methods below.
            Return m_objBRSelectionInfo
        End Get
        Set(ByVal Value As BuiltinReportSelectionInfo)
            m_objBRSelectionInfo = Value
        End Set
    End Property


    ''' <summary>
    ''' Button to refresh the report
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim objPermissionReportCommon As BuiltinReportForm = Nothing

        Try
            ' A new BuiltinReportForm is created on every click and is given this control's
            ' selection info, so the rebuild uses the options currently held here.
            objPermissionReportCommon = New BuiltinReportForm

            objPermissionReportCommon.BRSelectionInfoObject = mobjBRSelectonInfo
            objPermissionReportCommon.CollectReport(False)
            ' The query and database name are read from DomainTreeBuilder's shared members after
            ' CollectReport returns, so they reflect whatever that call left there.
            Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
            Selected_ReportDB = DomainTreeBuilder.ReportDBName


        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, m_ModuleName, "btnRefresh_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Export Button handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim objExportSettings As ExportSettingsInfo
        objExportSettings = New ExportSettingsInfo()
        Dim strDomain As String = String.Empty
        Dim strServer As String = String.Empty
        Dim strExportQuery As String = String.Empty

        Try

            ' strDomain and strServer are never filled in this method, so the settings carry empty
            ' domain and server names.
            objExportSettings.DomainName = strDomain
            objExportSettings.ServerName = strServer
            ' Export stamps the report with this control's stored date, while the email handler
            ' uses DomainTreeBuilder.ReportDate instead.
            objExportSettings.ReportGenerateDate = Selected_ReportGenerated
            objExportSettings.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
            objExportSettings.ReportName = Trim(TabName)
            ' Only the SQL and MDB backends lead to an export. For any other BackEndDatabase value
            ' the handler fills the settings and does nothing more. strExportQuery is passed ByRef
            ' and receives the collected query.
            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                'Export the report into multiple formats
                CollectSQLExportQuery(objExportSettings, strExportQuery)
                DomainTreeBuilder.ExportReportUsingReportServices(objExportSettings, Selected_ReportDB, strExportQuery)

            ElseIf ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                'Export the report into multiple formats
                CollectExportQuery(objExportSettings, strExportQuery)
                DomainTreeBuilder.ExportReportUsingReportServices(objExportSettings, Selected_ReportDB, strExportQuery)

            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, m_ModuleName, "btnExport_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Email Button handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEmail_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim objExportSettings As ExportSettingsInfo
        Dim strDomain As String = String.Empty
        Dim strServer As String = String.Empty
        objExportSettings = New ExportSettingsInfo()
        Dim strExportQuery As String = String.Empty
        Try

            objExportSettings.DomainName = strDomain
            objExportSettings.ServerName = strServer
            ' Email takes the generation date from DomainTreeBuilder.ReportDate, not from
            ' Selected_ReportGenerated as export does.
            objExportSettings.ReportGenerateDate = DomainTreeBuilder.ReportDate
            objExportSettings.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
            objExportSettings.ReportName = Trim(TabName)
            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                ' CollectEmailQueryForSQL sets strExportQuery only for permission reports. For
                ' other reports on a SQL backend it stays String.Empty when it is passed on.
                CollectEmailQueryForSQL(objExportSettings, strExportQuery)
                ' Passes Me as the owner, plus the collected query, the shared report database
                ' name, the empty domain and server strings and the shared report date.
                DomainTreeBuilder.EmailReportViewerDataUpdated(Me, strExportQuery, DomainTreeBuilder.ReportDBName, "", strDomain, strServer, False, False, DomainTreeBuilder.ReportDate)

            Else
                ' Every non-SQL backend reaches this branch. CollectExportQuery returns
                ' Selected_ReportQuery unchanged as the query.
                CollectExportQuery(objExportSettings, strExportQuery)
                DomainTreeBuilder.EmailReportViewerDataUpdated(Me, strExportQuery, DomainTreeBuilder.ReportDBName, "", strDomain, strServer, False, False, DomainTreeBuilder.ReportDate)

            End If


        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, m_ModuleName, "btnEmail_Click")
        End Try

    End Sub


    ''' <summary>
    ''' Grid Sort
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub GridViewColumnHeader_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim Direction As ListSortDirection
        ' The click event can originate from an element other than a header. In that case TryCast
        ' yields Nothing and the click is ignored.
        Dim LVClickedColumn As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        Try
            If LVClickedColumn IsNot Nothing Then
                ' The Padding-role header is the filler that WPF places right of the last real
                ' column. Clicking it must not sort.
                If LVClickedColumn.Role <> GridViewColumnHeaderRole.Padding Then

                    ' A different column always starts ascending, and the same column toggles. For
                    ' example, Name gives Asc, Name again gives Desc, Name again gives Asc, then
                    ' Size gives Asc.
                    If LVClickedColumn IsNot lviLastColumnClicked Then
                        Direction = ListSortDirection.Ascending
                    ElseIf lvdSortDirection = System.ComponentModel.ListSortDirection.Ascending Then
                        Direction = ListSortDirection.Descending

                    Else
                        Direction = ListSortDirection.Ascending
                    End If

                    ' The header text is used as the sort property name, so a column's header must
                    ' match a property or column name of the bound items. A non-string header
                    ' gives Nothing here.
                    Dim header As String = TryCast(LVClickedColumn.Column.Header, String)

                    Sort(header, Direction)

                    ' Stored after Sort returns. Sort catches its own exceptions, so the click
                    ' state is recorded even if sorting failed.
                    lviLastColumnClicked = LVClickedColumn

                    lvdSortDirection = Direction

                End If

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, m_ModuleName, "GridViewColumnHeaderClickedHandler")
        End Try

    End Sub

    ''' <summary>
    ''' Grid View Sort Function
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="direction"></param>
    ''' <remarks></remarks>
    Private Sub Sort(ByVal propertyName As [String], ByVal direction As ListSortDirection)
        Try
            ' The default view is shared by every control bound to the same ItemsSource, so
            ' sorting here also changes how those other controls order their items.
            Dim dataView As ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(ReportListView.ItemsSource)
            ' Clearing first means only the clicked column orders the rows. Earlier sort keys are
            ' not kept as tie-breakers.
            dataView.SortDescriptions.Clear()
            Dim sortDescription As SortDescription = New SortDescription(propertyName, direction)
            dataView.SortDescriptions.Add(sortDescription)
            dataView.Refresh()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, m_ModuleName, "Sort")
        End Try
    End Sub

    ''' <summary>
    ''' Load event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ReportWindowBR_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Try

            ' Publishes this control's list view and grid view through ReportViews' shared members
            ' once the control is loaded, so code outside this class can reach them.
            ReportViews.lstView = ReportListView
            ReportViews.grdView = ReportGridView

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, m_ModuleName, "ReportWindowBR_Loaded")
        End Try

    End Sub

    ''' <summary>
    ''' The below function is used to collect Export query while all Folder via SQL Table
    ''' </summary>
    ''' <param name="InputExportSettings"></param>
    ''' <param name="emailReportQuery"></param>
    ''' <remarks></remarks>
    Public Sub CollectSQLExportQuery(ByRef InputExportSettings As ExportSettingsInfo, ByRef emailReportQuery As String, Optional ByVal blnRefresh As Boolean = False)
        Dim objreportMain As Reports
        Dim IsFirstRow As Boolean
        Dim strSQLQuery As String = String.Empty
        Dim intQueryCounter As Integer
        Dim strTableName As String = String.Empty
        Dim strToAdd As String = String.Empty
        objreportMain = New Reports()
        Dim strSingleQueryStatement As String
        ' Marks the shared data handler's table timestamp as "BR" when the backend is SQL. This
        ' happens before the Reports object is given that handler.
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            MainModule.GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objreportMain.GObj_DataHandler = MainModule.GObj_DataHandler
        ' The tab key is "Reports-" plus the report key. For example, key Report214 gives
        ' "Reports-Report214".
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & mobjBRSelectonInfo.ReportKey
        If mobjBRSelectonInfo.IspermissionReport = True Then
            Dim SelectedReportKey As String = String.Empty

            SelectedReportKey = mobjBRSelectonInfo.ReportKey
            ' The three case groups set the same four properties. A key not listed leaves the
            ' Reports object with only its data handler set, and the folder loop still runs.
            Select Case SelectedReportKey
                Case "Report214", "Report211", "Report222"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                    objreportMain.IsSQLExport = True
                Case "Report215", "Report225", "Report212", "Report223"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                    objreportMain.IsSQLExport = True
                Case "Report224"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                    objreportMain.IsSQLExport = True

            End Select

            If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                strTableName = MainModule.GObj_DataHandler.SingleSQLDbName("Reports")
            End If

            Dim sbrQuery As New StringBuilder()
            Dim strQueryforemail As String = String.Empty
            ' Runs from 0 through UBound inclusive. Blank or whitespace-only folder entries are
            ' skipped. For every other entry, the folder is set on the Reports object and its
            ' Query is read for that folder.
            For intQueryCounter = 0 To UBound(mobjBRSelectonInfo.SharedFolderList)
                IsFirstRow = (intQueryCounter = 0)
                If Not (mGlob.ISEmpty(Trim(mobjBRSelectonInfo.SharedFolderList(intQueryCounter)))) Then

                    objreportMain.PutUNCFolderPathName(mobjBRSelectonInfo.SharedFolderList(intQueryCounter))
                    strSingleQueryStatement = objreportMain.Query
                    Dim startIndex As Integer

                    ' Cuts the " ORDER BY" tail from each statement except the one at index UBound
                    ' minus 1. With folders at indexes 0, 1 and 2, only the index 1 statement
                    ' keeps its ORDER BY.
                    If Not intQueryCounter = UBound(mobjBRSelectonInfo.SharedFolderList) - 1 And strSingleQueryStatement.Contains("ORDER BY") Then
                        startIndex = strSingleQueryStatement.IndexOf(" ORDER BY")
                        strToAdd = String.Empty
                        strToAdd = strSingleQueryStatement.Substring(0, startIndex)
                        strSingleQueryStatement = String.Empty
                        strSingleQueryStatement = strToAdd
                    End If
                    ' Every kept statement is followed by " Union All ", which is 11 characters
                    ' long, so the text always ends with that separator.
                    sbrQuery.Append(strSingleQueryStatement & " Union All ")

                End If
            Next


            Dim strUnionQuery As String = String.Empty
            strUnionQuery = sbrQuery.ToString()
            ' Removes the final 11-character " Union All ". This needs at least one non-blank
            ' folder. With none, the builder is empty, Substring is given length -11, and it
            ' throws.
            strQueryforemail = strUnionQuery.Substring(0, strUnionQuery.Length - 11)
            Dim strCombinedQuery As String = String.Empty
            strCombinedQuery = strQueryforemail

            emailReportQuery = strCombinedQuery
            ' The combined query is both returned through emailReportQuery and added to
            ' SQLQueryList, which export reads.
            InputExportSettings.SQLQueryList.Add(strCombinedQuery)
        Else
            ' For non-permission reports, the stored Selected_ReportQuery is used as-is. It is
            ' added to both the email list and the export list.
            objreportMain.EnumMode = ADConnectionManager.EnumerationMode
            InputExportSettings.ReportGenerateDate = Selected_ReportGenerated
            InputExportSettings.ApplicationDirectoryPath = mGlob.CurrentPath("", True)

            InputExportSettings.ReportName = ReportName
            emailReportQuery = Selected_ReportQuery
            InputExportSettings.SQLQueryListExpEmail.Add(Selected_ReportQuery)
            InputExportSettings.SQLQueryList.Add(emailReportQuery)
        End If
    End Sub


    ''' <summary>
    ''' The below function is used to collect Export query while all Folder
    ''' </summary>
    ''' <param name="InputExportSettings"></param>
    ''' <param name="emailReportQuery"></param>
    ''' <remarks></remarks>
    Public Sub CollectExportQuery(ByRef InputExportSettings As ExportSettingsInfo, ByRef emailReportQuery As String)

        Dim objreportMain As Reports
        Dim strTableName As String = String.Empty
        Dim toAdd As String = String.Empty
        objreportMain = New Reports()
        ' Same shared-handler and Reports setup as CollectSQLExportQuery, except that IsSQLExport
        ' is never set here.
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            MainModule.GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objreportMain.GObj_DataHandler = MainModule.GObj_DataHandler
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & mobjBRSelectonInfo.ReportKey
        If mobjBRSelectonInfo.IspermissionReport = True Then
            Dim SelectedReportKey As String = String.Empty
            SelectedReportKey = mobjBRSelectonInfo.ReportKey
            Select Case SelectedReportKey
                Case "Report214", "Report211", "Report222"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                Case "Report215", "Report225", "Report212", "Report223"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                Case "Report224"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID

            End Select

            ' Both branches fill the settings the same way and return Selected_ReportQuery. They
            ' add it only to SQLQueryListExpEmail, not to SQLQueryList.
            InputExportSettings.ReportGenerateDate = Selected_ReportGenerated

            InputExportSettings.ApplicationDirectoryPath = mGlob.CurrentPath("", True)

            InputExportSettings.ReportName = ReportName

            ReportName = ReportName
            emailReportQuery = Selected_ReportQuery
            InputExportSettings.SQLQueryListExpEmail.Add(Selected_ReportQuery)

        Else
            InputExportSettings.ReportGenerateDate = Selected_ReportGenerated
            InputExportSettings.ApplicationDirectoryPath = mGlob.CurrentPath("", True)

            InputExportSettings.ReportName = ReportName
            ReportName = ReportName
            emailReportQuery = Selected_ReportQuery
            InputExportSettings.SQLQueryListExpEmail.Add(Selected_ReportQuery)
        End If

    End Sub

    ''' <summary>
    ''' For permission reports only, builds one SQL query that joins every non-blank folder's
    ''' order-free query with UNION ALL, then appends the GROUP BY and ORDER BY clauses once at the
    ''' end. For other reports, the settings and emailReportQuery are left untouched.
    ''' </summary>
    Public Sub CollectEmailQueryForSQL(ByRef InputExportSettings As ExportSettingsInfo, ByRef emailReportQuery As String)

        Dim objreportMain As Reports
        Dim intRptCounter As Integer
        Dim sqlBuilder As String
        ' Uses an invariant-culture, case-insensitive comparer, so statements that differ only in
        ' letter case count as duplicates.
        Dim addedStatements As New System.Collections.Generic.HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
        Dim strTableName As String = String.Empty
        Dim toAdd As String = String.Empty

        objreportMain = New Reports()
        If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
            MainModule.GObj_DataHandler.Gstr_TableTimeStamp = "BR"
        End If
        objreportMain.GObj_DataHandler = MainModule.GObj_DataHandler
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & mobjBRSelectonInfo.ReportKey
        If mobjBRSelectonInfo.IspermissionReport = True Then
            Dim strReportKey As String = String.Empty
            strReportKey = mobjBRSelectonInfo.ReportKey
            Select Case strReportKey
                Case "Report214", "Report211", "Report222"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                Case "Report215", "Report225", "Report212", "Report223"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
                Case "Report224"
                    objreportMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    objreportMain.IncludeMembership = mobjBRSelectonInfo.IncludeMembership
                    objreportMain.IncludeSID = mobjBRSelectonInfo.IncludeSID
            End Select

            For intRptCounter = 0 To UBound(mobjBRSelectonInfo.SharedFolderList)
                Dim IsFirstRow = (intRptCounter = 0)
                If Not (mGlob.ISEmpty(Trim(mobjBRSelectonInfo.SharedFolderList(intRptCounter)))) Then
                    objreportMain.PutUNCFolderPathName(mobjBRSelectonInfo.SharedFolderList(intRptCounter))

                    ' A statement is skipped when it equals, ignoring case, any statement already
                    ' added. Folders A, A, B and folders A, B, A both give "qA UNION ALL qB".
                    If addedStatements.Add(objreportMain.QueryWithoutOrder) Then
                        ' sqlBuilder starts as Nothing, which IsNullOrWhiteSpace treats as empty,
                        ' so no separator goes before the first statement. Query qA gives "qA",
                        ' then qB gives "qA UNION ALL qB".
                        If Not (String.IsNullOrWhiteSpace(sqlBuilder)) Then
                            sqlBuilder = sqlBuilder & Space(1) & "UNION ALL" & Space(1)
                        End If
                        sqlBuilder = sqlBuilder & objreportMain.QueryWithoutOrder
                    End If
                End If
            Next
            ' GroupBy and OrderBy are read from the Reports object after the last folder was set.
            ' If no folder added a statement, the result holds only a leading space and these
            ' clauses.
            sqlBuilder = sqlBuilder & Space(1) & objreportMain.GroupBy & objreportMain.OrderBy
            InputExportSettings.SQLQueryListExpEmail.Add(sqlBuilder)
            ' Rebuilds the list without exact duplicate entries, using the default case-sensitive
            ' string comparison, and assigns a new list to the settings object.
            InputExportSettings.SQLQueryListExpEmail = (From rec In InputExportSettings.SQLQueryListExpEmail Select rec Distinct).ToList
            ' The same text added to SQLQueryListExpEmail is handed back to the caller for
            ' emailing.
            emailReportQuery = sqlBuilder
        End If
    End Sub

End Class
End Namespace
