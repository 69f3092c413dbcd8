' Runs one report collection for the resource named in the shared GObj_DataHandler and pushes the
' results back into its form (GFrm) and into JobPanel. Collection happens only when
' ADConnectionManager finds binding options for the host. A collector object chosen by resource
' name is then set up with connection settings and credentials, or not, and its Collect method
' fills the report date and status. Results return through the ByRef parameters and as single
' letters appended to GFrm.Tag. Window painting is locked around the collection and unlocked
' afterwards.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer

Partial Public Module mGlob


    ''' <summary>
    ''' ShowDialog only decides whether the form refreshes for the listed resources. ReportGenerated
    ''' is filled by Collect and then copied to the form's ReportDate. VMSettingTable is set only
    ''' for the VMSettings resource.
    ''' </summary>
    Public Sub GenerateReportForVM(ByVal ABForced As Boolean, ByVal ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, ByRef CustomFields As String, Optional ByRef VMSettingTable As DataTable = Nothing)
        ' Any runtime error, including a failed late-bound call on the collector, moves on to the
        ' next statement. If a step fails, CollectStatus can stay False and the form results are
        ' then left unchanged.
        On Error Resume Next
        Dim IsScanStatus, CollectStatus, CollectRan As Boolean
        Dim Var_ScanBeginTime, Var_CollectBeginTime As Integer
        Dim TStr_ErrorMessage As String = "", StrFiltered As String = ""
        Dim ThApCo As Boolean
        Dim RepoVersion As Short
        Dim var As Object

        With GObj_DataHandler
            ' With no form there is nothing to report into, so the method returns before locking
            ' the window or touching the host.
            If .GFrm Is Nothing Then
                Exit Sub
            End If
            Var_ScanBeginTime = .GFrm.Handle.ToInt32
            Dim _domainName = GObj_DataHandler.GStr_Host
            Dim _hasBindingOptions As Boolean = False
            ' Without binding options the collection block is skipped. CollectStatus stays False,
            ' so no form results are written, and CollectRan stays False, so the Events host is
            ' not rewritten.
            If ADConnectionManager.GetBindingOptionsForHost(_domainName, _hasBindingOptions, Nothing) Then
                CollectRan = True
                ' The listed resources refresh the form only when ShowDialog is set, while
                ' VMSettings refreshes it whenever it is the resource.
                If (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication") And ShowDialog Then
                    .GFrm.Refresh()
                    ThApCo = True
                ElseIf .GStr_Resource = "VMSettings" Then
                    .GFrm.Refresh()
                    ThApCo = True
                End If
                ' Stops the form from repainting during the collection. The later
                ' LockWindowUpdate(0) calls release it.
                LockWindowUpdate(.GFrm.Handle.ToInt32)
                Cursor.Current = Cursors.WaitCursor
                IsScanStatus = False
                ' Lets pending window messages run before the collection, which may take some
                ' time.
                System.Windows.Forms.Application.DoEvents()
                If IsScanStatus Then GoTo ExitSub2
                Dim VarDb_Domain As String
                Dim VarDb_Resource As String
                ' Falls back to the host when no domain is set, so an empty GStr_Domain with
                ' GStr_Host "hv01" gives "hv01".
                VarDb_Domain = IIf(Len(.GStr_Domain) = 0, .GStr_Host, .GStr_Domain)
                VarDb_Resource = .GStr_Resource
                ' Removes every C, D, V and F from the tag so that only this run's results set them
                ' again below.
                .GFrm.Tag = Replace(CStr(.GFrm.Tag), "C", "")
                .GFrm.Tag = Replace(CStr(.GFrm.Tag), "D", "")
                .GFrm.Tag = Replace(CStr(.GFrm.Tag), "V", "")
                .GFrm.Tag = Replace(CStr(.GFrm.Tag), "F", "")
                ' The collector is held as Object, so every member used below is resolved at run
                ' time by name.
                var = CreateObjectForHyperVManager(VarDb_Resource)
                var.GObj_DataHandler = GObj_DataHandler

                If (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication") Then
                    ' The collector shares the global connection manager and the current
                    ' enumeration mode. The host's user name and password are passed to the
                    ' collector's credential properties by reference.
                    var.ConnectionMGRObject = Hyper_V_Suite_Common.mVariables.gobjConnectionMGR
                    Dim _domain As String = GObj_DataHandler.GStr_Domain
                    Dim _host As String = GObj_DataHandler.GStr_Host
                    var.EnumMode = ADConnectionManager.EnumerationMode
                    ADConnectionManager.GetUserNamePasswordForDomain(_host, var.ConnectAsUserName, var.ConnectAsUserPassword)
                    ThApCo = True
                    If ThApCo Then
                        ' The extended Collect fills TStr_ErrorMessage, the begin time, the
                        ' version, StrFiltered and ReportGenerated by reference. "Done" in the
                        ' message later adds "D" to the tag.
                        CollectStatus = var.Collect(TStr_ErrorMessage, ABForced, Var_CollectBeginTime, RepoVersion, StrFiltered, ReportGenerated)
                    Else
                        TStr_ErrorMessage = ReportStatus
                    End If
                    ' With ThApCo True, this test passes only when the form was not cancelled.
                    If (Not ThApCo OrElse (ThApCo AndAlso .GFrm.IsCancelled)) = False Then
                        If ADConnectionManager.EnumerationMode = EnumerationModeOptions.Current Then
                            ' Looks for a tblADServers row for this domain. Single quotes are
                            ' doubled, so a'b is queried as a''b.
                            Dim _query As String = "Select * from [" & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblADServers] where DomainName='" & Replace(_domain, "'", "''") & "'"
                            ' Access reads from the HyperVMain.lst path, while SQL Server uses the
                            ' single SQL database name.
                            Dim _serverName As String = IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseOptions.MSAccess, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), .SingleSQLDbName("."))
                            ' If the domain is not listed, its rows are deleted from every WMI
                            ' table for this resource and tab, along with its tblStatus row for
                            ' this collection key.
                            If HasData(_query, _serverName) = False Then
                                Dim WBEMTables As String() = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                Dim Table As String
                                If ADConnectionManager.BackEndDatabase = BackEndDatabaseOptions.MSAccess Then
                                    For Each Table In WBEMTables
                                        Zap(Table, .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                                    Next
                                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                                Else
                                    For Each Table In WBEMTables
                                        ZapSQLTable(Table, .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                                    Next
                                    ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                                End If
                            End If
                        End If
                    End If
                ElseIf (.GStr_Resource = "VMSettings") Then
                    var.ConnectionMGRObject = Hyper_V_Suite_Common.mVariables.gobjConnectionMGR
                    Dim _domain As String = GObj_DataHandler.GStr_Domain
                    Dim _host As String = GObj_DataHandler.GStr_Host
                    var.EnumMode = ADConnectionManager.EnumerationMode
                    ADConnectionManager.GetUserNamePasswordForDomain(_host, var.ConnectAsUserName, var.ConnectAsUserPassword)

                    ThApCo = True
                    If ThApCo Then
                        CollectStatus = var.Collect(TStr_ErrorMessage, ABForced, Var_CollectBeginTime, RepoVersion, StrFiltered, ReportGenerated)
                    Else
                        TStr_ErrorMessage = ReportStatus
                    End If
                    ' Hands the collector's full settings table back to the caller.
                    VMSettingTable = var.AllSettingTable
                Else
                    ' Other resources use the three-argument Collect with no connection or
                    ' credential setup.
                    CollectStatus = var.Collect(TStr_ErrorMessage, ABForced, ReportGenerated)
                End If
            End If
            LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()
            If CollectStatus = True Then


                ' "C" is added only for resources outside the list. For the listed ones,
                ' cancellation is read from GFrm.IsCancelled instead.
                If Not (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking") Then
                    If TStr_ErrorMessage = "Canceled" Then
                        .GFrm.Tag = .GFrm.Tag & "C"
                    End If
                End If
                If TStr_ErrorMessage = "Done" Then
                    .GFrm.Tag = .GFrm.Tag & "D"
                End If
                ' For example, a run that finished with "Done" and was both customized and
                ' filtered appends "DVF".
                If var.IsCustomized Then
                    .GFrm.Tag = .GFrm.Tag & "V"
                End If
                If var.IsFiltered Then
                    .GFrm.Tag = .GFrm.Tag & "F"
                End If
                ' JobPanel's flags follow the collector's flags on every successful run, so
                ' earlier values are replaced.
                If (var.IsCustomized) Then
                    JobPanel.IsCustomized = True
                Else
                    JobPanel.IsCustomized = False
                End If
                If (var.IsFiltered) Then
                    JobPanel.IsFiltered = True
                Else
                    JobPanel.IsFiltered = False
                End If
                If (ADConnectionManager.BackEndDatabase = BackEndDatabaseOptions.MSSQLServer) Then
                End If

                ' Gives the form's report viewer the collector's query, the database matching the
                ' back end, and the report date.
                .GFrm.ReportViewerSQLQuery = var.Query
                .GFrm.ReportDBName = IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseOptions.MSAccess, GObj_DataHandler.DbName("."), .SingleSQLDbName("."))
                .GFrm.ReportDate = ReportGenerated
                ' Clearing first means a failed read of CustomizeFields leaves the caller with an
                ' empty string instead of its earlier value.
                CustomFields = ""
                CustomFields = var.CustomizeFields
            End If
            ' Releases the collector and its link to the shared data handler.
            var.GObj_DataHandler = Nothing
            var = Nothing
            .GFrm.Enabled = True
            If .GStr_Resource = "Events" AndAlso CollectRan Then
                .GStr_Host = StrFiltered
            End If
            Cursor.Current = Cursors.Default
        End With
ExitSub2:
        ' Unlocks again for the jump from the IsScanStatus check, which skips the earlier unlock.
        LockWindowUpdate(0)
        ' Reached on every path that gets past the window check. The host is set to StrFiltered
        ' only for Events when collection ran.
        If GObj_DataHandler.GStr_Resource = "Events" AndAlso CollectRan Then
            GObj_DataHandler.GStr_Host = StrFiltered
        End If
    End Sub
End Module
