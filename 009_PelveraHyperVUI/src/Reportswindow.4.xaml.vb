' Refreshes the report tab of this UserControl for the resource chosen in tvwConfiguredHost.
' TabClicked loads the selected node, makes sure the back-end tables exist, takes the ListView and
' GridView from the selected tab, and runs the host, domain or VM report. It then fills the grid
' from the query and database name held on GObj_DataHandler.GFrm and copies them onto JobPanel and
' this control. ValidateToolBarColor and SetStatus then walk the same tab layout to find toolbar
' buttons and status TextBlocks. JobPanel content is searched one Content level deeper than plain
' panel content.
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.cElements
Imports Hyper_V_Suite_Common.cHyper_V_Server

Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Management

Partial Public Class Reportswindow
    Inherits UserControl

    ''' <summary>
    ''' Set True once a non-domain node passes the check in TabClicked, and set back to False at the
    ''' end of the fill.
    ''' </summary>
    Dim blnLoaded As Boolean

    ''' <summary>
    ''' ReportGenerated and ReportStatus are ByRef so the generate and show calls can pass results
    ''' back to the caller. Every exception is logged and swallowed, so callers get no error.
    ''' </summary>
    Public Sub TabClicked(ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, Optional ByVal ABShowDialog As Boolean = True)


        ' New placeholder controls, so the clearing steps still have objects to work on when the
        ' tab holds no ListView.
        Dim lstviewResults As New ListView
        Dim gridview1 As New GridView
        Dim tvSelected As New System.Windows.Controls.TreeView

        Try
            ' The TreeView created above is dropped in favour of the configured host tree.
            tvSelected = tvwConfiguredHost

            Call LoadSelectedResourceNode(tvSelected)


            ' Domain nodes stop here, after LoadSelectedResourceNode but before blnLoaded is set or any
            ' store is checked, so the report tab is left untouched.
            If tvSelected.SelectedItem.Tag = "Domain" Then Exit Sub
            blnLoaded = True

            ' Only a non-empty SelectedDomain overrides the custom domain name; otherwise the
            ' earlier value stays.
            If Not String.IsNullOrEmpty(SelectedDomain) Then
                GObj_DataHandler.GstrCustomDomainName = SelectedDomain
            End If

            ' The table check matches the back end; any other BackEndDatabase value skips it.
            If ADConnectionManager.BackEndDatabase = BackEndDB.MSAccess Then
                GObj_DataHandler.CheckDb(".")
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDB.MSSqlServer Then
                GObj_DataHandler.CheckSQLDBTables(".")
            End If
            If Not tbcReports Is Nothing Then
                ' The trimmed header is reused below as the suffix of the report name.
                GObj_DataHandler.GStr_Tab = tbcReports.SelectedItem.Header.Trim

                ' A JobPanel wraps its layout in its own Content, hence the extra .Content step in
                ' the loop below.
                If TypeOf tbcReports.SelectedItem.content Is JobPanel Then
                    Dim Jobpnl As JobPanel = tbcReports.SelectedItem.Content
                    ' The resource name comes from the JobPanel Tag only when one is set;
                    ' otherwise GStr_Resource keeps its previous value.
                    If Not IsNothing(Jobpnl.Tag) And Not Hyper_V_Suite_Common.mGlob.ISEmpty(Jobpnl.Tag) Then
                        GObj_DataHandler.GStr_Resource = CStr(Jobpnl.Tag)
                    End If

                    ' The loop does not stop at the first match, so the last ListView among the
                    ' children is used.
                    For Each outerelem As Object In tbcReports.SelectedItem.content.Content.children

                        If outerelem.GetType().ToString = "System.Windows.Controls.ListView" Then
                            lstviewResults = CType(outerelem, ListView)
                            gridview1 = TryCast(CType(outerelem, Object).view, GridView)
                        End If
                    Next
                Else
                    ' For plain panel content, the resource name is the Name of this control's
                    ' Parent, read late-bound.
                    Dim o As Object = Parent
                    GObj_DataHandler.GStr_Resource = o.Name

                    For Each elem As Object In tbcReports.SelectedItem.content.children

                        If elem.GetType().ToString = "System.Windows.Controls.ListView" Then
                            lstviewResults = CType(elem, ListView)
                            gridview1 = TryCast(CType(elem, Object).view, GridView)
                        End If
                    Next

                End If

                ' The grid is cleared before generating, so a failed generation or fill does not
                ' leave the previous resource's rows on screen.
                lstviewResults.ItemsSource = Nothing
                gridview1.Columns.Clear()
                ' At most one branch runs. With none of the flags set, no report is generated, but
                ' the grid is still filled from what GFrm holds.
                If IS_RESOURCE_HOST Then

                    GenerateReportForHost(ABForced, ABShowDialog, ReportGenerated, ReportStatus, CustomFields, Nothing)
                ElseIf IS_RESOURCE_DOMAIN Then

                    ShowReport(ABForced, ABShowDialog, ReportGenerated, ReportStatus)

                ElseIf IS_RESOURCE_VM Then

                    GenerateReportForVM(ABForced, ABShowDialog, ReportGenerated, ReportStatus, CustomFields, Nothing)

                End If
                If ADConnectionManager.BackEndDatabase = BackEndDB.MSAccess Then
                    Dim obj As Object = GObj_DataHandler.GFrm
                    ' Access path: the query and database name are read from GFrm and written back
                    ' after FillDGridEx. If the fill changes them through its parameters, GFrm
                    ' keeps the change.
                    Dim Query As String = CType(obj, Object).ReportViewerSQLQuery
                    Dim gfrmobj As Object = GObj_DataHandler.GFrm
                    Dim ReportDBName As String = CType(gfrmobj, Object).ReportDBName

                    Dim WhereClause As String = ""
                    Dim BinsertColumn As Boolean = False
                    Dim BColumnEdit As Boolean = True

                    FillDGridEx(lstviewResults, gridview1, Query, ReportDBName, WhereClause, BinsertColumn, BColumnEdit, False)

                    CType(gfrmobj, Object).ReportDBName = ReportDBName
                    CType(obj, Object).ReportViewerSQLQuery = Query
                Else

                    Dim obj As Object = GObj_DataHandler.GFrm
                    ' In the SQL Server path the names are swapped: ReportDBName holds the query
                    ' and Query holds the database name. The write-back below uses the same swap,
                    ' so each property gets its own value back.
                    Dim ReportDBName As String = CType(obj, Object).ReportViewerSQLQuery()
                    Dim gfrmobj As Object = GObj_DataHandler.GFrm
                    Dim Query As String = CType(gfrmobj, Object).ReportDBName

                    Dim WhereClause As String = ""
                    Dim BColumnEdit As Boolean = False
                    ' The edit and insert flags are the reverse of the Access path, and they are
                    ' passed in the opposite order.
                    Dim BinsertColumn As Boolean = True

                    FillDGridSQLEX(lstviewResults, gridview1, ReportDBName, Query, WhereClause, BColumnEdit, BinsertColumn, False)

                    CType(gfrmobj, Object).ReportDBName = Query

                    CType(obj, Object).ReportViewerSQLQuery = ReportDBName
                End If

                ' Copies what GFrm holds after the fill onto JobPanel and this control, so all three
                ' agree.
                JobPanel.ReportViewerQuery = GObj_DataHandler.GFrm.ReportViewerSQLQuery
                ReportViewerSQLQuery = GObj_DataHandler.GFrm.ReportViewerSQLQuery
                JobPanel.RDBName = GObj_DataHandler.GFrm.ReportDBName
                ReportDBName = GObj_DataHandler.GFrm.ReportDBName

                ' ReportDate is also shown by SetStatus as the generation time.
                JobPanel.RGeneratedDate = ReportDate

                ' For example, resource "VM1" with tab header " Disks " gives the report name
                ' "VM1-Disks"; resource "Summary" gives "Summary-Disks".
                If GObj_DataHandler.GStr_Resource = "Summary" Then
                    JobPanel.RReportName = "Summary-" & (CType(tbcReports.SelectedItem, Object).Header.trim)
                Else
                    JobPanel.RReportName = GObj_DataHandler.GStr_Resource & "-" & (CType(tbcReports.SelectedItem, Object).Header.trim)
                End If
                ' The list view and toolbar are checked first, then the button colours and status
                ' text, both of which read the JobPanel state set above.
                ValidateListView(lstviewResults)
                ValidateToolBarControls()

                Call ValidateToolBarColor()
                Call SetStatus()
                blnLoaded = False
            End If
        Catch ex As Exception
            ' Errors are logged under the name "NodeClicked".
            WriteToLog(Err.Number, ex.Message, "Reportswindow", "NodeClicked")
        End Try

    End Sub
  
    ''' <summary>
    ''' Finds btnCustomize and btnFilter in a ToolBar inside the tab's StackPanels and turns each
    ''' Coral while JobPanel reports it customized or filtered. If no ToolBar is found, the placeholder
    ''' buttons take the change and nothing visible happens.
    ''' </summary>
    Public Sub ValidateToolBarColor()
        Dim btnFilter As New System.Windows.Controls.Button
        Dim cmdEnableCustmization As New System.Windows.Controls.Button
        Dim cmdEnableFilter As New System.Windows.Controls.Button
        Try
            If TypeOf CType(tbcReports.SelectedItem, Object).Content Is JobPanel Then

                For Each outerelem As Object In tbcReports.SelectedItem.content.Content.children

                    If outerelem.GetType().ToString = "System.Windows.Controls.StackPanel" Then

                        For Each elem As Object In outerelem.Children

                            If elem.GetType().ToString = "System.Windows.Controls.ToolBar" Then

                                cmdEnableCustmization = elem.FindName("btnCustomize")
                                cmdEnableFilter = elem.FindName("btnFilter")

                                ' Exit For leaves only the inner loop, so a ToolBar in a later
                                ' StackPanel replaces the buttons found earlier.
                                Exit For
                            End If
                        Next

                    End If

                Next
            Else

                For Each outerelem As Object In tbcReports.SelectedItem.content.children

                    If outerelem.GetType().ToString = "System.Windows.Controls.StackPanel" Then

                        For Each elem As Object In outerelem.Children

                            If elem.GetType().ToString = "System.Windows.Controls.ToolBar" Then


                                cmdEnableCustmization = elem.FindName("btnCustomize")
                                cmdEnableFilter = elem.FindName("btnFilter")

                                Exit For
                            End If
                        Next

                    End If

                Next


            End If
            ' The buttons are only ever enabled here. The else branch clears the highlight but
            ' does not disable the button.
            If JobPanel.IsCustomized = True Then
                cmdEnableCustmization.Background = Brushes.Coral
                cmdEnableCustmization.IsEnabled = True
            Else
                cmdEnableCustmization.Background = Nothing
            End If
            If JobPanel.IsFiltered = True Then
                cmdEnableFilter.Background = Brushes.Coral
                cmdEnableFilter.IsEnabled = True
            Else
                cmdEnableFilter.Background = Nothing
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Reportswindow", "ValidatedToolBarColor")
        End Try
    End Sub
    ''' <summary>
    ''' Finds lblDcStatus, lblGenerate and lblFiltered in the StackPanels of the selected tab and
    ''' writes status, filter and date text into them. A label that is not found stays a hidden
    ''' placeholder. SetStatus has no Try of its own, so errors raised while TabClicked calls it
    ''' fall into that method's catch.
    ''' </summary>
    Public Sub SetStatus()
        Dim strExcludeResources As String = String.Empty
        Dim txtstatus As New System.Windows.Controls.TextBlock
        Dim txtfilter As New System.Windows.Controls.TextBlock

        Dim txtGenerate As New System.Windows.Controls.TextBlock

        If TypeOf tbcReports.SelectedItem.content Is JobPanel Then
            For Each outerelem As Object In tbcReports.SelectedItem.content.Content.children

                If outerelem.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                    For Each elem As Object In outerelem.Children
                        If elem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            Select Case elem.Name
                                Case "lblDcStatus"
                                    txtstatus = CType(elem, System.Windows.Controls.TextBlock)
                                Case "lblGenerate"
                                    txtGenerate = CType(elem, System.Windows.Controls.TextBlock)
                                Case "lblFiltered"
                                    txtfilter = CType(elem, System.Windows.Controls.TextBlock)
                            End Select
                        End If
                    Next


                End If
            Next
        Else
            For Each outerelem As Object In tbcReports.SelectedItem.content.children

                If outerelem.GetType().ToString = "System.Windows.Controls.StackPanel" Then
                    For Each elem As Object In outerelem.Children
                        If elem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            Select Case elem.Name
                                Case "lblDcStatus"
                                    txtstatus = CType(elem, System.Windows.Controls.TextBlock)
                                Case "lblGenerate"
                                    txtGenerate = CType(elem, System.Windows.Controls.TextBlock)
                                Case "lblFiltered"
                                    txtfilter = CType(elem, System.Windows.Controls.TextBlock)
                            End Select
                        End If
                    Next
                End If
            Next
        End If
        ' No text is written while GStr_Resource is blank, so the labels keep their earlier
        ' contents.
        If Not String.IsNullOrWhiteSpace(GObj_DataHandler.GStr_Resource) Then
            ' InStr returns a position, and any non-zero position counts as True. "C" is checked
            ' before "D", so a Tag of "CD" shows Canceled.
            If InStr(Me.Tag, "C") Then
                txtstatus.Text = "Status: Canceled"
            ElseIf InStr(Me.Tag, "D") Then
                txtstatus.Text = "Status: Success"
            Else
                ' With neither letter in Tag, the ReportStatus member is shown as it stands.
                txtstatus.Text = "Status: " & ReportStatus
            End If

            ' The filter letter is checked on its own, so "DF" shows Success together with Filter:
            ' Applied.
            If InStr(Me.Tag, "F") Then
                txtfilter.Text = "Filter: Applied"
            Else
                txtfilter.Text = "Filter: Not Applied"
            End If

            txtGenerate.Text = "Generated on: " & ReportDate

        End If
    End Sub
   
End Class
