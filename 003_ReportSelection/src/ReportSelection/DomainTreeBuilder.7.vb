' ShowReport refreshes the parent form's grid for the current tab, either from stored results or
' from a new collection run. It first looks up a stored status row for the tab. That lookup can
' switch a silent call into one that prompts, or a prompting call into one that only reads. It
' then shows the prompt that fits the resource (an event-log file picker, the folder or file
' enumeration form, or the host selection form). Next it creates a collector object for the
' resource, copies the user's choices onto it and calls its Collect with a resource-specific
' argument list. On success it writes C, D, V and F flags into ParentForm.Tag and fills the grid
' from the collector's Query. Throughout, GObj_DataHandler carries the tab, resource, host and
' domain, and ADConnectionManager.BackEndDatabase (0 or otherwise) picks the tblStatus or prefixed
' SQL table names and DbName or SingleSQLDbName.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager

Namespace ReportSelection
Partial Module DomainTreeBuilder
    ''' <summary>
    ''' ABForced and ShowDialog are ByVal, so the dialog outcomes written to them below stay local
    ''' and only steer this call and the arguments passed to Collect. ReportGenerated and
    ''' ReportStatus are ByRef outputs. They are filled by GetReportStatusWithTableName when stored
    ''' status exists, and Collect may overwrite ReportGenerated. When no collection runs,
    ''' ReportStatus is copied into strModule so the Done and Canceled flags reflect the stored
    ''' status.
    ''' </summary>
    Public Sub ShowReport(ByVal ABForced As Boolean, ByVal ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)

        ' lRetCode is not a return code here: it receives the parent form's window handle and is
        ' later passed as the third argument to Collect for the inventory resources.
        Dim lRetCode, lFileCount As Integer, strDisplayType As String
        ' blnCollect is only set True by a confirmed dialog or a successful host ping. While it
        ' stays False, most branches skip Collect and show whatever the database already holds.
        Dim blnCollect As Boolean, blnCollectResult As Boolean, objCollect As Object
        ' Despite its name, this flag holds the Boolean result of CopyDatafromTabletoAnotherTable
        ' or CollectADComputersInDomain in the inventory branch. A False result there clears that
        ' domain's inventory rows.
        Dim blnHideIdenticalPermissions As Boolean
        ' Set True only when IsHostPinging succeeds. In the Domains and inventory branches, True
        ' selects the workgroup save calls instead of the entire-domain computer list.
        Dim bCollectCancelled As Boolean
        Dim strModule As String, objMain As Object, cancelstatus As Boolean
        Dim strParam2 As String, strParam3 As String, strBackEndDBName As String
        ' Scan option from SelectHostsForm. A value of 0 in the Domains branch triggers
        ' SaveComputerListForADEntireDomainScan, after which it is forced to 1 before Collect sees
        ' it.
        Dim sScanOption As Short
        Dim lReturnCode As Long
        Dim blnDCCheck As Boolean, blnServerCheck As Boolean, blnWorkstationCheck As Boolean
        Dim wEvents As Object
        Dim strLogName As String
        Dim strDestinationFile As String
        Dim strDomainName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim hostName As String
        Dim strScanProfileName As String
        Dim strTempTableName As String
        ' Passed ByRef to GetBindingOptions and GetBindingCredentials, so its value after those
        ' calls comes from them, not from the False set here.
        Dim blnNewTable As Boolean

        ' Every runtime error from here on resumes at the next statement. A failed query, dialog
        ' or late-bound call therefore leaves its target variable at its previous value instead of
        ' aborting the method.
        On Error Resume Next

        strModule = ""
        strLogName = ""
        ' The saved-log path blanks GStr_Host, so the original host is captured here and written
        ' back near the end for Events.
        hostName = GObj_DataHandler.GStr_Host
        objCollect = Nothing
        strScanProfileName = ""
        wEvents = Nothing

        ' With no parent form there is no grid or window to work on. The method returns before
        ' touching any shared state, so nothing needs restoring.
        If GObj_DataHandler.ParentForm Is Nothing Then
            Exit Sub
        End If

        ' Dropping all columns empties the grid before any new data arrives, so a failed or
        ' skipped fill leaves it blank rather than showing the previous report.
        GObj_DataHandler.ParentForm.Grd1.ColumnCount = 0
        GObj_DataHandler.ParentForm.Grd1.Refresh()
        lRetCode = GObj_DataHandler.ParentForm.[Handle].ToInt32()
        ' A status lookup runs only when the caller did not ask for a dialog and the tab or
        ' resource is one that records status. The branches below can turn ShowDialog back on when
        ' no status row exists, which forces the prompt further down.
        If Not ShowDialog And (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Or GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust" Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Tab = "Inventory Summary-System software info" Or GObj_DataHandler.GStr_Tab = "Inventory Summary-System hardware info" Or GObj_DataHandler.GStr_Tab = "Events-Saved Logs") Then
            If GObj_DataHandler.GStr_Tab = "Resources-Folders" Then
                Dim strQuery, strQueryWithStatus As String
                strQuery = String.Empty
                strQueryWithStatus = String.Empty
                If BackEndDatabase = 0 Then
                    ' Resources status rows are keyed by the host as a UNC-style source. Example:
                    ' for host SRV01 the value handed to Quotes is \\SRV01, and ReportName is the
                    ' fixed text Folders.
                    strQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                    strQueryWithStatus = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                Else
                    ' The SQL backend keeps status in a bracketed table whose name is
                    ' GetSQLTablesName() followed by ResourcetblStatus, instead of the plain
                    ' tblStatus used by backend 0.
                    strQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                    strQueryWithStatus = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                End If
                ' ShowDialog becomes True exactly when HasData finds no status row. A
                ' never-collected tab therefore prompts the user even though the caller asked for
                ' a silent refresh.
                ShowDialog = Not HasData(strQuery, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")))
                ' With stored status present, only the ByRef outputs are filled. blnCollect stays
                ' False, so the Resources branch later skips Collect and just redisplays the
                ' stored rows.
                If Not ShowDialog Then
                    If BackEndDatabase = 0 Then
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                    Else
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                    End If
                End If
            ElseIf GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                Dim strQueryWithStatus As String
                Dim strQuery As String
                strQuery = String.Empty
                strQueryWithStatus = String.Empty
                If BackEndDatabase = 0 Then
                    ' Same lookup as the folders case, with the report name Files under the same
                    ' \\host source.
                    strQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                    strQueryWithStatus = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                Else
                    strQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                    strQueryWithStatus = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                End If
                ShowDialog = Not HasData(strQuery, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")))
                If Not ShowDialog Then
                    If BackEndDatabase = 0 Then
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                    Else
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, ReportStatus)
                    End If
                End If
            ElseIf GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust" Then
                Dim strQuery As String
                Dim strTableName, strQueryWithStatus As String
                ' The report name is the text after the first hyphen of the tab. Example: for
                ' Domains-Shares, InStr returns 8, Mid starts at 9 and yields Shares. Domain
                ' reports are keyed by GStr_Domain rather than by host.
                strTableName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                strQuery = String.Empty
                strQueryWithStatus = String.Empty
                ' Only backend values 0 and 1 are handled here; any other value leaves both query
                ' strings empty.
                If BackEndDatabase = 0 Then
                    strQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                    strQueryWithStatus = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                ElseIf BackEndDatabase = 1 Then
                    strQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "StandardDomtblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                    strQueryWithStatus = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "StandardDomtblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                End If
                ShowDialog = Not HasData(strQuery, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")))
                If Not ShowDialog Then
                    If BackEndDatabase = 0 Then
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")), ReportGenerated, ReportStatus)
                    Else
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")), ReportGenerated, ReportStatus)
                    End If
                End If
            ElseIf GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Resource = "Inventory Summary" Then
                Dim strQuery As String
                Dim strTableName, strQueryWithStatus As String
                strTableName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                strQuery = String.Empty
                strQueryWithStatus = String.Empty
                If BackEndDatabase = 0 Then
                    strQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                    strQueryWithStatus = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                ElseIf BackEndDatabase = 1 Then
                    ' The SQL status table name is built from GetSQLTablesPrefixName for the
                    ' resource with an empty second argument, followed by tblStatus.
                    strQuery = "Select ReportStatus from [" & GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                    strQueryWithStatus = "Select ReportStatus,ReportDate from [" & GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes(strTableName)
                End If
                ShowDialog = Not HasData(strQuery, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)))
                If Not ShowDialog Then
                    If BackEndDatabase = 0 Then
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), ReportGenerated, ReportStatus)
                    Else
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), ReportGenerated, ReportStatus)
                    End If
                End If
            ElseIf GObj_DataHandler.GStr_Tab = "Events-Saved Logs" Then
                Dim strQueryWithStatus As String
                Dim strQuery As String
                strQuery = String.Empty
                strQueryWithStatus = String.Empty
                If BackEndDatabase = 0 Then
                    ' Saved-log status is keyed by the bare host, without the \\ prefix that the
                    ' Resources lookups add.
                    strQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                    strQueryWithStatus = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                Else
                    strQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & "EventstblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                    strQueryWithStatus = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & "EventstblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Saved Logs")
                End If
                ShowDialog = Not HasData(strQuery, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Events"), GObj_DataHandler.SingleSQLDbName("Events")))
                If Not ShowDialog Then
                    If BackEndDatabase = 0 Then
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Events"), GObj_DataHandler.SingleSQLDbName("Events")), ReportGenerated, ReportStatus)
                    Else
                        GetReportStatusWithTableName(strQueryWithStatus, IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("Events"), GObj_DataHandler.SingleSQLDbName("Events")), ReportGenerated, ReportStatus)
                    End If
                End If
            End If
        End If

        ' The whole dialog, collection and report-building section runs only when
        ' GetBindingOptions returns True for the custom domain name. Otherwise blnCollectResult
        ' stays False and the grid fill at the end is skipped.
        strDomainName = GObj_DataHandler.GstrCustomDomainName
        blnNewTable = False
        If ADConnectionManager.GetBindingOptions(strDomainName, blnNewTable, Nothing) Then
            ' The Events prompt is a file picker and only appears for the Saved Logs tab. Only OK
            ' sets blnCollect, and a cancelled picker leaves strLogName empty.
            If GObj_DataHandler.GStr_Resource = "Events" And ShowDialog Then
                GObj_DataHandler.ParentForm.Grd1.Tag = ""
                strLogName = ""
                If GObj_DataHandler.GStr_Tab = "Events-Saved Logs" Then
                    On Error Resume Next
                    frmImageList.OpenFileDialog1.FileName = ""
                    ' The filter offers .evtx and .evt event-log files plus all files. The default
                    ' filter index selects the first entry.
                    frmImageList.OpenFileDialog1.Filter = "Event Log (*.evtx)|*.evtx|Event Log (*.evt)|*.evt|All files (*.*)|*.*"
                    If frmImageList.OpenFileDialog1.ShowDialog() = DialogResult.OK Then
                        strLogName = frmImageList.OpenFileDialog1.FileName
                        blnCollect = True
                    End If
                    ' The host is blanked whether or not a file was chosen; it is put back from
                    ' hostName near the end. The grid Tag and window title carry the chosen path,
                    ' which is empty after a cancel.
                    GObj_DataHandler.GStr_Host = ""
                    GObj_DataHandler.ParentForm.Grd1.Tag = strLogName
                    GObj_DataHandler.ParentForm.Text = "Events - Saved Log (" & strLogName & ")"
                    GObj_DataHandler.ParentForm.Refresh()
                    ' This switches off the resume-next handling for the rest of the method on
                    ' this path, so any later runtime error propagates to the caller instead of
                    ' being skipped.
                    On Error GoTo 0
                End If
            ElseIf GObj_DataHandler.GStr_Resource = "Resources" And ShowDialog Then
                ' Folders and files share one enumeration form; objectType tells it which kind of
                ' object to list.
                If GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                    Dim objFrmResource As New FolderEnumerationForm
                    If GObj_DataHandler.GStr_Tab = "Resources-Folders" Then
                        objFrmResource.objectType = AppConstants.PermissionObjectType.ObjectTypeFolders
                    ElseIf GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                        objFrmResource.objectType = AppConstants.PermissionObjectType.ObjectTypeFiles
                    End If
                    ' The parent window is locked against repainting while the modal form runs,
                    ' and the lock is released with LockWindowUpdate(0) as soon as it closes.
                    LockWindowUpdate(GObj_DataHandler.ParentForm.[Handle].ToInt32())
                    objFrmResource.DomainName = GObj_DataHandler.GstrCustomDomainName
                    objFrmResource.ServerName = GObj_DataHandler.GStrHost
                    ' The enumeration form receives the parent form through this shared field. The
                    ' outcome is then read back from ParentForm.IsCancelled, not from ShowDialog's
                    ' return value.
                    FolderEnumerationForm.objForm = GObj_DataHandler.ParentForm
                    objFrmResource.ShowDialog()
                    objFrmResource = Nothing
                    LockWindowUpdate(0)
                    GObj_DataHandler.ParentForm.Refresh()

                    ' Both the collect decision and the forced flag follow the cancel state. A
                    ' cancelled form means no Collect and the stored data is shown instead.
                    blnCollect = Not GObj_DataHandler.ParentForm.IsCancelled
                    ABForced = Not GObj_DataHandler.ParentForm.IsCancelled
                End If
            ElseIf GObj_DataHandler.GStr_Resource = "Domains" And ShowDialog Then
                If GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust" Then
                    ' The Trust tab shows no selection form; it only reads the parent form's
                    ' current IsCancelled state.
                    If GObj_DataHandler.GStr_Tab = "Domains-Trust" Then
                        GObj_DataHandler.ParentForm.Refresh()
                        blnCollect = Not GObj_DataHandler.ParentForm.IsCancelled
                        ABForced = Not GObj_DataHandler.ParentForm.IsCancelled
                    Else
                        ' In enumeration mode 1, a successful ping of the custom domain name skips
                        ' the host selection form entirely. It marks the run for the workgroup
                        ' save path, forces collection and clears IsCancelled, while ABForced
                        ' keeps its incoming value.
                        If ADConnectionManager.EnumerationMode = 1 Then
                            If ADConnectionManager.IsHostPinging(GObj_DataHandler.GstrCustomDomainName, lReturnCode) Then
                                bCollectCancelled = True
                                blnCollect = True
                                GObj_DataHandler.ParentForm.IsCancelled = False
                            Else
                                SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                                If GObj_DataHandler.GStr_Tab.Contains("-") Then
                                    ' The host form gets the part of the tab after the first
                                    ' hyphen. Example: Domains-Applications becomes Applications.
                                    SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                                Else
                                    SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                                End If
                                SelectHostsForm.ShowDialog()
                                ' The user's choices are copied out before the default form
                                ' instance is set to Nothing. After that, the next access to
                                ' SelectHostsForm gets a fresh form with default values.
                                sScanOption = SelectHostsForm.sScanOption
                                strScanProfileName = SelectHostsForm.sScanProfileName
                                blnDCCheck = SelectHostsForm.blnDCCheck
                                blnServerCheck = SelectHostsForm.blnServerCheck
                                blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                                My.Forms.SelectHostsForm = Nothing
                                LockWindowUpdate(0)
                                ' This path always clears bCollectCancelled, so the entire-domain
                                ' or host-list path runs later instead of the workgroup save.
                                bCollectCancelled = False
                                GObj_DataHandler.ParentForm.Refresh()
                                blnCollect = Not GObj_DataHandler.ParentForm.IsCancelled
                                ABForced = Not GObj_DataHandler.ParentForm.IsCancelled
                            End If
                        Else
                            ' In other enumeration modes the host selection form is always shown,
                            ' with the same read-back of scan option, profile and the DC, server
                            ' and workstation choices.
                            SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                            If GObj_DataHandler.GStr_Tab.Contains("-") Then
                                SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                            Else
                                SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                            End If
                            SelectHostsForm.ShowDialog()
                            sScanOption = SelectHostsForm.sScanOption
                            strScanProfileName = SelectHostsForm.sScanProfileName
                            blnDCCheck = SelectHostsForm.blnDCCheck
                            blnServerCheck = SelectHostsForm.blnServerCheck
                            blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                            My.Forms.SelectHostsForm = Nothing
                            LockWindowUpdate(0)
                            GObj_DataHandler.ParentForm.Refresh()
                            blnCollect = Not GObj_DataHandler.ParentForm.IsCancelled
                            ABForced = Not GObj_DataHandler.ParentForm.IsCancelled
                        End If
                    End If
                End If
            ElseIf (GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Resource = "Inventory Summary") And ShowDialog Then

                ' Inventory scans in mode 1 first refresh the server enumeration credentials. The
                ' current user name, password and local-binding flag go in ByRef, and whatever
                ' GetBindingCredentials returns is stored back on ADConnectionManager before the
                ' ping check.
                If ADConnectionManager.EnumerationMode = 1 Then
                    strUserName = ADConnectionManager.ServerEnumUserName
                    strPassword = ADConnectionManager.ServerEnumPassword
                    blnNewTable = ADConnectionManager.IsLocalBinding
                    ADConnectionManager.GetBindingCredentials(GObj_DataHandler.GstrCustomDomainName, strUserName, strPassword, blnNewTable)
                    ADConnectionManager.IsLocalBinding = blnNewTable
                    ADConnectionManager.ServerEnumPassword = strPassword
                    ADConnectionManager.ServerEnumUserName = strUserName
                    ' The ping outcome has the same effect as in the Domains branch: success
                    ' forces collection on the workgroup save path without showing the host form.
                    If ADConnectionManager.IsHostPinging(GObj_DataHandler.GstrCustomDomainName, lReturnCode) Then
                        bCollectCancelled = True
                        blnCollect = True
                        GObj_DataHandler.ParentForm.IsCancelled = False
                    Else
                        bCollectCancelled = False
                        SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName

                        If GObj_DataHandler.GStr_Tab.Contains("-") Then
                            SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                        Else
                            SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                        End If
                        SelectHostsForm.ShowDialog()
                        sScanOption = SelectHostsForm.sScanOption
                        strScanProfileName = SelectHostsForm.sScanProfileName
                        blnDCCheck = SelectHostsForm.blnDCCheck
                        blnServerCheck = SelectHostsForm.blnServerCheck
                        blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                        My.Forms.SelectHostsForm = Nothing
                        LockWindowUpdate(0)
                        GObj_DataHandler.ParentForm.Refresh()
                        blnCollect = Not GObj_DataHandler.ParentForm.IsCancelled
                        ABForced = Not GObj_DataHandler.ParentForm.IsCancelled
                    End If

                ElseIf ADConnectionManager.EnumerationMode = 0 Then
                    SelectHostsForm.GStrDomain = GObj_DataHandler.GstrCustomDomainName
                    If GObj_DataHandler.GStr_Tab.Contains("-") Then
                        SelectHostsForm.DomainbasedTabName = Mid(GObj_DataHandler.GStr_Tab, InStr(GObj_DataHandler.GStr_Tab, "-") + 1)
                    Else
                        SelectHostsForm.DomainbasedTabName = GObj_DataHandler.GStr_Tab
                    End If
                    SelectHostsForm.ShowDialog()
                    sScanOption = SelectHostsForm.sScanOption
                    strScanProfileName = SelectHostsForm.sScanProfileName
                    blnDCCheck = SelectHostsForm.blnDCCheck
                    blnServerCheck = SelectHostsForm.blnServerCheck
                    blnWorkstationCheck = SelectHostsForm.blnWorkstationCheck
                    My.Forms.SelectHostsForm = Nothing
                    LockWindowUpdate(0)
                    GObj_DataHandler.ParentForm.Refresh()
                    blnCollect = Not GObj_DataHandler.ParentForm.IsCancelled
                    ABForced = Not GObj_DataHandler.ParentForm.IsCancelled
                End If
            End If
            If GObj_DataHandler.GStr_Resource <> "Events" And GObj_DataHandler.GStr_Tab = "Saved Logs" Then
                LockWindowUpdate(GObj_DataHandler.ParentForm.[Handle].ToIni32())
            End If
            ' The wait cursor covers the whole collection. It is reset to the default only on the
            ' normal path further down.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            cancelstatus = False
            ' Lets queued window messages, including the repaints requested above, be processed
            ' before the possibly long collection call.
            Application.DoEvents()
            If cancelstatus Then GoTo ExitProc
            strBackEndDBName = IIf(Len(GObj_DataHandler.GStr_Domain) = 0, GObj_DataHandler.GStr_Host, GObj_DataHandler.GStr_Domain)
            ' The collector key is the resource name minus its last character. Example: Domains
            ' gives Domain, Resources gives Resource and Events gives Event.
            strParam2 = Left(GObj_DataHandler.GStr_Resource, Len(GObj_DataHandler.GStr_Resource) - 1)
            ' Only the C, V and F flags are stripped before being recomputed; a D already in Tag
            ' stays. Example: a Tag of DCF becomes D.
            GObj_DataHandler.ParentForm.Tag = Replace(GObj_DataHandler.ParentForm.Tag, "C", "")
            GObj_DataHandler.ParentForm.Tag = Replace(GObj_DataHandler.ParentForm.Tag, "V", "")
            GObj_DataHandler.ParentForm.Tag = Replace(GObj_DataHandler.ParentForm.Tag, "F", "")
            ' objMain is late-bound, so every member below is resolved at run time. This is why
            ' Collect can take a different number of arguments for each resource: four for Events,
            ' seven for Domains, six for inventory and three elsewhere.
            objMain = CreateObjectForWelraTor(strParam2)
            ' The collector gets the shared handler for the duration of the call; the reference is
            ' cleared again after the grid has been filled.
            objMain.GObj_DataHandler = GObj_DataHandler
            If GObj_DataHandler.GStr_Resource = "Events" Then
                ' The chosen file is handed over only when the collection key matches Saved Logs,
                ' ignoring case, and a file was actually picked.
                If GObj_DataHandler.CollectionKey().Equals("Saved Logs", StringComparison.CurrentCultureIgnoreCase) Then
                    If Not ISEmpty(strLogName) Then
                        objMain.EventsSavedLogFileName = strLogName
                    End If
                End If
                ' If no file was picked for a saved log, Collect is skipped. The stored
                ' ReportStatus becomes strModule and the result is treated as success, so the grid
                ' is filled from the existing data.
                If GObj_DataHandler.GStr_Tab = "Events-Saved Logs" Then
                    If blnCollect Then
                        blnCollectResult = objMain.Collect(strModule, ABForced, strLogName, ReportGenerated)
                    Else
                        strModule = ReportStatus
                        blnCollectResult = True
                    End If
                Else
                    ' Every other Events tab collects unconditionally, whether or not a dialog
                    ' ran.
                    blnCollectResult = objMain.Collect(strModule, ABForced, strLogName, ReportGenerated)
                End If

            ElseIf GObj_DataHandler.GStr_Resource = "Registrys" Then
                ' Registry collection receives the parent form's current DisplayType as its third
                ' argument.
                strDisplayType = GObj_DataHandler.ParentForm.DisplayType
                blnCollectResult = objMain.Collect(strModule, ABForced, strDisplayType)
            ElseIf GObj_DataHandler.GStr_Resource = "Resources" And (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files") Then
                ' The scan options are copied from the parent form onto the collector, so they
                ' must be set on ParentForm before this point.
                objMain.ListOfShares = GObj_DataHandler.ParentForm.ListOfShares
                objMain.ListOption = GObj_DataHandler.ParentForm.ListOption
                objMain.ListWhat = GObj_DataHandler.ParentForm.ListWhat
                objMain.Enumerate = GObj_DataHandler.ParentForm.Enumerate
                objMain.SubFolderLevel = GObj_DataHandler.ParentForm.SubFolderLevel
                objMain.HideIdenticalPermissions = GObj_DataHandler.ParentForm.HideIdenticalPermissions
                ' With the SQL backend the collector's table timestamp is set to Resource.
                If ADConnectionManager.BackEndDatabase = 1 Then
                    objMain.Gstr_TableTimeStamp = "Resource"
                End If
                blnCollectResult = True
                If blnCollect Then
                    ' Collect runs only after a confirmed enumeration form; otherwise the result
                    ' stays True and the stored rows are shown.
                    blnCollectResult = objMain.Collect(strModule, ABForced, ReportGenerated)
                End If
            ElseIf GObj_DataHandler.GStr_Resource = "Domains" And (GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust") Then
                objMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                strDomainName = GObj_DataHandler.GStr_Domain

                ' If the connection manager has an entry for the domain, its stored user name and
                ' password become the collector's connect-as identity. Otherwise both are set to
                ' Nothing.
                If AppConstants.gobjConnectionMGR.GetConnectionObject(strDomainName, objCollect) Then

                    objMain.ConnectAsUserName = objCollect.GetInfo(AppConstants.ConnectionProperty.ConMGRPropertyUserName)
                    objMain.ConnectAsUserPassword = objCollect.GetInfo(AppConstants.ConnectionProperty.ConMGRPropertyPassword)
                    objCollect = Nothing
                Else
                    objMain.ConnectAsUserName = Nothing
                    objMain.ConnectAsUserPassword = Nothing
                End If

                blnCollectResult = True

                objMain.BackEndDatabase = ADConnectionManager.BackEndDatabase
                ' Computer-list preparation happens only in enumeration mode 1. Without a ping
                ' hit, a scan option of 0 on a non-Trust tab saves the entire domain's computer
                ' list when collection is confirmed, then switches the option to 1.
                If ADConnectionManager.EnumerationMode = 1 Then
                    If Not bCollectCancelled Then
                        If sScanOption = 0 Then
                            If GObj_DataHandler.GStr_Tab <> "Domains-Trust" Then
                                Dim strMainTableNameWithSrc As String
                                strMainTableNameWithSrc = String.Empty
                                strDestinationFile = String.Empty
                                If ADConnectionManager.BackEndDatabase = 1 Then
                                    strMainTableNameWithSrc = GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                                    strDestinationFile = "MainDB"
                                End If
                                If Not GObj_DataHandler.ParentForm.IsCancelled Then
                                    If blnCollect Then
                                        ADConnectionManager.SaveComputerListForADEntireDomainScan(strDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), GObj_DataHandler.GetTableResName(GObj_DataHandler.GStr_Resource), blnDCCheck, blnServerCheck, blnWorkstationCheck)
                                        sScanOption = 1
                                    End If
                                End If
                            End If
                        End If
                    Else
                        strTempTableName = String.Empty
                        If ADConnectionManager.BackEndDatabase = 1 Then
                            strTempTableName = GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                        End If
                        ADConnectionManager.SaveComputerListForADWorkGroup(strDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), strTempTableName)
                        sScanOption = 1
                    End If
                End If
                ' The enumeration mode and the DC, server and workstation choices from the host
                ' form are copied to the collector whether or not it collects.
                objMain.EnumMode = ADConnectionManager.EnumerationMode
                objMain.DC = blnDCCheck
                objMain.Servers = blnServerCheck
                objMain.Computers = blnWorkstationCheck
                blnCollectResult = True
                If blnCollect Then
                    strUserName = String.Empty
                    strPassword = String.Empty
                    ' The domain credentials are fetched into empty strings and passed as the
                    ' first two Collect arguments, alongside the possibly rewritten scan option.
                    ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
                    blnCollectResult = objMain.Collect(strUserName, strPassword, strModule, ABForced, sScanOption, strScanProfileName, ReportGenerated)
                Else
                    ' Without collection, the stored status stands in for the module result so the
                    ' Done and Canceled flags still reflect it.
                    strModule = ReportStatus
                End If
                ' When the user cancelled and nothing was collected, a domain with no tblADServers
                ' row has its report tables and its status row cleared. The domain name is escaped
                ' for the literal by doubling quotes, so O'Neil becomes O''Neil.
                If (Not blnCollect) AndAlso GObj_DataHandler.ParentForm.IsCancelled Then
                    strParam3 = String.Empty
                    If ADConnectionManager.BackEndDatabase = 1 Then
                        strParam3 = "MainDB"
                    End If
                    If ADConnectionManager.EnumerationMode = 1 Then
                        If Not HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & strParam3 & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) Then
                            If GObj_DataHandler.GStr_Tab <> "Domains-Trust" Then
                                ' Each table listed by GetTables for the tab gets Zap or
                                ' ZapSQLTable with a DomainName filter on the current domain.
                                For lFileCount = 0 To UBound(GetTables(GObj_DataHandler.GStr_Tab))
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        Zap(GetTables(GObj_DataHandler.GStr_Tab)(lFileCount), GObj_DataHandler.DbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                    Else
                                        ZapSQLTable(GetTables(GObj_DataHandler.GStr_Tab)(lFileCount), GObj_DataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                    End If
                                Next lFileCount
                                ' The status row is targeted by domain as source and by the
                                ' collection key as report name, matching the key of the earlier
                                ' status lookup.
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    Zap("tblStatus", GObj_DataHandler.DbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                Else
                                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName(".") & "tblStatus]", GObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf (GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Or GObj_DataHandler.GStr_Resource = "Inventory Summary") Then
                objMain.ConnectionMGRObject = AppConstants.gobjConnectionMGR
                strDomainName = GObj_DataHandler.GStr_Domain
                objMain.EnumMode = ADConnectionManager.EnumerationMode
                objMain.DC = blnDCCheck
                objMain.Servers = blnServerCheck
                objMain.Computers = blnWorkstationCheck
                If ADConnectionManager.EnumerationMode = 1 Then
                    If Not bCollectCancelled Then
                        If Not GObj_DataHandler.ParentForm.IsCancelled Then
                            ' strParam2 and strParam3 are reused here. They hold the SQL table
                            ' prefix and MainDB for the SQL backend, and stay empty for backend 0.
                            strParam2 = String.Empty
                            strParam3 = String.Empty
                            If ADConnectionManager.BackEndDatabase = 1 Then
                                strParam2 = GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                                strParam3 = "MainDB"
                            End If

                            ' If tblADServers already lists computers for the domain, they are
                            ' copied into the resource tables; otherwise they are gathered from
                            ' the domain. Both calls receive the DC, server and workstation
                            ' choices.
                            If HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & strParam3 & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) Then
                                blnHideIdenticalPermissions = ADConnectionManager.CopyDatafromTabletoAnotherTable(strDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), strParam2, blnDCCheck, blnServerCheck, blnWorkstationCheck)
                            Else
                                blnHideIdenticalPermissions = ADConnectionManager.CollectADComputersInDomain(strDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), strParam2, blnDCCheck, blnServerCheck, blnWorkstationCheck)
                            End If
                            ' When the copy or gather returns False, every table from GetWMITables
                            ' for this tab has the domain's rows cleared, together with the
                            ' domain's status row for the collection key.
                            If Not blnHideIdenticalPermissions Then
                                If ADConnectionManager.EnumerationMode = 1 Then
                                    Dim arrTableNames() As String
                                    arrTableNames = GetWMITables(GObj_DataHandler.GStr_Resource, GObj_DataHandler.GStr_Tab, "")
                                    If ADConnectionManager.BackEndDatabase = 1 Then
                                        For Each strSQLTableName As String In arrTableNames
                                            ZapSQLTable(strSQLTableName, GObj_DataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                        Next

                                        ZapSQLTable("[" & mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus]", GObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                    Else
                                        For Each tableName As String In arrTableNames
                                            Zap(tableName, GObj_DataHandler.DbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                        Next
                                        Zap("tblStatus", GObj_DataHandler.DbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                                    End If
                                End If
                            End If
                        End If
                    Else
                        strTempTableName = String.Empty
                        If ADConnectionManager.BackEndDatabase = 1 Then
                            strTempTableName = GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
                        End If
                        ADConnectionManager.SaveADComputersInWorkgroupToDB(strDomainName, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), strTempTableName)
                    End If
                End If
                ' The domain credentials are fetched with the collector's connect-as properties as
                ' the output arguments, not local variables.
                ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, objMain.ConnectAsUserName, objMain.ConnectAsUserPassword)
                blnCollectResult = True
                If blnCollect Then
                    ' Inventory Collect takes the window handle captured at the start as its third
                    ' argument.
                    blnCollectResult = objMain.Collect(strModule, ABForced, lRetCode, sScanOption, strScanProfileName, ReportGenerated)
                Else
                    strModule = ReportStatus
                End If
                If (Not blnCollect) AndAlso GObj_DataHandler.ParentForm.IsCancelled Then
                    If ADConnectionManager.EnumerationMode = 1 Then
                        ' The same cancel cleanup as the Domains branch, except that the tables
                        ' come from GetWMITables. For the SQL backend, the tblADServers check uses
                        ' the resource's prefix and the resource database.
                        If Not HasData("Select * from [" & GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ArkMain.lst", True), GObj_DataHandler.SingleSQLDbName("."))) Then
                            Dim arrTableNames() As String
                            arrTableNames = GetWMITables(GObj_DataHandler.GStr_Resource, GObj_DataHandler.GStr_Tab, "")
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                For Each strTableName As String In arrTableNames
                                    Zap(strTableName, GObj_DataHandler.DbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                Next
                                Zap("tblStatus", GObj_DataHandler.DbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                            Else
                                For Each strSQLTableName As String In arrTableNames
                                    ZapSQLTable(strSQLTableName, GObj_DataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(GObj_DataHandler.GStr_Domain))
                                Next
                                ZapSQLTable("[" & mGlob.GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, "") & "tblStatus]", GObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(GObj_DataHandler.CollectionKey()))
                            End If
                        End If
                    End If
                End If
            Else
                ' Every resource not matched above gets the plain three-argument Collect, whether
                ' or not a dialog ran.
                blnCollectResult = objMain.Collect(strModule, ABForced, ReportGenerated)
            End If
        End If

        ' Any window lock is released and the form is brought forward before the grid fill, so the
        ' refresh shows on the visible window.
        LockWindowUpdate(0)
        GObj_DataHandler.ParentForm.BringToFront()
        GObj_DataHandler.ParentForm.Refresh()
        Application.DoEvents()
        If blnCollectResult Then
            ' C is never added for the Resources folder and file tabs, Domains-Summary or the
            ' listed inventory resources. Example: strModule Canceled on Domains-Shares appends C,
            ' but on Domains-Summary it does not.
            If Not (GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos") Then
                If strModule = "Canceled" Then GObj_DataHandler.ParentForm.Tag = GObj_DataHandler.ParentForm.Tag & "C"
            End If
            ' D marks a Done module result, V a customized view and F a filtered one, each read
            ' from the collector after Collect.
            If strModule = "Done" Then GObj_DataHandler.ParentForm.Tag = GObj_DataHandler.ParentForm.Tag & "D"
            If objMain.IsCustomized Then GObj_DataHandler.ParentForm.Tag = GObj_DataHandler.ParentForm.Tag & "V"
            If objMain.IsFiltered Then GObj_DataHandler.ParentForm.Tag = GObj_DataHandler.ParentForm.Tag & "F"
            ' The Resources folder and file tabs use the plain fill routine and every other tab
            ' uses the Ex variant. The SQL backend swaps in the SQL versions against the single
            ' SQL database.
            If BackEndDatabase = 0 Then
                If GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                    FillDGrid(GObj_DataHandler.GGrid, objMain.Query, GObj_DataHandler.DbName("."))
                Else
                    FillDGridEx(GObj_DataHandler.GGrid, objMain.Query, GObj_DataHandler.DbName("."))
                End If
            Else
                If GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                    FillDGridSQL(GObj_DataHandler.GGrid, objMain.Query, GObj_DataHandler.SingleSQLDbName("."))
                Else
                    FillDGridSQLEX(GObj_DataHandler.GGrid, objMain.Query, GObj_DataHandler.SingleSQLDbName("."))
                End If
            End If
            ' The query, database and report date are stored on the parent form so the report
            ' viewer can rerun the same data.
            GObj_DataHandler.ParentForm.ReportViewerSQLQuery = objMain.Query
            GObj_DataHandler.ParentForm.ReportDBName = IIf(BackEndDatabase = 0, GObj_DataHandler.DbName("."), GObj_DataHandler.SingleSQLDbName("."))
            GObj_DataHandler.ParentForm.ReportDate = ReportGenerated
        End If
        ' The collector and its handler reference are dropped here, on every path that reaches
        ' this point.
        objMain.GObj_DataHandler = Nothing
        objMain = Nothing
        ' The parent form is re-enabled whether or not collection succeeded.
        GObj_DataHandler.ParentForm.Enabled = True
        If GObj_DataHandler.GStr_Resource = "Events" Then GObj_DataHandler.GStr_Host = hostName

        System.Windows.Forms.Cursor.Current = Cursors.Default

        ' SetStatus runs only on the normal path; a jump to ExitProc bypasses it along with the
        ' cursor reset.
        SetStatus()
' ExitProc is reached either by the early GoTo after DoEvents or by falling through from the
' normal path.
ExitProc:
        ' The lock is released again here so the early-exit path also leaves the parent window
        ' able to repaint.
        LockWindowUpdate(0)
        ' hostName holds the host read at the start, so every exit through here puts it back.
        GObj_DataHandler.GStr_Host = hostName
    End Sub
End Module
End Namespace
