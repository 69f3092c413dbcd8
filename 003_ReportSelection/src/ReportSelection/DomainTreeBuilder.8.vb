' Shows one report for the current tab. First it checks whether a report for the selected host or
' domain is already stored. If none is, it asks the user for scan input, then runs a late-bound
' collector and loads the collector's query result into the list and grid views. The whole flow
' reads shared state on GObj_DataHandler (tab, resource, host and domain strings) and
' ADConnectionManager's settings: back end 0 uses per-resource databases from DbName with a plain
' tblStatus table, and 1 uses a single SQL database with prefixed table names. The steps run in
' order: status lookup, selection dialog, collector setup for the resource, Collect, then grid
' fill. Cancelling a dialog leaves the sub before anything is collected.
Imports WelraTor
Imports ARKWECommon

Namespace ReportSelection
    Partial Module DomainTreeBuilder

        ''' <summary>
        ''' ABForced and ShowDialog are passed ByVal, so the changes this sub makes to them stay
        ''' local. ReportGenerated and ReportStatus are ByRef outputs, filled either from a stored
        ''' status row or by Collect. ShowDialog False means a stored report should be reused when
        ''' one exists; True goes straight to the selection dialogs.
        ''' </summary>
        Public Sub ShowReport1(ByVal ABForced As Boolean, ByVal ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)

            ' Run-time errors are skipped and execution continues with the next statement, so a
            ' failed query, dialog or late-bound call leaves its variables at their defaults
            ' instead of stopping the sub. The saved-logs path below switches this off.
            On Error Resume Next
            ' Becomes True once a selection step has accepted input or was not needed; in most
            ' resource branches it decides whether Collect is called or the stored ReportStatus is
            ' used as the key.
            Dim blnReturn As Boolean
            ' Set when the domain name answered a ping in Active Directory mode, which skips the
            ' host dialog and routes the computer list through the workgroup save calls.
            Dim blnIsPinging As Boolean
            ' Decides whether the grid is filled from the collector's Query; it comes from
            ' Collect's return value or is forced True for stored reports.
            Dim blnIsFromSQLDB As Boolean
            ' Keeps its default 0 unless the host dialog sets it or the reachable-domain path for
            ' domain tabs sets it to 1.
            Dim sScanOption As Short
            Dim lngDelay As Long
            Dim lngWMIActionSelect As Integer
            ' Late bound: it holds whatever CreateObjectForWelraTor returns for the resource.
            Dim objCollector As Object
            Dim blnDCCheck As Boolean
            Dim blnServerCheck As Boolean
            Dim blnWorkstationCheck As Boolean
            Dim strCollectionKey As String
            Dim strvaluetoTest As String
            Dim objConnection As Object
            Dim objFolders As FolderEnumerationForm
            Dim sObjectDomainName As String
            Dim sScanProfileName As String
            Dim dsReport As DataSet
            Dim i As Integer
            Dim blnStatus As Boolean
            Dim myTables As String()
            Dim DefaultTable As String

            ' These start empty because they are passed to Collect or to the folder dialog setup
            ' even on paths that never assign them, for example strvaluetoTest when no log file
            ' was chosen.
            strCollectionKey = ""
            strvaluetoTest = ""
            objConnection = Nothing
            sScanProfileName = ""

            ' The stored-status lookup runs only when the caller did not ask for the dialog and
            ' the tab or resource is one of the kinds that keep a tblStatus row; for every other
            ' kind ShowDialog keeps the caller's value.
            If ((ShowDialog = False) And (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Or GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" _
                        Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust" Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" _
                        Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" _
                        Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Tab = "Inventory Summary-System software info" Or GObj_DataHandler.GStr_Tab = "Inventory Summary-System hardware info" Or GObj_DataHandler.GStr_Tab = "Events-Saved Logs")) Then

                If (GObj_DataHandler.GStr_Tab = "Resources-Folders") Then
                    Dim strFolderQuery As String
                    Dim strFolderViewStatusQuery As String
                    strFolderQuery = String.Empty
                    strFolderViewStatusQuery = String.Empty
                    ' Back end 0 queries the plain tblStatus table; any other value uses the
                    ' prefix from GetSQLTablesName followed by ResourcetblStatus, bracketed so the
                    ' built name is read as a single identifier.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Folder reports are keyed by the host in UNC form, so host SRV01 matches
                        ' rows whose Src is \\SRV01 and whose ReportName is Folders; the second
                        ' query also returns ReportDate.
                        strFolderQuery = "Select ReportStatus" & " from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                        strFolderViewStatusQuery = "Select ReportStatus,ReportDate" & " from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                    Else
                        strFolderQuery = "Select ReportStatus" & " from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                        strFolderViewStatusQuery = "Select ReportStatus,ReportDate" & " from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                    End If

                    ' No matching row means nothing is stored yet, so ShowDialog turns True and
                    ' the folder dialog runs later; a matching row keeps it False, the dialog is
                    ' skipped and the stored date and status are read instead.
                    ShowDialog = Not HasData(strFolderQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")))
                    If (ShowDialog = False) Then
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' GetReportStatusWithTableName fills the ByRef ReportGenerated and
                            ' ReportStatus outputs from the row the second query finds.
                            GetReportStatusWithTableName(strFolderViewStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strFolderViewStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                        End If

                    End If
                ElseIf (GObj_DataHandler.GStr_Tab = "Resources-Files") Then
                    Dim strFileQuery As String
                    Dim strFileStatusQuery As String
                    strFileQuery = String.Empty
                    strFileStatusQuery = String.Empty
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' File reports use the same UNC host key as folders, with ReportName
                        ' Files.
                        strFileQuery = "Select ReportStatus" & " from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                        strFileStatusQuery = "Select ReportStatus,ReportDate" & " from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                    Else
                        strFileQuery = "Select ReportStatus" & " from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                        strFileStatusQuery = "Select ReportStatus,ReportDate" & " from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")

                    End If
                    ' As for folders, a missing status row turns ShowDialog True so
                    ' FolderEnumerationForm is shown further down.
                    ShowDialog = Not HasData(strFileQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")))
                    If (ShowDialog = False) Then
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            GetReportStatusWithTableName(strFileStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strFileStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                        End If
                    End If
                ElseIf (GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust") Then
                    Dim DomainsTab1 As String
                    ' The report name is the text after the first dash: for Domains-Shares, InStr
                    ' finds the dash at position 8 and Mid from position 9 gives Shares.
                    DomainsTab1 = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                    Dim strDomainQuery As String
                    Dim strDomainStatusQuery As String
                    strDomainQuery = String.Empty
                    strDomainStatusQuery = String.Empty
                    ' Domain reports are keyed by the domain name rather than the host. Here only
                    ' back-end values 0 and 1 build queries; any other value leaves both query
                    ' strings empty.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        strDomainQuery = "Select ReportStatus" & " from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                        strDomainStatusQuery = "Select ReportStatus,ReportDate" & " from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        strDomainQuery = "Select ReportStatus" & " from [" & ADConnectionManager.GetSQLTablesName() & "StandardDomtblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                        strDomainStatusQuery = "Select ReportStatus,ReportDate" & " from [" & ADConnectionManager.GetSQLTablesName() & "StandardDomtblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                    End If

                    ' The status of the four domain tabs is looked up in the Domains database,
                    ' chosen as DbName or SingleSQLDbName according to the back end.
                    ShowDialog = Not HasData(strDomainQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")))
                    If (ShowDialog = False) Then
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            GetReportStatusWithTableName(strDomainStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strDomainStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")), ReportGenerated, ReportStatus)
                        End If
                    End If
                ElseIf (GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Resource = "Inventory Summary") Then
                    Dim DomainsTab1 As String
                    ' As for domains, the report name is the part of the tab after the dash, and
                    ' Src is the domain name.
                    DomainsTab1 = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                    Dim strDomainQuery As String
                    Dim strDomainStatusQuery As String
                    strDomainQuery = String.Empty
                    strDomainStatusQuery = String.Empty
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        strDomainQuery = "Select ReportStatus" & " from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                        strDomainStatusQuery = "Select ReportStatus,ReportDate" & " from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        ' On the SQL back end the status table prefix comes from
                        ' GetSQLTablesPrefixName for the resource with an empty second argument;
                        ' the cleanup further down deletes from the same table name.
                        strDomainQuery = "Select ReportStatus" & " from [" & mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                        strDomainStatusQuery = "Select ReportStatus,ReportDate" & " from [" & mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(DomainsTab1)
                    End If

                    ' The resource name itself selects the database here, so each inventory
                    ' resource reads the status table in its own database.
                    ShowDialog = Not HasData(strDomainQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)))
                    If (ShowDialog = False) Then
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            GetReportStatusWithTableName(strDomainStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strDomainStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), ReportGenerated, ReportStatus)
                        End If
                    End If
                ElseIf (GObj_DataHandler.GStr_Tab = "Events-Saved Logs") Then
                    Dim strEventQuery As String
                    Dim strEventStatusQuery As String
                    strEventQuery = String.Empty
                    strEventStatusQuery = String.Empty
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Saved event logs are keyed by the bare host name, without the \\ prefix
                        ' the resource reports use, and by ReportName Saved Logs.
                        strEventQuery = "Select ReportStatus" & " from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                        strEventStatusQuery = "Select ReportStatus,ReportDate" & " from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                    Else
                        strEventQuery = "Select ReportStatus" & " from [" & ADConnectionManager.GetSQLTablesName() & "EventstblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                        strEventStatusQuery = "Select ReportStatus,ReportDate" & " from [" & ADConnectionManager.GetSQLTablesName() & "EventstblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                    End If
                    ' A missing status row turns ShowDialog True, which later opens the log file
                    ' dialog.
                    ShowDialog = Not HasData(strEventQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Events"), GObj_DataHandler.SingleSQLDbName("Events")))
                    If (ShowDialog = False) Then
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            GetReportStatusWithTableName(strEventStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Events"), GObj_DataHandler.SingleSQLDbName("Events")), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strEventStatusQuery, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Events"), GObj_DataHandler.SingleSQLDbName("Events")), ReportGenerated, ReportStatus)
                        End If
                    End If
                End If
            End If

            ' Without a custom domain name the sub ends here after only the status lookup: no
            ' collector runs, the grid is not refilled and SetStatus is not called.
            If (String.IsNullOrWhiteSpace(GObj_DataHandler.GstrCustomDomainName)) Then
                Exit Sub
            End If
            Dim rtnCustomDomainName As String
            rtnCustomDomainName = GObj_DataHandler.GstrCustomDomainName

            Dim blnLocalBinding As Boolean
            blnLocalBinding = False

            ' GetBindingOptions must succeed for the domain before any dialog or collector runs.
            ' When it returns False the whole block is skipped, no collector is created and
            ' blnIsFromSQLDB stays False, so the grid keeps its contents.
            If (ADConnectionManager.GetBindingOptions(rtnCustomDomainName, blnLocalBinding, Nothing) = True) Then
                ' Each selection branch below needs ShowDialog True, either from the caller or
                ' from a missing status row; with ShowDialog False none of them runs and blnReturn
                ' stays False.
                If ((GObj_DataHandler.GStr_Resource = "Events") And (ShowDialog = True)) Then
                    strvaluetoTest = ""

                    ' Saved logs need a log file from disk; the dialog offers .evtx first, then
                    ' .evt, then all files. Only OK stores the path and sets blnReturn; on cancel
                    ' both stay empty and False, and the sub goes on.
                    If (GObj_DataHandler.GStr_Tab = "Events-Saved Logs") Then
                        On Error Resume Next
                        frmImageList.objDialogCommand.FileName = ""
                        frmImageList.objDialogCommand.Filter = "Event Log (*.evtx)|*.evtx|Event Log (*.evt)|*.evt|All files (*.*)|*.*"
                        If frmImageList.objDialogCommand.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                            strvaluetoTest = frmImageList.objDialogCommand.FileName
                            blnReturn = True
                        End If
                        ' The host is cleared whether or not a file was picked.
                        GObj_DataHandler.GStr_Host = ""

                        ' This ends error skipping for the rest of the sub, so on this path any
                        ' later failing call raises to the caller instead of being passed over.
                        On Error GoTo 0

                    End If
                ElseIf ((GObj_DataHandler.GStr_Resource) = "Resources") And (ShowDialog = True) Then
                    ' Folders and Files share FolderEnumerationForm: objectType tells it which
                    ' kind to list, and it receives the custom domain and the host from GStrHost.
                    If (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files") Then
                        objFolders = New FolderEnumerationForm
                        If (GObj_DataHandler.GStr_Tab = "Resources-Folders") Then
                            objFolders.objectType = AppConstants.PermissionObjectType.ObjectTypeFolders
                        ElseIf (GObj_DataHandler.GStr_Tab = "Resources-Files") Then
                            objFolders.objectType = AppConstants.PermissionObjectType.ObjectTypeFiles
                        End If
                        objFolders.DomainName = GObj_DataHandler.GstrCustomDomainName
                        objFolders.ServerName = GObj_DataHandler.GStrHost
                        objFolders.ShowDialog()
                        ' The cancel and closed flags are read through the form type, not the
                        ' instance. Either flag disposes the form and leaves the sub before a
                        ' collector is created.
                        If (FolderEnumerationForm.mb_Iscancelled Or FolderEnumerationForm.blnFormClosed) Then
                            objFolders.Dispose()
                            Exit Sub
                        End If
                        objFolders.Dispose()
                        objFolders = Nothing
                        ' LockWindowUpdate(0) releases any window-update lock, so the main window
                        ' repaints after the modal dialog.
                        LockWindowUpdate(0)
                    End If
                ElseIf (GObj_DataHandler.GStr_Resource = "Domains" And ShowDialog = True) Then
                    If (GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Trust" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust") Then
                        ' The Trust tab needs no host selection and goes straight to collection.
                        If GObj_DataHandler.GStr_Tab = "Domains-Trust" Then
                            blnReturn = True
                        Else
                            ' In Active Directory mode, a domain name that answers IsHostPinging
                            ' skips the host dialog; blnIsPinging then sends the domain's computer
                            ' list through SaveComputerListForADWorkGroup further down.
                            If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then

                                If (ADConnectionManager.IsHostPinging(GObj_DataHandler.GstrCustomDomainName, lngDelay) = True) Then
                                    blnIsPinging = True
                                    blnReturn = True
                                Else

                                    'Let the user choose the scanning options
                                    SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                                    ' The dialog receives the tab's report name: the part after
                                    ' the dash, or the whole tab when it has no dash.
                                    If (GObj_DataHandler.GStr_Tab.Contains("-")) Then
                                        SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                                    Else
                                        SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                                    End If
                                    SelectHostsForm.ShowDialog()
                                    ' The chosen scan option, profile name and the domain
                                    ' controller, server and workstation filters are copied out
                                    ' before the cancel check; they are passed to the collector
                                    ' later.
                                    sScanOption = SelectHostsForm.sScanOption
                                    sScanProfileName = SelectHostsForm.sScanProfileName
                                    blnDCCheck = SelectHostsForm.blnDCCheck
                                    blnServerCheck = SelectHostsForm.blnServerCheck
                                    blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                                    blnReturn = Not (SelectHostsForm.GB_IsCancelled)

                                    ' Because a cancel exits just below, ABForced ends up True
                                    ' whenever this dialog was accepted, whatever the caller
                                    ' passed.
                                    ABForced = Not (SelectHostsForm.GB_IsCancelled)

                                    ' Closing or cancelling the host dialog ends the sub before
                                    ' collection, so SetStatus at the end is not reached.
                                    If SelectHostsForm.formClosed Or SelectHostsForm.GB_IsCancelled Then
                                        blnReturn = False
                                        Exit Sub
                                    Else
                                        blnReturn = True
                                    End If

                                    LockWindowUpdate(0)
                                    blnIsPinging = False
                                End If
                            Else

                                ' Outside Active Directory mode there is no ping shortcut, so the
                                ' host dialog always runs for the non-Trust domain tabs.
                                SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                                If (GObj_DataHandler.GStr_Tab.Contains("-")) Then
                                    SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                                Else
                                    SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                                End If
                                SelectHostsForm.ShowDialog()
                                sScanOption = SelectHostsForm.sScanOption
                                sScanProfileName = SelectHostsForm.sScanProfileName
                                blnDCCheck = SelectHostsForm.blnDCCheck
                                blnServerCheck = SelectHostsForm.blnServerCheck
                                blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                                blnReturn = Not (SelectHostsForm.GB_IsCancelled)

                                ABForced = Not (SelectHostsForm.GB_IsCancelled)

                                If SelectHostsForm.formClosed Or SelectHostsForm.GB_IsCancelled Then
                                    blnReturn = False
                                    Exit Sub
                                Else
                                    blnReturn = True
                                End If

                                LockWindowUpdate(0)

                            End If

                        End If
                    End If
                ElseIf ((GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Resource = "Inventory Summary") And ShowDialog = True) Then
                    ' For inventory resources, GetBindingCredentials is called with the domain and
                    ' ADConnectionManager's enumeration user name, password and local-binding
                    ' members before the ping test.
                    If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                        ADConnectionManager.GetBindingCredentials(GObj_DataHandler.GstrCustomDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding)
                        ' As for domain tabs, a domain that answers the ping skips the dialog and
                        ' is handled later by SaveADComputersInWorkgroupToDB.
                        If (ADConnectionManager.IsHostPinging(GObj_DataHandler.GstrCustomDomainName, lngDelay) = True) Then
                            blnIsPinging = True
                            blnReturn = True
                        Else
                            blnIsPinging = False
                            SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                            If (GObj_DataHandler.GStr_Tab.Contains("-")) Then
                                SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                            Else
                                SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                            End If
                            SelectHostsForm.ShowDialog()
                            sScanOption = SelectHostsForm.sScanOption
                            sScanProfileName = SelectHostsForm.sScanProfileName
                            blnDCCheck = SelectHostsForm.blnDCCheck
                            blnServerCheck = SelectHostsForm.blnServerCheck
                            blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                            blnReturn = Not (SelectHostsForm.GB_IsCancelled)

                            ABForced = Not (SelectHostsForm.GB_IsCancelled)
                            If SelectHostsForm.formClosed Or SelectHostsForm.GB_IsCancelled Then
                                blnReturn = False
                                Exit Sub
                            Else
                                blnReturn = True
                            End If

                            LockWindowUpdate(0)

                        End If

                    ElseIf (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService) Then

                        SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                        If (GObj_DataHandler.GStr_Tab.Contains("-")) Then
                            SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                        Else
                            SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                        End If
                        SelectHostsForm.ShowDialog()
                        sScanOption = SelectHostsForm.sScanOption
                        sScanProfileName = SelectHostsForm.sScanProfileName
                        blnDCCheck = SelectHostsForm.blnDCCheck
                        blnServerCheck = SelectHostsForm.blnServerCheck
                        blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                        blnReturn = Not (SelectHostsForm.GB_IsCancelled)
                        ABForced = Not (SelectHostsForm.GB_IsCancelled)

                        LockWindowUpdate(0)
                        If SelectHostsForm.formClosed Or SelectHostsForm.GB_IsCancelled Then
                            blnReturn = False
                            Exit Sub
                        Else
                            blnReturn = True
                        End If
                    End If
                End If

                ' The wait cursor is set only after the selection step is done, and DoEvents lets
                ' the window repaint before the collector is built and run.
                Cursor.Current = Cursors.WaitCursor
                Dim blnCancelled As Boolean = False
                Application.DoEvents()
                If (blnCancelled = True) Then GoTo ErrHandlerExit

                Dim strDomainortHostName As String = IIf(Len(GObj_DataHandler.GStr_Domain) = 0, GObj_DataHandler.GStr_Host, GObj_DataHandler.GStr_Domain)
                ' The collector type name is the resource name minus its last character, so Events
                ' gives Event and Registrys gives Registry; the resource name must not be empty
                ' for Left to receive a valid length.
                Dim strResource As String = Left(GObj_DataHandler.GStr_Resource, Len(GObj_DataHandler.GStr_Resource) - 1)
                ' objCollector is late bound, so every member used below is resolved at run time. Each one
                ' must exist on the object created for this resource; a missing member is a
                ' run-time error, not a build error.
                objCollector = CreateObjectForWelraTor(strResource)
                ' The collector shares the same data handler, so it sees the current tab, host and
                ' domain; the reference is cleared again after the grid is filled.
                objCollector.GObj_DataHandler = GObj_DataHandler
                If (GObj_DataHandler.GStr_Resource = "Events") Then
                    ' The chosen log file is passed only when the handler's collection key is
                    ' Saved Logs, compared without regard to case, and a file was actually picked.
                    If (GObj_DataHandler.CollectionKey().Equals("Saved Logs", StringComparison.CurrentCultureIgnoreCase)) Then
                        If (ISEmpty(strvaluetoTest) = False) Then
                            objCollector.EventsSavedLogFileName = strvaluetoTest
                        End If
                    End If

                    ' On the Saved Logs tab, Collect runs only after a file was chosen. Otherwise
                    ' the stored ReportStatus becomes the collection key and blnIsFromSQLDB is
                    ' forced True, so the grid is filled from the collector's query without
                    ' collecting.
                    If GObj_DataHandler.GStr_Tab = "Events-Saved Logs" Then
                        If (blnReturn = True) Then
                            blnIsFromSQLDB = objCollector.Collect(strCollectionKey, ABForced, strvaluetoTest, ReportGenerated)
                        Else
                            strCollectionKey = ReportStatus
                            blnIsFromSQLDB = True
                        End If
                    Else
                        ' Other event tabs always collect; Collect's return value decides whether
                        ' the grid is filled.
                        blnIsFromSQLDB = objCollector.Collect(strCollectionKey, ABForced, strvaluetoTest, ReportGenerated)
                    End If

                ElseIf (GObj_DataHandler.GStr_Resource = "Registrys") Then

                    'Registry
                    Dim DisplayType1 As String = GObj_DataHandler.ParentForm.DisplayType
                    ' Registry collection passes the parent form's DisplayType as the third
                    ' argument and gets no ReportGenerated value back.
                    blnIsFromSQLDB = objCollector.Collect(strCollectionKey, ABForced, DisplayType1)

                    'Resources section
                ElseIf ((GObj_DataHandler.GStr_Resource = "Resources") And (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files")) Then

                    ' The folder options are read from the form's shared objForm member, not from
                    ' the local objFolders instance, which has already been disposed by this
                    ' point.
                    objCollector.ListOfShares = FolderEnumerationForm.objForm.ListOfShares
                    objCollector.ListOption = FolderEnumerationForm.objForm.ListOption
                    objCollector.ListWhat = FolderEnumerationForm.objForm.ListWhat
                    objCollector.Enumerate = FolderEnumerationForm.objForm.Enumerate
                    objCollector.SubFolderLevel = FolderEnumerationForm.objForm.SubFolderLevel
                    objCollector.HideIdenticalPermissions = FolderEnumerationForm.objForm.HideIdenticalPermissions

                    strCollectionKey = ""
                    If ADConnectionManager.BackEndDatabase = 1 Then
                        ' On the SQL back end the collector's table time stamp is set to Resource
                        ' before Collect.
                        objCollector.Gstr_TableTimeStamp = "Resource"
                    End If

                    blnIsFromSQLDB = True

                    ' blnReturn becomes True whenever the collector object exists, so resource
                    ' collection runs even when a stored status row was found and no dialog ran.
                    If (IsNothing(objCollector) = False) Then
                        blnReturn = True
                    End If
                    If (blnReturn = True) Then
                        blnIsFromSQLDB = objCollector.Collect(strCollectionKey, ABForced, ReportGenerated)
                    End If

                ElseIf ((GObj_DataHandler.GStr_Resource = "Domains") And (GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust")) Then
                    ' When the shared connection manager holds a connection for the domain, that
                    ' connection's user name and password go to the collector; otherwise both are
                    ' set to Nothing.
                    objCollector.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    sObjectDomainName = GObj_DataHandler.GStr_Domain
                    'get the object properties
                    If AppConstants.gobjConnectionMGR.getconnectionobject(sObjectDomainName, objConnection) Then

                        objCollector.connectasusername = objConnection.getinfo(AppConstants.ConnectionProperty.ConMGRPropertyUserName)
                        objCollector.connectasuserpassword = objConnection.getinfo(AppConstants.ConnectionProperty.ConMGRPropertyPassword)
                        ' The connection reference is dropped right after its two properties are
                        ' read.
                        objConnection = Nothing
                    Else

                        objCollector.connectasusername = Nothing
                        objCollector.connectasuserpassword = Nothing

                    End If
                    ' blnIsFromSQLDB is set True here and again before Collect, so for domain tabs
                    ' the grid is filled even when Collect is not called; only a False result from
                    ' Collect turns it off.
                    blnIsFromSQLDB = True
                    objCollector.BackEndDatabase = ADConnectionManager.BackEndDatabase
                    If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                        If (blnIsPinging = False) Then
                            If (sScanOption = 0) Then

                                If (GObj_DataHandler.GStr_Tab <> "Domains-Trust") Then
                                    Dim sTempTableNames As String = String.Empty
                                    Dim strMainDbName As String = String.Empty
                                    If (ADConnectionManager.BackEndDatabase = 1) Then
                                        sTempTableNames = mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                                        strMainDbName = "MainDB"

                                    End If
                                End If

                            End If
                        Else
                            ' A reachable domain skipped the dialog, so its computer list is saved
                            ' through the workgroup call, with the SQL table prefix on back end 1
                            ' and an empty prefix otherwise.
                            Dim strADTempTableNames As String = String.Empty
                            If (ADConnectionManager.BackEndDatabase = 1) Then
                                strADTempTableNames = mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                            End If
                            ADConnectionManager.SaveComputerListForADWorkGroup(sObjectDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), strADTempTableNames)

                            ' No dialog ran on this path, so scan option 1 is set here and passed
                            ' to Collect instead of the default 0.
                            sScanOption = 1
                        End If

                    End If

                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    objCollector.DC = blnDCCheck
                    objCollector.Servers = blnServerCheck
                    objCollector.Computers = blnWorkstationCheck
                    blnIsFromSQLDB = True
                    ' Collect receives the domain's user name and password from
                    ' GetUserNamePasswordForDomain, plus the scan option, profile and collection
                    ' key; without a selection step the stored ReportStatus becomes the collection
                    ' key instead.
                    If (blnReturn = True) Then
                        Dim sUserName As String = String.Empty
                        Dim sPassword As String = String.Empty
                        ADConnectionManager.GetUserNamePasswordForDomain(sObjectDomainName, sUserName, sPassword)
                        blnIsFromSQLDB = objCollector.Collect(sUserName, sPassword, strCollectionKey, ABForced, sScanOption, sScanProfileName, ReportGenerated)
                    Else
                        strCollectionKey = ReportStatus
                    End If
                    'Complete the scan if it is cancelled
                    If ((blnReturn = False)) Then
                        ' Cancelling the host dialog exits earlier, so blnReturn is False here
                        ' only when no selection step ran, as when a stored status row was found.
                        Dim TableName As String = String.Empty
                        If ADConnectionManager.BackEndDatabase = 1 Then
                            ' On the SQL back end the main server list is the MainDB-prefixed
                            ' table; on back end 0 the prefix part is empty and the list is read
                            ' from ARKMain.lst under the current path.
                            TableName = "MainDB"
                        End If
                        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                            ' If the main list already has servers for the domain, nothing is
                            ' removed. Otherwise the domain's rows are deleted from each table
                            ' GetTables gives for the tab, and its status row goes too, so the
                            ' next call finds no status row and shows the dialog. Quotes in the
                            ' domain name are doubled, so a'b becomes a''b.
                            If (HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & TableName & "tblADServers] where DomainName='" & Replace(sObjectDomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) = True) Then

                            Else
                                'reconstruct the computer list
                                If (GObj_DataHandler.GStr_Tab <> "Domains-Trust") Then
                                    ' Each table name comes from GetTables for the current tab;
                                    ' Zap or ZapSQLTable deletes only the rows whose DomainName
                                    ' matches the handler's domain.
                                    For i = 0 To UBound(GetTables(GObj_DataHandler.GStr_Tab))
                                        If ADConnectionManager.BackEndDatabase = 0 Then
                                            Zap(GetTables(GObj_DataHandler.GStr_Tab)(i), GObj_DataHandler.DbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                        Else
                                            ZapSQLTable(GetTables(GObj_DataHandler.GStr_Tab)(i), GObj_DataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                        End If

                                    Next
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        ' The status row is matched on the domain as Src and on
                                        ' the handler's CollectionKey as ReportName.
                                        Zap("tblStatus", GObj_DataHandler.DbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                    Else
                                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName(".") & "tblStatus]", GObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                    End If

                                End If
                            End If

                        End If

                    End If

                ElseIf ((GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Resource = "Inventory Summary")) Then
                    ' The enumeration mode and the three dialog filters are set on the collector
                    ' before the computer list is prepared.
                    objCollector.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                    sObjectDomainName = GObj_DataHandler.GStr_Domain

                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    objCollector.DC = blnDCCheck
                    objCollector.Servers = blnServerCheck
                    objCollector.Computers = blnWorkstationCheck
                    If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                        If (blnIsPinging = False) Then
                            ' In Active Directory mode with an accepted dialog, the domain's
                            ' computer list is written to this resource's tables before Collect
                            ' runs.
                            If (blnReturn = True) Then
                                Dim sTempTableNames As String = String.Empty
                                Dim strMainDbName As String = String.Empty
                                If ADConnectionManager.BackEndDatabase = 1 Then
                                    sTempTableNames = mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                                    strMainDbName = "MainDB"
                                End If
                                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                                    'Save the computer list for other reports
                                    ' A domain that already has server rows in the main list reuses them through a
                                    ' table copy, as for the other reports. Otherwise computers are read from the
                                    ' directory.
                                    If (HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & strMainDbName & "tblADServers] where DomainName='" & Replace(sObjectDomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) = True) Then
                                        ' Both list calls receive the resource database, the SQL
                                        ' temp-table prefix (empty on back end 0) and the three
                                        ' filters; blnStatus holds their result, and False
                                        ' triggers the cleanup below.
                                        blnStatus = ADConnectionManager.CopyDatafromTabletoAnotherTable(sObjectDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), sTempTableNames, blnDCCheck, blnServerCheck, blnWorkstationCheck)
                                    Else
                                        blnStatus = ADConnectionManager.CollectADComputersInDomain(sObjectDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), sTempTableNames, blnDCCheck, blnServerCheck, blnWorkstationCheck)
                                    End If

                                    'Complete the scan if it is cancelled
                                    If (blnStatus = False) Then
                                        ' GetWMITables gives the tables for this resource and tab.
                                        ' The domain's rows in each table and its status row are
                                        ' deleted, so the next call finds no status row.
                                        myTables = GetWMITables(GObj_DataHandler.GStr_Resource, GObj_DataHandler.GStr_Tab, "")
                                        If ADConnectionManager.BackEndDatabase = 0 Then
                                            For Each DefaultTable In myTables
                                                Zap(DefaultTable, GObj_DataHandler.DbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                            Next
                                            Zap("tblStatus", GObj_DataHandler.DbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))

                                        Else
                                            For Each DefaultTable In myTables
                                                ZapSQLTable(DefaultTable, GObj_DataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                            Next
                                            ' On the SQL back end the status table name uses the
                                            ' resource prefix with an empty second argument, the
                                            ' same name the lookup at the top uses for these
                                            ' resources.
                                            ZapSQLTable("[" & mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus]", GObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                        End If

                                    End If
                                End If
                            End If
                        Else
                            Dim strADTempTableNames As String = String.Empty
                            If (ADConnectionManager.BackEndDatabase = 1) Then
                                strADTempTableNames = mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                            End If
                            ' A reachable domain skipped the dialog, so its computers are saved
                            ' with SaveADComputersInWorkgroupToDB and sScanOption keeps its
                            ' default 0.
                            ADConnectionManager.SaveADComputersInWorkgroupToDB(sObjectDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), strADTempTableNames)

                        End If
                    End If

                    ADConnectionManager.GetUserNamePasswordForDomain(sObjectDomainName, objCollector.ConnectAsUserName, objCollector.ConnectAsUserPassword)
                    blnIsFromSQLDB = True

                    If (blnReturn = True) Then
                        ' lngWMIActionSelect is never assigned in this sub, so Collect receives 0
                        ' for it. Without a selection step the stored ReportStatus becomes the
                        ' collection key.
                        blnIsFromSQLDB = objCollector.Collect(strCollectionKey, ABForced, lngWMIActionSelect, sScanOption, sScanProfileName, ReportGenerated)
                    Else
                        strCollectionKey = ReportStatus
                    End If
                Else
                    ' Any other resource collects every time, with only the key, the forced flag
                    ' and the report date output.
                    blnIsFromSQLDB = objCollector.Collect(strCollectionKey, ABForced, ReportGenerated)

                End If
            End If
            ' Every path that reaches here releases the window lock and processes pending messages
            ' before the grid is refilled, including the path where the binding check failed.
            LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()

            ' Fill the listview with the retrieved data
            dsReport = New DataSet

            ' The grid is filled from the collector's Query only when blnIsFromSQLDB is True; rows
            ' go to lstView and grdView and into dsReport. Back end 0 uses FillDGridMDBEx, any
            ' other value FillDGridSQLEX.
            If blnIsFromSQLDB Then
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    If (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files") Then
                        FillDGridMDBEx(lstView, grdView, objCollector.Query, GObj_DataHandler.DbName("."), "", False, True, False, dsReport)

                    Else
                        FillDGridMDBEx(lstView, grdView, objCollector.Query, GObj_DataHandler.DbName("."), "", False, True, False, dsReport)
                    End If

                Else

                    If (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files") Then
                        FillDGridSQLEX(lstView, grdView, objCollector.Query, GObj_DataHandler.DbName("."), "", False, True, False, dsReport)

                    Else
                        FillDGridSQLEX(lstView, grdView, objCollector.Query, GObj_DataHandler.DbName("."), "", False, True, False, dsReport)
                    End If
                End If

                ' The report date, the query and the database name are stored in members outside
                ' this sub; the database name follows the same back-end choice as the status
                ' lookup, with "." as the resource argument.
                ReportDate = ReportGenerated
                ReportViewerSQLQuery = objCollector.Query

                ReportDBName = IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("."), GObj_DataHandler.SingleSQLDbName("."))

            End If

            ' The handler reference is cleared on objCollector before objCollector itself is released.
            objCollector.GObj_DataHandler = Nothing
            objCollector = Nothing

            ' The default cursor is restored on this normal path after the collector is released.
            Cursor.Current = Cursors.Default

            ' Finally set the status of all datas in the listview
            SetStatus()
' Target of the jump above; execution also falls through to it after SetStatus, so the window lock
' is released on both routes.
ErrHandlerExit:

            LockWindowUpdate(0)

            Exit Sub
        End Sub

    End Module
End Namespace
