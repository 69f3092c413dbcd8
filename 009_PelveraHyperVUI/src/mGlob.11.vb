' Builds a report for the host currently held in GObj_DataHandler and attaches the outcome to its
' form. After checking that the host has binding options, it creates a collector for the selected
' resource and hands it the data handler, connection manager and the domain credentials, then runs
' its Collect. The results come back through the ByRef arguments and onto the form: status letters
' in Tag, the JobPanel flags, and the query, database and date for the report viewer. Window
' repainting is locked while collection runs and released at both the finish and closing labels.
' On Error Resume Next lets the sequence continue past any failing statement.
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Monitor_Analyzer

Partial Public Module mGlob
    ''' <summary>
    ''' ReportGenerated receives the report date from Collect, and CustomFields receives the
    ''' collector's customized fields. VMSettingTable is filled only for the VMSettings resource.
    ''' </summary>
    Public Sub GenerateReportForHost(ByVal ABForced As Boolean, ByVal ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, ByRef CustomFields As String, Optional ByRef VMSettingTable As DataTable = Nothing)
        ' A failing statement is skipped and execution goes on, so later cleanup such as
        ' LockWindowUpdate(0) and restoring the cursor still runs.
        On Error Resume Next
        Dim ValueGet As Boolean
        Dim Action As Boolean
        Dim WinHWND As Integer
        Dim Cancel As Short
        Dim GridHost As String
        Dim Res As String
        Dim DomainKey As String
        Dim obj As Object
        Dim ObjDHInfo As String = ""
        Dim ReportN As String = ""
        Dim strErr As String = ""
        Dim objhdata As Object = Nothing
        Dim objhost As String = ""
        Dim tableList As String()
        Dim tables2Del As String
        Dim Host As String
        With GObj_DataHandler
            ' Without a form there is nowhere to show the report, so the sub leaves before it
            ' locks the window or changes the cursor.
            If .GFrm Is Nothing Then
                Exit Sub
            End If
            WinHWND = .GFrm.Handle.ToInt32
            Dim blnHostExists As Boolean
            blnHostExists = ADConnectionManager.GetBindingOptionsForHost(GObj_DataHandler.GStr_Host, False, Nothing)
            ' Action is still False here, so the block at finish sets no report fields on the
            ' form.
            If blnHostExists = False Then
                GoTo finish
            End If
            ' ValueGet is set only for these grid resources and VMSettings. Other resources go to
            ' the shorter Collect call, which does not look at ValueGet.
            If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Then
                .GFrm.Refresh()
                ValueGet = True
            ElseIf .GStr_Resource = "VMSettings" Then
                .GFrm.Refresh()
                ValueGet = True
            End If
            ' Stops the form from repainting during collection. The lock is released at finish and
            ' again at closing.
            LockWindowUpdate(CInt(.GFrm.Handle.ToInt32()))
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Dim close_res As Boolean = False
            System.Windows.Forms.Application.DoEvents()
            If close_res = True Then GoTo closing
            ' Uses the domain when one is set, otherwise the host. For example, an empty
            ' GStr_Domain with host "HV01" gives "HV01".
            GridHost = CStr(IIf(Len(.GStr_Domain) = 0, .GStr_Host, .GStr_Domain))
            Res = .GStr_Resource
            ' Clearing the C, D, V and F flags first makes the tag reflect only this run; they are
            ' appended again after collection if they still apply.
            .GFrm.Tag = Replace$(.GFrm.Tag, "C", "")
            .GFrm.Tag = Replace$(.GFrm.Tag, "D", "")
            .GFrm.Tag = Replace$(.GFrm.Tag, "V", "")
            .GFrm.Tag = Replace$(.GFrm.Tag, "F", "")
            ' The collector type depends on the resource name. It shares the global data handler
            ' until that reference is cleared after the report fields are set.
            obj = CreateObjectForHyperVManager(Res)
            obj.GObj_DataHandler = GObj_DataHandler
            If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Then
                obj.ConnectionMGRObject = mVariables.gobjConnectionMGR
                DomainKey = GObj_DataHandler.GStr_Domain
                Host = GObj_DataHandler.GStr_Host
                obj.EnumMode = ADConnectionManager.EnumerationMode
                ' Looks up the credentials for the host and writes them into the collector's
                ' ConnectAsUserName and ConnectAsUserPassword through ByRef.
                ADConnectionManager.GetUserNamePasswordForDomain(Host, obj.ConnectAsUserName, obj.ConnectAsUserPassword)
                Action = True
                If ValueGet Then
                    ' Action is reset first because, under Resume Next, a Collect that raises
                    ' skips the assignment and leaves Action False instead of True.
                    Action = False
                    Action = obj.Collect(ObjDHInfo, ABForced, WinHWND, Cancel, objhost, ReportGenerated)
                Else
                    ObjDHInfo = ReportStatus
                End If
                If ValueGet = False AndAlso .GFrm.IsCancelled Then
                    If ADConnectionManager.EnumerationMode = 1 Then
                        ' Apostrophes in the domain are doubled so the SQL literal stays valid.
                        ' For example, a'b becomes a''b.
                        Dim tableName As String = "Select * from [" & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName(.GStr_Resource, "") & "tblADServers] where DomainName='" & Replace(DomainKey, "'", "''") & "'"
                        ' With an Access backend the check reads the HyperVMain.lst path; with SQL
                        ' it reads the single SQL database.
                        If Hyper_V_Suite_Common.mGlob.HasData(tableName, IIf(ADConnectionManager.BackEndDatabase = 1, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), .SingleSQLDbName("."))) = False Then
                            tableList = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                            ' When the domain has no server rows, its rows in every WMI table for
                            ' this resource and tab are deleted, along with its status row for
                            ' this collection key, using the deletion routine that matches the
                            ' backend.
                            If (ADConnectionManager.BackEndDatabase = BackEndDataBase.AccessDB) Then
                                For Each tables2Del In tableList
                                    Hyper_V_Suite_Common.mGlob.Zap(tables2Del, .DbName("."), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(.GStr_Domain))
                                Next
                                Hyper_V_Suite_Common.mGlob.Zap("tblStatus", .DbName("."), "Src=" & Hyper_V_Suite_Common.mGlob.Quotes(.GStr_Domain) & " And ReportName=" & Hyper_V_Suite_Common.mGlob.Quotes(.CollectionKey))
                            Else
                                'Delete tables 
                                For Each tables2Del In tableList
                                    Hyper_V_Suite_Common.mGlob.ZapSQLTable(tables2Del, .SingleSQLDbName("."), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(.GStr_Domain))
                                Next
                                Hyper_V_Suite_Common.mGlob.ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Hyper_V_Suite_Common.mGlob.Quotes(.GStr_Domain) & " And ReportName=" & Hyper_V_Suite_Common.mGlob.Quotes(.CollectionKey))
                            End If
                        End If
                    End If
                End If
            ElseIf .GStr_Resource = "VMSettings" Then
                obj.ConnectionMGRObject = mVariables.gobjConnectionMGR
                DomainKey = GObj_DataHandler.GStr_Domain
                Dim Server1 = GObj_DataHandler.GStr_Host
                obj.EnumMode = ADConnectionManager.EnumerationMode
                ADConnectionManager.GetUserNamePasswordForDomain(Server1, obj.ConnectAsUserName, obj.ConnectAsUserPassword)
                Action = True
                If ValueGet Then
                    Action = False
                    Action = obj.Collect(ObjDHInfo, ABForced, WinHWND, Cancel, objhost, ReportGenerated)
                Else
                    ObjDHInfo = ReportStatus
                End If
                ' Replaces whatever table the caller passed with the collector's AllSettingTable.
                VMSettingTable = obj.AllSettingTable
            Else
                ' Other resources use the Collect overload that takes no window handle or cancel
                ' flag.
                Action = obj.Collect(ObjDHInfo, ABForced, ReportGenerated)
            End If
