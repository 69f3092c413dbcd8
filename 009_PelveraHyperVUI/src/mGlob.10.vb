' Runs or reloads one Hyper-V report for the form and resource held in the shared
' GObj_DataHandler, then hands the result to that form's report viewer. For the listed resources
' it first reads any saved tblStatus row for the domain and report, so the caller can get back the
' last report date and status. Collection only starts once ADConnectionManager.GetBindingOptions
' succeeds. A resource-specific collector is then created late-bound and given the data handler,
' connection manager, enumeration mode and domain credentials. Its Collect result drives the
' letters appended to the form's Tag and the JobPanel flags, and window painting stays locked
' while it runs.
Imports System.Management
Imports System.DirectoryServices


Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security.Permissions
Imports Hyper_V_Suite_Common
Imports Pelvera.Common.Utilities
Imports Pelvera.Common.SQLDB
Imports Pelvera.Hyper_V.Core

Imports Pelvera.DirectoryServices

Imports System.Management.Automation
Imports System.Management.Automation.Runspaces

Imports Pelvera.Management.TaskScheduler
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.Compatibility
Imports Hyper_V_Suite_Common.NativeMethods


Partial Public Module mGlob

#Region "Show Reports"

    ''' <summary>
    ''' ReportGenerated and ReportStatus are outputs: they are filled from the saved status row and
    ''' may be updated again by Collect. ABForced is copied into GBln_RsForced, then overwritten
    ''' with True before any collection.
    ''' </summary>
    Public Sub ShowReport(ABForced As Boolean, ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        ' Any failing statement is skipped, not raised. If creating or calling the late-bound
        ' collector fails, blnRes keeps its last value, so a failed Collect leaves it False and
        ' the viewer is not updated.
        On Error Resume Next

        ' Receives the status text written by Collect and is later compared with "Canceled" and
        ' "Done" to decide which Tag letters are added.
        Dim GStr_RsType As String = ""
        Dim GBln_RsForced As Boolean
        Dim GNum_RsCount As Short

        Dim strSql As String
        Dim bln As Boolean
        Dim blnRes As Boolean
        Dim myrptVwr As Object
        Dim oProdInfo As Object
        GBln_RsForced = ABForced
        Dim GASVersion As String = ""
        ' Every .member below reads or writes the shared module-level data handler, so the form,
        ' resource, domain and host seen here are whatever the caller last set on it.
        With GObj_DataHandler
            ' Leaving here also skips the Exit_Sub code, so GStr_Host is not cleared and the
            ' window lock is not touched on this path.
            If .GFrm Is Nothing Then Exit Sub

            Dim Ih As Integer

            ' The form's window handle, as an Integer, is passed to the extended Collect calls.
            Ih = .GFrm.Handle.ToInt32
            ' The saved-status lookup runs only when the caller did not ask for the dialog and the
            ' resource is one of these twelve names, VMSettings included.
            If ShowDialog = False And (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or _
            .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or _
            .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings") Then

                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or _
                   .GStr_Resource = "HardDisk" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings" Then
                    ' Takes the text after the first "-" in GStr_Tab as the report name. For
                    ' example, "Host-Memory" gives "Memory". With no "-", InStr returns 0 and Mid$
                    ' from position 1 keeps the whole string.
                    Dim strTableName As String = Mid$(.GStr_Tab, InStr(.GStr_Tab, "-") + 1)
                    Dim sqlstr As String = String.Empty
                    Dim sqlBestTime As String = String.Empty

                    ' The two queries differ only in the brackets around tblStatus. Any
                    ' BackEndDatabase value other than 0 or 1 leaves both strings empty.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                        sqlstr = "Select ReportStatus from tblStatus Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                        sqlBestTime = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                        sqlstr = "Select ReportStatus from [tblStatus] Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                        sqlBestTime = "Select ReportStatus,ReportDate from [tblStatus] Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                    End If

                    ' ShowDialog becomes True when no status row exists for this domain and
                    ' report. IIf evaluates both DbName and SingleSQLDbName before picking the one
                    ' that matches the back end.
                    ShowDialog = Not HasData(sqlstr, (IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource))))

                    ' A saved row exists, so its ReportDate and ReportStatus are copied into the
                    ' ByRef outputs.
                    If Not ShowDialog Then

                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                            GetReportStatusWithTableName(sqlBestTime, (IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource))), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(sqlBestTime, (IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource))), ReportGenerated, ReportStatus)
                        End If
                    End If

                End If

            End If

            Dim strDomain As String
            strDomain = GObj_DataHandler.GstrCustomDomainName
            Dim blnetCancelled As Boolean = False
            Dim SelectedCustomDomainName As String = ""
            ' Collection only proceeds when binding options for the custom domain name are
            ' obtained. Otherwise the method goes straight to unlocking and cleanup.
            If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(strDomain, blnetCancelled, Nothing) = True Then
                .GFrm.Refresh()
                Dim blnShowDlg As Boolean
                Dim TotalRecords As Integer
                blnShowDlg = True
                ABForced = True
                ' Suppresses repainting of the form while collection runs. Both
                ' LockWindowUpdate(0) calls below release it.
                Call LockWindowUpdate(.GFrm.Handle.ToInt32)
                Cursor.Current = Cursors.WaitCursor
                Dim blnOnErr As Boolean
                blnOnErr = False

                System.Windows.Forms.Application.DoEvents()
                If blnOnErr = True Then GoTo Exit_Sub
                Dim strDomainName As String
                Dim strResourceName As String

                strDomainName = IIf(Len(.GStr_Domain) = 0, .GStr_Host, .GStr_Domain)
                strResourceName = .GStr_Resource
                ' Clears the C, D, V and F flags so they reflect only this run; they are added back
                ' after collection.
                .GFrm.Tag = Replace(.GFrm.Tag, "C", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "D", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "V", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "F", "")

                ' Late-bound collector chosen by resource name. Every member used on it (Collect,
                ' Query, IsCustomized, IsFiltered, credentials) is resolved at run time.
                oProdInfo = CreateObjectForHyperVManager(strResourceName)
                oProdInfo.GObj_DataHandler = GObj_DataHandler

                ' These eleven resources share the connection-manager setup and the optional
                ' Active Directory refresh. VMSettings has its own branch, and every other
                ' resource uses the short Collect.
                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Then

                    oProdInfo.ConnectionMGRObject = Hyper_V_Suite_Common.mVariables.gobjConnectionMGR

                    Dim strDomainTemp As String
                    strDomainTemp = GObj_DataHandler.GStr_Domain
                    oProdInfo.EnumMode = Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode


                    ' The AD computer list is refreshed only in SQL-database enumeration mode and
                    ' only when the form has not been cancelled.
                    If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumOption.UseSQLDB Then
                        If Not .GFrm.IsCancelled Then
                            Dim TablePrefixName As String
                            TablePrefixName = String.Empty
                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                                ' Only the SQL Server back end (1) uses a table-name prefix. Back
                                ' end 0 keeps an empty prefix.
                                TablePrefixName = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
                            End If

                            Dim bln_Result As Boolean
                            ' Gathers the domain's AD computers into the report database for this
                            ' resource. A False result triggers the check below.
                            bln_Result = Hyper_V_Suite_Common.ADConnectionManager.CollectADComputersInDomain(strDomainTemp, IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), TablePrefixName, True, True, True)
                            If bln_Result = False Then

                                If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumOption.UseSQLDB Then
                                    ' Single quotes in the domain are doubled so the name stays
                                    ' one SQL literal. For example, a'b becomes a''b.
                                    Dim strCheckCmd As String = "Select * from [" & TablePrefixName & "tblADServers] where DomainName='" & Replace(strDomainTemp, "'", "''") & "'"
                                    Dim DBTableName As String = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, CurrentPath("HyperVMain.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName)

                                    ' If server rows for the domain are still present, the stored
                                    ' report data is kept. Otherwise every WMI table for this tab
                                    ' and the domain's tblStatus entry are emptied.
                                    If HasData(strCheckCmd, DBTableName) Then
                                    Else
                                        Dim mTbles() As String
                                        mTbles = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then

                                            For Each StrTableName As String In mTbles
                                                ' Deletes only the rows whose DomainName matches,
                                                ' then the status row keyed by CollectionKey. This
                                                ' keeps a later status lookup from reporting data
                                                ' that no longer exists.
                                                ZapSQLTable(StrTableName, .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                                            Next
                                            ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                                        Else
                                            For Each StrTableName As String In mTbles
                                                Zap(StrTableName, .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                                            Next
                                            Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If

                    Dim SelDomainNameWithoutCore As String = strDomainTemp
                    ' Looks up the stored account for the domain and passes the collector's
                    ' ConnectAsUserName and ConnectAsUserPassword members as the targets.
                    Hyper_V_Suite_Common.ADConnectionManager.GetUserNamePasswordForDomain(strDomainTemp, oProdInfo.ConnectAsUserName, oProdInfo.ConnectAsUserPassword)
                    blnRes = True

                    If blnShowDlg Then
                        ' Reset to False first so that a Collect call skipped by the error handler
                        ' counts as a failure.
                        blnRes = False
                        blnRes = oProdInfo.Collect(GStr_RsType, ABForced, Ih, GNum_RsCount, GASVersion, ReportGenerated)
                    Else

                        GStr_RsType = ReportStatus
                    End If
                    ' Runs the same server-row check and per-domain purge as above, but only when
                    ' no collection ran in this call and the form is cancelled.
                    If (Not blnShowDlg AndAlso .GFrm.IsCancelled) Then
                        If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumOption.UseSQLDB Then
                            strDomainTemp = "Select * from [" & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblADServers] where DomainName='" & Replace(strDomainTemp, "'", "''") & "'"
                            Dim DBTableName As String = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1, CurrentPath("HyperVMain.lst", True), .SingleSQLDbName("."))
                            If HasData(strDomainTemp, DBTableName) Then
                            Else
                                Dim mTbles() As String
                                mTbles = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                                    For Each StrTableName As String In mTbles
                                        Zap(StrTableName, .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                                    Next
                                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                                Else
                                    For Each StrTableName As String In mTbles
                                        ZapSQLTable(StrTableName, .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                                    Next
                                    ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                                End If
                            End If
                        End If

                    End If


                ' VMSettings gets the connection manager, enumeration mode and credentials, but no
                ' AD computer refresh and no purge.
                ElseIf .GStr_Resource = "VMSettings" Then

                    oProdInfo.ConnectionMGRObject = Hyper_V_Suite_Common.mVariables.gobjConnectionMGR
                    Dim strDomainTemp As String
                    strDomainTemp = GObj_DataHandler.GStr_Domain

                    oProdInfo.EnumMode = Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode
                    Hyper_V_Suite_Common.ADConnectionManager.GetUserNamePasswordForDomain(strDomainTemp, oProdInfo.ConnectAsUserName, oProdInfo.ConnectAsUserPassword)

                    blnRes = True
                    If blnShowDlg Then
                        blnRes = False
                        blnRes = oProdInfo.Collect(GStr_RsType, ABForced, Ih, GNum_RsCount, GASVersion, ReportGenerated)
                    Else
                        GStr_RsType = ReportStatus

                    End If

                Else
                    ' Any other resource uses the three-argument Collect, with no form handle or
                    ' count.
                    blnRes = oProdInfo.Collect(GStr_RsType, ABForced, ReportGenerated)
                End If
            End If
            ' Releases the paint lock before the form is updated with the results.
            Call LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()

            If blnRes Then
                ' "C" is added only for resources outside the eleven-name list. For those eleven,
                ' a "Canceled" status leaves the Tag without "C".
                If (.GStr_Resource = "NetworkConfigurations" Or _
                    .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or _
                    .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking") = False Then


                    If GStr_RsType = "Canceled" Then
                        .GFrm.Tag = .GFrm.Tag & "C"
                    End If
                End If

                ' Because the four letters were removed earlier, each one now reflects only this
                ' run's Done, customized and filtered results.
                If GStr_RsType = "Done" Then
                    .GFrm.Tag = .GFrm.Tag & "D"
                End If

                If oProdInfo.IsCustomized Then
                    .GFrm.Tag = .GFrm.Tag & "V"
                End If
                If oProdInfo.IsFiltered Then
                    .GFrm.Tag = .GFrm.Tag & "F"
                End If
                ' Keeps the report panels in step with the customized and filtered state of this
                ' report.
                If oProdInfo.IsCustomized = True Then
                    JobPanel.IsCustomized = True
                Else
                    JobPanel.IsCustomized = False
                End If
                If oProdInfo.IsFiltered = True Then
                    JobPanel.IsFiltered = True
                Else
                    JobPanel.IsFiltered = False
                End If

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase <> 0 Then
                End If

                ' The viewer gets the collector's query, the back-end database name and the report
                ' date produced by this run.
                .GFrm.ReportViewerSQLQuery = oProdInfo.Query
                .GFrm.ReportDBName = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("."), .SingleSQLDbName("."))
                .GFrm.ReportDate = ReportGenerated

            End If

            ' Drops the collector's link to the shared data handler before releasing the collector
            ' itself.
            oProdInfo.GObj_DataHandler = Nothing

            oProdInfo = Nothing

            .GFrm.Enabled = True

            ' Events reports clear the host here as well as at Exit_Sub.
            If .GStr_Resource = "Events" Then
                .GStr_Host = ""
            End If

            Cursor.Current = Cursors.Default

        End With
' Reached both by falling through and by the jump when blnOnErr is True, so the lock release and
' host reset happen on both paths.
Exit_Sub:

        Call LockWindowUpdate(0)
        ' Clearing the shared host means a later call sees an empty host unless the caller sets it
        ' again.
        GObj_DataHandler.GStr_Host = ""

    End Sub
#End Region

End Module
