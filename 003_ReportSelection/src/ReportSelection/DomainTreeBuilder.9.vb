' Checks whether a report for the current host or domain already has stored status, shows a
' folder/file or host-selection dialog when it does not (or when the caller asks for one), and
' then runs a reporting object and loads its query into the parent form's grid. ShowReport_Old
' reads and writes shared state on MainModule.GObj_DataHandler and its ParentForm. The form's Tag
' gains flag letters that describe the run's outcome. The reporting object is typed As Object and
' created from the resource name, so every member call on it is late-bound. Option Strict Off is
' what permits those calls. Data is read or written through MDB helpers or SQL helpers, depending
' on ADConnectionManager.BackEndDatabase.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports WelraTor

Namespace ReportSelection
Partial Module DomainTreeBuilder

    Public Sub ShowReport_Old(ABForced As Boolean, ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        ' Any failing statement is skipped and execution carries on with the next one. Later steps
        ' then run with whatever values earlier steps left behind.
        On Error Resume Next
        Dim cbo As FolderEnumerationForm
        Dim strQuery As String = ""
        Dim sCaption As String = ""
        Dim objReporting As Object
        Dim lngHND As Integer, blnTBs As Boolean, blnGo As Boolean, blnIsCmp As Boolean, lngCount As Integer
        Dim strDBHost As String, strDBTable As String
        Dim enumMode As Short, bln_DCCheck As Boolean, bln_ServerCheck As Boolean, bln_WSCheck As Boolean
        Dim sHost As String = ""
        Dim strCustomDomain As String
        Dim var As Object = Nothing
        Dim strProfileName As String = ""
        Dim sDBName As String
        Dim GStr_Resource As String
        ' The local objDataHandler refers to the same shared handler that later lines reach
        ' through MainModule.GObj_DataHandler.
        Dim objDataHandler As DataHandler = MainModule.GObj_DataHandler

        ' Every later step works on ParentForm, so without a parent form there is nothing to
        ' report into.
        If objDataHandler.ParentForm Is Nothing Then Exit Sub

        ' Removes all grid columns so the previous report is not shown while the new one is
        ' prepared.
        objDataHandler.ParentForm.Grd1.ColumnCount = 0
        objDataHandler.ParentForm.Grd1.Refresh()
        ' Keeps the parent window handle as an Integer, which the Policies Collect call receives.
        lngHND = objDataHandler.ParentForm.Handle.ToInt32()

        ' When the caller did not force a dialog, the listed tabs and resources look for stored
        ' status first. Finding it can suppress the dialog below.
        If Not ShowDialog And (objDataHandler.GStr_Tab = "Resources-Folders" Or objDataHandler.GStr_Tab = "Resources-Files" Or objDataHandler.GStr_Tab = "Domains-Summary" Or objDataHandler.GStr_Tab = "Domains-Shares" Or objDataHandler.GStr_Tab = "Domains-Applications" Or objDataHandler.GStr_Resource = "NetworkConfigurations" Or objDataHandler.GStr_Resource = "OSInfos" Or objDataHandler.GStr_Resource = "PrinterInfos" Or objDataHandler.GStr_Resource = "HardwareInfos" Or objDataHandler.GStr_Resource = "IEConfigurations" Or objDataHandler.GStr_Resource = "DisplayConfigurations" Or objDataHandler.GStr_Resource = "ComputerStatusInfos" Or objDataHandler.GStr_Resource = "EnvironmentInfos") Then
            If objDataHandler.GStr_Tab = "Resources-Folders" Then
                Dim strReportStatusQuery As String = String.Empty, strReportDateQuery As String = String.Empty
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Src is the host with a UNC prefix, so host SRV1 is matched as \\SRV1. The
                    ' date query reads the same row as the status query, plus ReportDate.
                    strReportStatusQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                    strReportDateQuery = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                Else
                    ' The SQL status table is bracketed and prefixed by GetSQLTablesName(),
                    ' followed by "ResourcetblStatus".
                    strReportStatusQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                    strReportDateQuery = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                End If
                ' ShowDialog becomes the negation of HasData, so the dialog stays off only when
                ' the status query finds data in the Resources database for this back end.
                ShowDialog = Not HasData(strReportStatusQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Resources"), objDataHandler.SingleSQLDbName("Resources")))
                If Not ShowDialog Then
                    ' Both arms make the same call, and the IIf picks the database for the back
                    ' end. ReportGenerated and ReportStatus are filled by reference.
                    ' MakeForcedRefresh then receives ReportGenerated, ShowDialog and ABForced
                    ' before the dialog checks below read ShowDialog.
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then GetReportStatusWithTableName(strReportDateQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Resources"), objDataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus) Else GetReportStatusWithTableName(strReportDateQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Resources"), objDataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                    MakeForcedRefresh(ReportGenerated, ShowDialog, ABForced)
                End If
            ElseIf objDataHandler.GStr_Tab = "Resources-Files" Then
                Dim strReportStatusQuery As String = String.Empty, strReportDateQuery As String = String.Empty
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' This mirrors the Folders branch, with ReportName "Files".
                    strReportStatusQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                    strReportDateQuery = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                Else
                    strReportStatusQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                    strReportDateQuery = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & objDataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                End If
                ShowDialog = Not HasData(strReportStatusQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Resources"), objDataHandler.SingleSQLDbName("Resources")))
                If Not ShowDialog Then
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then GetReportStatusWithTableName(strReportDateQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Resources"), objDataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus) Else GetReportStatusWithTableName(strReportDateQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Resources"), objDataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                    MakeForcedRefresh(ReportGenerated, ShowDialog, ABForced)
                End If
            ElseIf objDataHandler.GStr_Tab = "Domains-Summary" Or objDataHandler.GStr_Tab = "Domains-Shares" Or objDataHandler.GStr_Tab = "Domains-Applications" Then
                ' Takes the text after the first hyphen, so "Domains-Shares" gives InStr 8 and Mid
                ' from 9, which yields "Shares". That text is the ReportName.
                GStr_Resource = Mid(objDataHandler.GStr_Tab, InStr(objDataHandler.GStr_Tab, "-") + 1)
                Dim strReportStatusQuery As String = String.Empty, strReportDateQuery As String = String.Empty
                ' Src here is the domain name, not a UNC host.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    strReportStatusQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName = " & Quotes(GStr_Resource)
                    strReportDateQuery = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName = " & Quotes(GStr_Resource)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    strReportStatusQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "StandardDomtblStatus] Where Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName = " & Quotes(GStr_Resource)
                    strReportDateQuery = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "StandardDomtblStatus] Where Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName = " & Quotes(GStr_Resource)
                End If
                ShowDialog = Not HasData(strReportStatusQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Domains"), objDataHandler.SingleSQLDbName("Domains")))
                If Not ShowDialog Then
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then GetReportStatusWithTableName(strReportDateQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Domains"), objDataHandler.SingleSQLDbName("Domains")), ReportGenerated, ReportStatus) Else GetReportStatusWithTableName(strReportDateQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, objDataHandler.DbName("Domains"), objDataHandler.SingleSQLDbName("Domains")), ReportGenerated, ReportStatus)
                    MakeForcedRefresh(ReportGenerated, ShowDialog, ABForced)
                End If
            ElseIf objDataHandler.GStr_Resource = "EnvironmentInfos" Then
                ' When GStr_Tab has no hyphen, InStr returns 0 and Mid starts at 1, so the whole
                ' tab name is used.
                GStr_Resource = Mid(objDataHandler.GStr_Tab, InStr(objDataHandler.GStr_Tab, "-") + 1)
                ' The query uses plain [tblStatus] on every back end. The database comes from
                ' DbName of the current resource name.
                ShowDialog = Not HasData("Select ReportStatus from [tblStatus] Where Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName = " & Quotes(GStr_Resource), objDataHandler.DbName(objDataHandler.GStr_Resource))
            End If
        End If

        ' The dialogs below run only when ShowDialog is still True after the status checks.
        If objDataHandler.GStr_Resource = "Events" And ShowDialog Then
        ElseIf objDataHandler.GStr_Resource = "Resources" And ShowDialog Then

            If objDataHandler.GStr_Tab = "Resources-Folders" Or objDataHandler.GStr_Tab = "Resources-Files" Then
                cbo = New FolderEnumerationForm()
                If objDataHandler.GStr_Tab = "Resources-Folders" Then
                    ' The form's objectType tells it whether it is choosing folders or files.
                    cbo.objectType = AppConstants.PermissionObjectType.ObjectTypeFolders
                ElseIf objDataHandler.GStr_Tab = "Resources-Files" Then
                    cbo.objectType = AppConstants.PermissionObjectType.ObjectTypeFiles
                End If
                cbo.DomainName = objDataHandler.GstrCustomDomainName
                cbo.ServerName = objDataHandler.GStrHost
                ' Parent window redraw is locked while the modal form is open and released once it
                ' closes.
                LockWindowUpdate(objDataHandler.ParentForm.Handle.ToInt32())
                cbo.ShowDialog()
                cbo = Nothing
                LockWindowUpdate(0)
                objDataHandler.ParentForm.Refresh()
                ' blnGo and ABForced come from the parent form's IsCancelled after the dialog.
                ' blnGo stays False unless one of these dialogs ran, and then the Collect calls
                ' below that test blnGo are skipped in favour of the stored collection date.
                blnGo = Not objDataHandler.ParentForm.IsCancelled : ABForced = Not objDataHandler.ParentForm.IsCancelled
            End If

        ElseIf objDataHandler.GStr_Resource = "Domains" And ShowDialog Then
            If objDataHandler.GStr_Tab = "Domains-Summary" Or objDataHandler.GStr_Tab = "Domains-Shares" Or objDataHandler.GStr_Tab = "Domains-Applications" Then
                ' The choices are passed through members of the default SelectHostsForm instance
                ' and read back from it after ShowDialog returns.
                SelectHostsForm.GStrDomain = objDataHandler.GstrCustomDomainName
                If objDataHandler.GStr_Tab.Contains("-") Then
                    ' For example, "Domains-Applications" gives "Applications".
                    SelectHostsForm.DomainbasedTabName = Mid(objDataHandler.GStr_Tab, InStr(objDataHandler.GStr_Tab, "-") + 1)
                Else
                    SelectHostsForm.DomainbasedTabName = objDataHandler.GStr_Tab
                End If
                SelectHostsForm.ShowDialog()
                ' enumMode, the profile name and the three host-type flags are used later by the
                ' entire-domain save and by Collect.
                enumMode = SelectHostsForm.sScanOption
                strProfileName = SelectHostsForm.sScanProfileName
                bln_DCCheck = SelectHostsForm.blnDCCheck
                bln_ServerCheck = SelectHostsForm.blnServerCheck
                bln_WSCheck = SelectHostsForm.blnWorkstationCheck
                ' Setting the My.Forms default instance to Nothing makes the next use of
                ' SelectHostsForm create a new form.
                My.Forms.SelectHostsForm = Nothing : LockWindowUpdate(0)
                objDataHandler.ParentForm.Refresh()
                blnGo = Not objDataHandler.ParentForm.IsCancelled : ABForced = Not objDataHandler.ParentForm.IsCancelled
            End If
        ElseIf objDataHandler.GStr_Resource = "EnvironmentInfos" And ShowDialog Then
        End If
        ' Redraw stays locked during the collection and is released after the Collect branches.
        LockWindowUpdate(objDataHandler.ParentForm.Handle.ToInt32())

        Cursor.Current = Cursors.WaitCursor
        blnTBs = False
        Application.DoEvents()
        If Not blnTBs Then
            ' The domain is used when it is set, and otherwise the host is used.
            strDBHost = IIf(Len(objDataHandler.GStr_Domain) = 0, objDataHandler.GStr_Host, objDataHandler.GStr_Domain)
            ' Drops the last character of the resource name, e.g. "Resources" gives "Resource",
            ' the name passed to CreateObjectForWelraTor.
            strDBTable = Left(objDataHandler.GStr_Resource, Len(objDataHandler.GStr_Resource) - 1)

            ' Removes the "C", "V" and "F" flags from an earlier run so that the checks after
            ' collection can add back only the current ones.
            objDataHandler.ParentForm.Tag = Replace(objDataHandler.ParentForm.Tag, "C", "")
            objDataHandler.ParentForm.Tag = Replace(objDataHandler.ParentForm.Tag, "V", "")
            objDataHandler.ParentForm.Tag = Replace(objDataHandler.ParentForm.Tag, "F", "")
            ' The created object is used late-bound, so member names and Collect overloads are
            ' resolved at run time.
            objReporting = CreateObjectForWelraTor(strDBTable)
            ' For SQL, the shared handler's table timestamp comes from SetTimeStamp for the
            ' resource. The Resources and Domains branches then give the reporting object its own
            ' fixed Gstr_TableTimeStamp.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then MainModule.GObj_DataHandler.Gstr_TableTimeStamp = SetTimeStamp(objDataHandler.GStr_Resource)
            ' The reporting object shares the global handler until it is detached after the grid
            ' is filled.
            objReporting.GObj_DataHandler = MainModule.GObj_DataHandler

            If objDataHandler.GStr_Resource = "Events" Then
            ElseIf objDataHandler.GStr_Resource = "Registrys" Then
            ElseIf objDataHandler.GStr_Resource = "Resources" And (objDataHandler.GStr_Tab = "Resources-Folders" Or objDataHandler.GStr_Tab = "Resources-Files") Then
                ' Folder enumeration options chosen on the parent form are copied onto the
                ' reporting object before Collect.
                objReporting.ListOfShares = objDataHandler.ParentForm.ListOfShares
                objReporting.ListOption = objDataHandler.ParentForm.ListOption
                objReporting.ListWhat = objDataHandler.ParentForm.ListWhat
                objReporting.Enumerate = objDataHandler.ParentForm.Enumerate
                objReporting.SubFolderLevel = objDataHandler.ParentForm.SubFolderLevel
                objReporting.HideIdenticalPermissions = objDataHandler.ParentForm.HideIdenticalPermissions
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then objReporting.Gstr_TableTimeStamp = "Resource"
                ' blnIsCmp is set True first, so the grid is still filled from stored data when no
                ' new collection runs.
                blnIsCmp = True
                ' Without blnGo, only the stored collection date and status are loaded into the
                ' ByRef values.
                If blnGo Then blnIsCmp = objReporting.Collect(sCaption, ABForced, ReportGenerated) Else GetReportCollectionDate(objDataHandler.GStr_Tab, ReportGenerated, ReportStatus)

            ElseIf objDataHandler.GStr_Resource = "Domains" And (objDataHandler.GStr_Tab = "Domains-Summary" Or objDataHandler.GStr_Tab = "Domains-Shares" Or objDataHandler.GStr_Tab = "Domains-Applications") Then
                objReporting.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                strCustomDomain = MainModule.GObj_DataHandler.GStr_Domain
                ' GetConnectionObject fills var by reference. On success, the user name and
                ' password saved for the domain become the ConnectAs credentials, and otherwise
                ' both are cleared.
                If CBool(AppConstants.gobjConnectionMGR.GetConnectionObject(strCustomDomain, var)) Then
                    objReporting.ConnectAsUserName = var.GetInfo(AppConstants.ConnectionProperty.ConMGRPropertyUserName)
                    objReporting.ConnectAsUserPassword = var.GetInfo(AppConstants.ConnectionProperty.ConMGRPropertyPassword)
                    var = Nothing
                Else
                    objReporting.ConnectAsUserName = Nothing
                    objReporting.ConnectAsUserPassword = Nothing
                End If
                blnIsCmp = True
                objReporting.BackEndDatabase = ADConnectionManager.BackEndDatabase
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then objReporting.Gstr_TableTimeStamp = "StandardDom"
                ' In enumeration mode 1, when the dialog returned scan option 0 and the user went
                ' ahead, the computer list for the whole domain is saved with the chosen host-type
                ' flags. The local enumMode is then switched to 1 before Collect.
                If ADConnectionManager.EnumerationMode = 1 Then
                    If enumMode = 0 Then
                        If objDataHandler.GStr_Tab <> "Domains-Trust" Then
                            If Not objDataHandler.ParentForm.IsCancelled Then
                                If blnGo Then
                                    ADConnectionManager.SaveComputerListForADEntireDomainScan(strCustomDomain, objDataHandler.DbName(objDataHandler.GStr_Resource), MainModule.GObj_DataHandler.SingleSQLDbName(objDataHandler.GStr_Resource), bln_DCCheck, bln_ServerCheck, bln_WSCheck)
                                    enumMode = 1
                                End If
                            End If

                        End If
                    End If
                End If
                ' The object receives the global enumeration mode, while the local enumMode, which
                ' may have been switched above, goes to Collect.
                objReporting.EnumMode = ADConnectionManager.EnumerationMode
                blnIsCmp = True
                If blnGo Then
                    Dim strUserName As String = String.Empty, strPassword As String = String.Empty
                    ' Collect takes the credentials returned by GetUserNamePasswordForDomain,
                    ' separate from the ConnectAs values set earlier.
                    ADConnectionManager.GetUserNamePasswordForDomain(strCustomDomain, strUserName, strPassword)
                    blnIsCmp = objReporting.Collect(strUserName, strPassword, sCaption, ABForced, enumMode, strProfileName, ReportGenerated)
                Else
                    GetReportCollectionDate(objDataHandler.GStr_Tab, ReportGenerated, ReportStatus)
                End If
                ' After a cancelled run, if no tblADServers row exists for the domain, previously
                ' stored rows for this domain are deleted from each table that GetTables lists for
                ' the tab, together with its status row.
                If blnGo = False AndAlso objDataHandler.ParentForm.IsCancelled Then
                    Dim strSqlCmd As String = String.Empty
                    ' For SQL the server table name gains "MainDB" after the prefix, and for MDB
                    ' the prefix call is followed directly by "tblADServers". Apostrophes in the
                    ' domain are doubled inside the literal.
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then strSqlCmd = "MainDB"
                    If ADConnectionManager.EnumerationMode = 1 Then
                        If Not HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & strSqlCmd & "tblADServers] where DomainName='" & Replace(strCustomDomain, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) Then
                            If objDataHandler.GStr_Tab <> "Domains-Trust" Then
                                ' GetTables is called again on each pass and for each table, and
                                ' the loop runs from index 0 to its upper bound.
                                For lngCount = 0 To UBound(GetTables(objDataHandler.GStr_Tab))
                                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                                        Zap(GetTables(objDataHandler.GStr_Tab)(lngCount), objDataHandler.DbName("."), "DomainName=" & Quotes(objDataHandler.GStr_Domain))
                                    Else
                                        ZapSQLTable(GetTables(objDataHandler.GStr_Tab)(lngCount), objDataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(objDataHandler.GStr_Domain))
                                    End If
                                Next lngCount
                                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                                    ' The status row is selected by domain Src and by the
                                    ' handler's CollectionKey().
                                    Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
                                Else
                                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & objDataHandler.GetTableResName(".") & "tblStatus]", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(objDataHandler.CollectionKey()))
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf objDataHandler.GStr_Resource = "Policies" Then
                ' Policies collection receives the parent window handle captured at the start.
                blnIsCmp = objReporting.Collect(sCaption, ABForced, lngHND)
            ElseIf objDataHandler.GStr_Resource = "Resources" And Not (objDataHandler.GStr_Tab = "Resources-Folders" Or objDataHandler.GStr_Tab = "Resources-Files") Then
                sDBName = String.Empty
                blnIsCmp = objReporting.Collect(sCaption, ABForced, ReportGenerated)
            End If

            ' Redraw is released and the form is brought forward before the results are shown.
            LockWindowUpdate(0)
            objDataHandler.ParentForm.BringToFront()
            objDataHandler.ParentForm.Refresh()
            Application.DoEvents()

            ' blnIsCmp stays False for Events and Registrys because no Collect runs there, so
            ' those skip the grid fill.
            If blnIsCmp Then
                ' Tag flags: "C" for a cancelled caption, "D" for a done caption, "V" when
                ' customized and "F" when filtered.
                If sCaption = "Canceled" Then objDataHandler.ParentForm.Tag = objDataHandler.ParentForm.Tag & "C"
                If sCaption = "Done" Then objDataHandler.ParentForm.Tag = objDataHandler.ParentForm.Tag & "D"
                If objReporting.IsCustomized Then objDataHandler.ParentForm.Tag = objDataHandler.ParentForm.Tag & "V"
                If objReporting.IsFiltered Then objDataHandler.ParentForm.Tag = objDataHandler.ParentForm.Tag & "F"

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' The grid is filled from the reporting object's Query using the MDB or SQL
                    ' helper and the matching database name.
                    FillDGrid(objDataHandler.GGrid, objReporting.Query, objDataHandler.DbName("."), "", False, True)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    FillDGridSQL(objDataHandler.GGrid, objReporting.Query, objDataHandler.SingleSQLDbName("."), "", False, True)
                End If
                ' The viewer query, database and report date are stored on the form for later
                ' report viewing.
                objDataHandler.ParentForm.ReportViewerSQLQuery = objReporting.Query
                objDataHandler.ParentForm.ReportDBName = MainModule.GObj_DataHandler.DbName(".")
                objDataHandler.ParentForm.ReportDate = ReportGenerated
            End If

            objReporting.GObj_DataHandler = Nothing
            objReporting = Nothing
            objDataHandler.ParentForm.Enabled = True
            ' ReportDate is set again here so it is updated even when the grid fill was skipped.
            objDataHandler.ParentForm.ReportDate = ReportGenerated
            If objDataHandler.GStr_Resource = "Events" Then objDataHandler.GStr_Host = sHost
            Cursor.Current = Cursors.Default
            SetStatus()
            ' The local reference is cleared here, so the lines after the block reach the handler
            ' through MainModule.
            objDataHandler = Nothing
        End If
        LockWindowUpdate(0)
        ' The shared handler's host is set to sHost once the redraw lock is released.
        MainModule.GObj_DataHandler.GStr_Host = sHost
    End Sub
End Module
End Namespace
