' Walks folder trees to collect permissions, saves share lists and report-status rows to an Access
' or SQL back end, and runs the report job on a background worker. The worker's DoWork picks the
' job by mstrTabName. RunWorkerCompleted then closes the progress dialog and records a "D" or "C"
' status for the same tab. g_blnCancel is shared by all of these: a cancel request or blank-check
' sets it, and the recursion, the report dispatch and the final status all read it.
' BackEndDatabase decides, in every database method here, which connection, table name and close
' helpers are used.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ARKWECommon.Utilities
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Management


Partial Public Class BuiltinReports

#Region "Variable definition"

    Private ef As RichTextBox
    Private eg As RichTextBox
    Private dca1s As TextBox
    Private eh As TextBox

#End Region

    ''' <summary>
    ''' Visits subfolders depth-first, handling each folder before its children. With
    ''' blnEnumSubFolder False only the immediate subfolders of targetDirectory are handled. On
    ''' Error Resume Next lets one bad folder be logged without ending the walk of its siblings.
    ''' </summary>
    Public Sub TraverseDirectoryForNestedGroups(ByVal blnEnumSubFolder As Boolean, _
                                                ByVal targetDirectory As String, _
                                                ByVal StrServerName As String, _
                                                ByVal lbhidesamperm As Boolean)
        On Error Resume Next
        Dim strDirPath As String
        Dim lstDirs As String()

        ' If GetDirectories fails, for example on a missing or denied folder, On Error Resume Next
        ' leaves lstDirs as Nothing. The folder is then treated as having no subfolders.
        lstDirs = Directory.GetDirectories(targetDirectory)

        ' Any non-blank text in g_txtCancel sets g_blnCancel and returns before this folder is handled. Every
        ' caller up the recursion then leaves its loop too, because each one checks g_blnCancel before
        ' the next sibling.
        If Not g_txtCancel Is Nothing Then
            If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                g_blnCancel = True
                Exit Sub
            End If
        End If

        If Not lstDirs Is Nothing Then
            For Each strDirPath In lstDirs
                If Not String.IsNullOrEmpty(strDirPath) Then
                    ' Once g_blnCancel is set, the remaining siblings at this level are skipped.
                    If Not g_blnCancel Then
                        ' ShowStatus runs before FindSubFolderPermissionsForNestedGroups, and both run before the folder's children are
                        ' visited, so a parent is always handled before its subfolders.
                        ShowStatus(mstrCurrentFolderPath, Path.GetFileName(strDirPath), String.Empty, False)
                        FindSubFolderPermissionsForNestedGroups(StrServerName, strDirPath, lbhidesamperm, AssignedDomainName)

                        If blnEnumSubFolder Then
                            TraverseDirectoryForNestedGroups(blnEnumSubFolder, strDirPath, StrServerName, lbhidesamperm)
                        End If
                    Else
                        Exit For
                    End If
                End If

                ' An error raised by ShowStatus or by the permission lookup for this child is
                ' logged once here. Clearing it lets the next sibling start with a clean Err, so
                ' the same error is not logged again.
                If Err.Number <> 0 Then
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TraverseDirectoryForNestedGroups")
                    Err.Clear()
                End If
            Next

        End If

    End Sub

    ''
    '   Saves each share information to the datbase - Server, Share Name, Share Path, Remarks
    '   This needs to be run for each domain on which user may have rights. Once done the complete share list of multiple domains
    '   will be available.
    ''
    Public Sub SaveShareFolderForDomainsToDB(ByVal CollectedShares As ShareCollection)
        Dim objCreateConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnCreateConn As Boolean = False
        Dim blnOpenRS As Boolean = False
        Dim objNewDFSNamespace As ShareType = Nothing

        Try

            ' The Access back end writes to tblShares and the SQL back end to
            ' EnumerationtblShares. Both are opened through their own connection and recordset
            ' helpers.
            If BackEndDatabase = dBase.Access Then
                blnCreateConn = OpenConnection(objCreateConn, mstrDBServer)
                If blnCreateConn = True Then
                    ' The condition 1=2 matches no rows, so the recordset carries the table's
                    ' columns without loading existing data. AddNew can then append to it.
                    blnOpenRS = OpenRecordSet(objRS, "Select * from tblShares where 1=2", objCreateConn)
                End If
            Else
                blnCreateConn = OpenDBConnectionEx(objCreateConn, GetSQLDBName())
                If blnCreateConn = True Then
                    blnOpenRS = OpenRecordsetEx(objCreateConn, objRS, "Select * from [EnumerationtblShares] where 1=2")
                End If
            End If

            If blnCreateConn = True Then
                If blnOpenRS = True Then
                    ' Each share becomes one row, committed by its own Update. An empty Shares
                    ' collection adds nothing.
                    For Each objNewDFSNamespace In CollectedShares.Shares
                        objRS.AddNew()
                        ' Every row gets the same server value, "\\" followed by mstrServerName, e.g. mstrServerName "SRV"
                        ' gives "\\SRV".
                        objRS("Server Name") = "\\" & mstrServerName
                        objRS("Share Name") = objNewDFSNamespace.Name
                        objRS("Share Path") = objNewDFSNamespace.Path
                        objRS.Update()
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SaveShareFolderDetailsToDB")
        Finally
            ' Runs on success and on failure alike. The recordset is closed before its connection,
            ' using the helper pair that matches the back end.
            If BackEndDatabase = dBase.Access Then
                CloseRecordset(objRS)
            Else
                CloseRecordsetEx(objRS)
            End If

            If BackEndDatabase = dBase.Access Then
                CloseConnection(objCreateConn)
            Else : CloseDBConnectionEx(objCreateConn)
            End If
        End Try
    End Sub


#Region "Report status update"

    ''
    '   The function is used to update the status of the builtin reports.
    ''
    Private Sub SetBuiltinReportStatus(ByRef objADOConn As Object, _
                                       ByRef StrTableName As String, _
                                       ByRef StrDBName As Object, _
                                       ByRef StrReportStatus As String, _
                                       Optional ByRef StrResourceSrcName As Object = Nothing, _
                                       Optional StrReportDate As String = Nothing)
        Dim objDBConn As Object = Nothing
        Dim mstrReportName As String = String.Empty
        Dim strLocalResourceSrcName As String


        strLocalResourceSrcName = String.Empty
        Try
            ' Inserts one status row per call. The caller's objADOConn value is stored as Src and
            ' StrTableName as ReportName. Access opens its own Jet connection to the file named by
            ' StrDBName, while SQL opens the database named by StrDBName through
            ' OpenDBConnectionEx.
            If BackEndDatabase = dBase.Access Then

                objDBConn = CreateObject("ADODB.Connection")

                objDBConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & StrDBName)

                mstrReportName = StrTableName
                ' Single quotes in every value are doubled so the literal stays closed, for
                ' example O'Neil becomes O''Neil. adExecuteNoRecords tells ADO not to build a
                ' recordset for the insert.
                objDBConn.Execute("insert into tblstatus ([Src], [ReportName], [ReportStatus],[ReportDate]) values('" & Replace(CStr(objADOConn), "'", "''") & "','" & Replace(mstrReportName, "'", "''") & "','" & Replace(StrReportStatus, "'", "''") & "','" & Replace(StrReportDate, "'", "''") & "')", , adExecuteNoRecords)

                objDBConn.Close()
                objDBConn = Nothing
            Else

                If BackEndDatabase = dBase.SQL Then
                    If (OpenDBConnectionEx(objDBConn, CStr(StrDBName)) = True) Then

                        mstrReportName = StrTableName
                        ' The SQL table name is assembled from three parts, so if GetSQLTablesName
                        ' returned "X" the target would be [XBRtblstatus].
                        objDBConn.Execute("insert into [" & GetSQLTablesName() & "BR" & "tblstatus] ([Src], [ReportName], [ReportStatus],[ReportDate]) values('" & Replace(CStr(objADOConn), "'", "''") & "','" & Replace(mstrReportName, "'", "''") & "','" & Replace(StrReportStatus, "'", "''") & "','" & Replace(StrReportDate, "'", "''") & "')", , adExecuteNoRecords)

                        CloseDBConnectionEx(objDBConn)
                    End If
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SetBuiltinReportStatus")
        Finally
            If BackEndDatabase = dBase.Access Then
                ' In ADO, State 0 means closed. On the normal path objDBConn was already set to
                ' Nothing, so this only closes a connection left open by an exception after Open.
                If Not objDBConn Is Nothing AndAlso objDBConn.State <> 0 Then objDBConn.Close()
                objDBConn = Nothing
            ElseIf BackEndDatabase = dBase.SQL Then
                CloseDBConnectionEx(objDBConn)
            End If
        End Try
    End Sub


    ''
    '   The fucntion sets the report status of the report 16 - shares and folders
    ''
    Private Sub UpdateSharesReportStatus(ByVal objP_Folders() As Object, _
                                         ByVal objP_Files() As Object, _
                                         ByVal StrDBName As String, _
                                         ByVal StrReportStatus As String, _
                                         ByVal StrReportDate As String)

        Dim lngCounter As Integer
        Try

            ' Every non-blank entry in either array gets its own status row under mstrTabName. For
            ' example, {"SRV1", "", "SRV2"} yields two rows. An array with no elements has UBound
            ' -1, so its loop body never runs.
            If Not IsNothing(objP_Folders) Then

                For lngCounter = 0 To UBound(objP_Folders)
                    If Not Trim(objP_Folders(lngCounter)) = "" Then
                        SetBuiltinReportStatus(objP_Folders(lngCounter), mstrTabName, StrDBName, StrReportStatus, , StrReportDate)
                    End If
                Next lngCounter
            End If

            If Not IsNothing(objP_Files) Then

                For lngCounter = 0 To UBound(objP_Files)
                    If Not Trim(objP_Files(lngCounter)) = "" Then
                        SetBuiltinReportStatus(objP_Files(lngCounter), mstrTabName, StrDBName, StrReportStatus, , StrReportDate)
                    End If
                Next lngCounter
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "UpdateSharesReportStatus")
        End Try
    End Sub


    Private Sub objProcessingDlg_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim strReportStatus As String = String.Empty
        Dim strReportFinishedDate As String = String.Empty

        ' A worker that ends cancelled only closes the dialog and writes no status.
        If e.Cancelled Then
            Me.objProcessingDlg.CloseDialog()
        Else
            Me.objProcessingDlg.CloseDialog()

            ' A run that did not set g_blnCancel always records "D". A run that did set it records "C",
            ' unless mblnReportCompleted was already True.
            If g_blnCancel = False Then
                mblnReportCompleted = True
            End If

            strReportStatus = "D"

            If mblnReportCompleted = False Then
                strReportStatus = "C"
            End If

            ' The date is stored as text in the current culture. CreateFileSecBulkInsertQuery is a 12-hour clock, so tt is
            ' what tells morning from afternoon.
            strReportFinishedDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            ' Report16 and Report17 write one status row per listed server and domain name. The
            ' 211/222/212/223 reports only keep the status in ReportStatus, and every other tab
            ' records a single collection status.
            If mstrTabName = "Report16" Or mstrTabName = "Report17" Then
                UpdateSharesReportStatus(mvarServerNames, mvarDomainNames, mstrDBServer, strReportStatus, strReportFinishedDate)
            ElseIf mstrTabName = "Report211" Or mstrTabName = "Report222" Or mstrTabName = "Report212" Or mstrTabName = "Report223" Then
                ReportStatus = strReportStatus
            Else
                Dim strFSSerName As String = String.Empty
                ' For example, mstrServerName "SRV" gives strPath "\\SRV". The server-name
                ' argument is passed empty and the resource label is "Resources" only for resource
                ' reports.
                Dim strPath As String = "\\" & mstrServerName
                mFunctions.SetReportCollectionStatus(strFSSerName, strPath, mstrInternalServerName, mstrTabName, mstrDBServer, strReportStatus, IIf(IsResourceReport, "Resources", ""), SQLResName, strReportFinishedDate)
            End If

        End If

        ' Runs after both branches, so the cancel button is disabled however the worker ended.
        Me.objProcessingDlg.EnableCancelButton(False)
    End Sub

    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Stores the running worker in ProcessingDialog.mBackGroundWorker and turns on progress
        ' reporting and cancellation on it.
        ProcessingDialog.mBackGroundWorker = DirectCast(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        ' If a cancel is already pending when the work starts, only g_blnCancel is set and no
        ' report job runs, so RunWorkerCompleted will record "C".
        If ProcessingDialog.mBackGroundWorker.CancellationPending = True Then
            g_blnCancel = True
        Else
            Select Case mstrTabName
                Case "Folders"
                    ' CShort throws OverflowException if mlngEnumFolderDepth is outside -32768 to 32767.
                    GetFolderDetails(mstrServerName, mstrTabName, ShareFolderPath, EnumerateSubFolder, CShort(mlngEnumFolderDepth), HideIdenticalPermissions, mstrDBServer, MainTable, FolderSecurityTable)
                Case "Files"
                    GetFileDetails(mstrServerName, mstrTabName, ShareFolderPath, EnumerateSubFolder, CShort(mlngEnumFolderDepth), HideIdenticalPermissions, mstrDBServer, MainTable, FolderSecurityTable)
                Case "Report16"
                    If Not IsNothing(mvarServerNames) Then ProcessShareInfoInputs(mvarServerNames, mvarUserNames, mvarPasswords, False, False, mstrDBServer, mstrTabName)
                    ' The files part runs only if the folders part did not set g_blnCancel. And
                    ' evaluates both sides, which is harmless here.
                    If Not IsNothing(mvarDomainNames) And g_blnCancel = False Then ProcessShareInfoInputs(mvarDomainNames, mvarDomUserNames, mvarDomPasswords, False, True, mstrDBServer, mstrTabName)
                Case "Report17"
                    ' Report17 differs from Report16 only in passing True as the fourth argument
                    ' to both ProcessShareInfoInputs calls.
                    If Not IsNothing(mvarServerNames) Then ProcessShareInfoInputs(mvarServerNames, mvarUserNames, mvarPasswords, True, False, mstrDBServer, mstrTabName)
                    If Not IsNothing(mvarDomainNames) And g_blnCancel = False Then ProcessShareInfoInputs(mvarDomainNames, mvarDomUserNames, mvarDomPasswords, True, True, mstrDBServer, mstrTabName)
                Case "Report211", "Report222"
                    GetSharesPermissionsForFolders(g_varShareFoldersList, g_varEnumShareFoldersLevel, g_varSubFolderLevelList, g_strMainTable, g_strFolderSecurityTable, g_blnHideIdenticalPermissions, g_varDomainList)
                Case "Report212", "Report223"
                    GetSharePermisisonsForFiles(g_varShareFoldersList, g_varEnumShareFoldersLevel, g_varSubFolderLevelList, g_strMainTable, g_strFolderSecurityTable, g_blnHideIdenticalPermissions, g_varDomainList)
                ' Report301, like any tab name not listed, runs no job here.
                Case "Report301"
            End Select
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Field order and the LPWStr and U4 marshalling follow the native DOMAIN_CONTROLLER_INFO
    ''' layout that DsGetDcName returns. Reordering or retyping a field would shift every field
    ''' after it.
    ''' </summary>
    Private Structure DOMAIN_CONTROLLER_INFO
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerAddress As String
        <MarshalAs(UnmanagedType.U4)> Public DomainControllerAddressType As DcAddressType
        Public DomainGuid As Guid
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DnsForestName As String
        <MarshalAs(UnmanagedType.U4)> Public Flags As DsGetDcNameFlags
        <MarshalAs(UnmanagedType.LPWStr)> Public DcSiteName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public ClientSiteName As String
    End Structure

    ''' <summary>
    ''' &amp;H80000000 is read by VB as the Integer -2147483648, so GENERIC_READ is negative. Test
    ''' these bits with And rather than by comparing signs or sizes.
    ''' </summary>
    Public Enum GenericRights As Integer
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
    End Enum

    ''' <summary>
    ''' A single Unicode string field matches the one-pointer member record returned at level 3 by
    ''' the Net local-group member APIs.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure LOCALGROUP_MEMBERS_INFO_3
        Public strname As String
    End Structure

    ''' <summary>
    ''' Likewise one Unicode string, matching the level-0 record that lists the local groups a user
    ''' belongs to.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure LOCALGROUP_USERS_INFO_0
        Public GroupName As String
    End Structure

    ''' <summary>
    ''' Decimal forms of the file-specific masks: 1179808 is &amp;H1200A0, 1179785 is &amp;H120089,
    ''' 1179926 is &amp;H120116 and 2032127 is &amp;H1F01FF. An access mask read from a file's ACL
    ''' can be matched against these rather than against GenericRights.
    ''' </summary>
    Public Enum MappedGenericRights As Integer
        FILE_GENERIC_EXECUTE = 1179808
        FILE_GENERIC_READ = 1179785
        FILE_GENERIC_WRITE = 1179926
        FILE_GENERIC_ALL = 2032127
    End Enum

    ''' <summary>
    ''' Numbered from 1 to match the SID_NAME_USE values returned by the Win32 account lookup calls,
    ''' so the values must not be renumbered.
    ''' </summary>
    Public Enum SID_USE As Integer
        SidTypeUser = 1
        SidTypeGroup = 2
        SidTypeDomain = 3
        SidTypeAlias = 4
        SidTypeWellKnownGroup = 5
        SidTypeDeletedAccount = 6
        SidTypeInvalid = 7
        SidTypeUnknown = 8
        SidTypeComputer = 9
    End Enum

    ''' <summary>
    ''' Declared as UInteger and marshalled as U4 in DOMAIN_CONTROLLER_INFO, so it stays 4 bytes
    ''' wide.
    ''' </summary>
    Private Enum DcAddressType As UInteger
        DS_INET_ADDRESS = 1
        DS_NETBIOS_ADDRESS = 2
    End Enum

    ''' <summary>
    ''' Each value is a single bit, so several flags combine with Or into one DsGetDcName request.
    ''' </summary>
    Private Enum DsGetDcNameFlags As Integer
        DS_FLAGS_NONE = 0
        DS_FORCE_REDISCOVERY = 1
        DS_DIRECTORY_SERVICE_REQUIRED = 16
        DS_DIRECTORY_SERVICE_PREFERRED = 32
        DS_GC_SERVER_REQUIRED = 64
        DS_PDC_REQUIRED = 128
        DS_BACKGROUND_ONLY = 256
        DS_IP_REQUIRED = 512
        DS_KDC_REQUIRED = 1024
        DS_TIMESERV_REQUIRED = 2048
        DS_WRITABLE_REQUIRED = 4096
        DS_GOOD_TIMESERV_PREFERRED = 8192
        DS_AVOID_SELF = 16384
        DS_ONLY_LDAP_NEEDED = 32768
        DS_IS_FLAT_NAME = 65536
        DS_IS_DNS_NAME = 131072
        DS_RETURN_DNS_NAME = 1073741824
        ''' <summary>
        ''' Like GENERIC_READ, this hex literal becomes a negative Integer.
        ''' </summary>
        DS_RETURN_FLAT_NAME = &H80000000
    End Enum

End Class