finish:
            LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()
            If Action = True Then
                ' "C" is added only for resources outside the grid list, such as VMSettings, when
                ' Collect reports "Canceled".
                If Not (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking") Then
                    If ObjDHInfo = "Canceled" Then
                        .GFrm.Tag = .GFrm.Tag & "C"
                    End If
                End If
                ' "D" marks a collection that Collect reported as "Done".
                If ObjDHInfo = "Done" Then
                    .GFrm.Tag = .GFrm.Tag & "D"
                End If
                If obj.IsCustomized Then
                    .GFrm.Tag = .GFrm.Tag & "V"
                End If
                If obj.IsFiltered Then
                    .GFrm.Tag = .GFrm.Tag & "F"
                End If
                ' The report panels mirror the collector's flags and are reset on every
                ' successful run.
                If obj.IsCustomized Then
                    JobPanel.IsCustomized = True
                Else
                    JobPanel.IsCustomized = False
                End If
                If obj.IsFiltered Then
                    JobPanel.IsFiltered = True
                Else
                    JobPanel.IsFiltered = False
                End If
                .GFrm.ReportViewerSQLQuery = obj.Query
                ' The report viewer uses the Access database path or the SQL database name,
                ' whichever matches the backend.
                .GFrm.ReportDBName = IIf(ADConnectionManager.BackEndDatabase = BackEndDataBase.AccessDB, GObj_DataHandler.DbName("."), .SingleSQLDbName("."))
                .GFrm.ReportDate = ReportGenerated
                CustomFields = ""
                ' CustomFields is cleared before it is assigned, so if reading CustomizeFields
                ' fails it stays empty rather than keeping the caller's old value.
                CustomFields = obj.CustomizeFields
            End If
            ' Releases the data handler reference the collector was given, then the collector
            ' itself.
            obj.GObj_DataHandler = Nothing
            obj = Nothing
            ' The form is re-enabled and the cursor restored whether or not collection succeeded.
            .GFrm.Enabled = True
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End With
closing:
        ' Repeats the unlock so the window is released even when the With block is left through
        ' the closing label.
        LockWindowUpdate(0)
    End Sub

End Module
