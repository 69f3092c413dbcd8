' Validates Domain\Account names for permission reports against a fixed list of well-known
' principal names and a set of forbidden characters. It also prepares a mailer header for a
' report, merges a scan profile's computers across its domains into one list, and reads a report's
' host input option and profile from an ADODB table. Other routines delete temporary .ark
' databases from the application folder and manage saved account profiles through
' NorbeVo.UserProfile and a combo box. The routines share module and global state such as
' GObj_DataHandler, gVssEvalType and My.Settings.ReuseEnumeration. CreateAccountProfile reloads
' the combo through LoadSavedAccountProfiles before selecting the new name, and EditAccountProfile
' edits only after IsSavedAccountProfileExists finds the profile in the database.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility

Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    'Globals.bas

    'Purpose: To Export the Report Viewer Data to Excel 
    '                   and Send the Report Vide Email
    'Parameters: 1) ObjFrm - To Find the Correct Report View
    '                       (For Membership, it will be Memebership Report View)
    '            2) lstView - To Get the Column Header and Display it in Email
    'Returns: None
    'Comment: 1) Same Code One more copy Present frmDSreportView.cmdSendReport_Click()
    'Reason: Force email report in group members screen for allowing email report from ancestor screen through tweaking registry 
    Public Function EmailReportViewerDataEXForPermissionData(ByVal ObjFrm As Object, _
ByVal DtResultTable As DataTable, Optional ByVal FieldDisplayName As String = "", _
Optional ByVal strDomainName As String = "Nothing", Optional ByVal strHostName As String = "Nothing", _
Optional ByVal isregistryreport As Boolean = False, Optional ByVal IsPermissionReport As Boolean = False, _
Optional ByVal ReportGeneratedDate As String = Nothing) As Boolean
        Dim IsTestDomain As Boolean
        Dim strZipFile As String = String.Empty
        Dim lngReportID As Long
        Dim blnGetFile As Boolean
        Dim rsAttachment As DataSet = Nothing
        Dim vFileData As Object = Nothing ' specifies the information in an Attachment field
        Dim var As New Object
        Dim objMail As Pelvera.DirectoryServices.Mailer
        Dim strReportName As String = ""
        Dim lngCtr As Integer = 0
        Dim oExcel As Object
        Dim oBook As Object
        Dim oSheet As Object
        Dim ObjRange As Object
        Dim intRows As Integer
        Dim r As Integer
        Dim strcolumn As String
        Dim varHeader() As String = Nothing
        Dim i As Integer
        Dim FilePath As String = String.Empty
        Dim strAttachmentName As String = String.Empty
        Dim fInfo As System.IO.FileInfo
        Dim blnSendMailSuccess As Boolean = False
        Dim intFailedFthrBULang As Int16 = 0

        Try

            ' The evaluation flag computed here is passed to the Mailer constructor as its
            ' test-domain argument.
            If gVssEvalType = VSSEvalType.VssEvalTypeEval Then
                IsTestDomain = True
            Else
                IsTestDomain = False
            End If
            strReportName = ObjFrm.ReportHeaderName

            Cursor.Current = Windows.Forms.Cursors.WaitCursor

            ' Redraw of the calling form is suspended while the mailer is prepared; the Finally
            ' block passes 0 to LockWindowUpdate, so the form is unlocked on both the success and
            ' the error path.
            LockWindowUpdate(ObjFrm.Handle.ToInt32)

            ' Only registry reports are shortened, and a name of 50 or more characters keeps its
            ' first 48; a 60-character name becomes 48 characters and a log entry is written.
            If isregistryreport Then
                If (strReportName.Length >= 50) Then
                    WriteToLog(0, "Report name is longer than 50 characters and has been truncated", "ARKWE-Main-mGlob", "cmdSend_Click")
                    strReportName = strReportName.Substring(0, 48)
                End If
            End If

            'Handle the Invalid input in report Name  
            If strReportName.Contains("/") Or strReportName.Contains("\") Or strReportName.Contains("|") Or _
   strReportName.Contains("<") Or strReportName.Contains(">") Or strReportName.Contains("*") Or strReportName.Contains("?") Or _
   strReportName.Contains(":") Or strReportName.Contains("""") Then
                ' The replaced set is the set of characters Windows forbids in file names; for
                ' example "Disk/Usage: C?" becomes "Disk_Usage_ C_".
                strReportName = strReportName.Replace("/", "_")
                strReportName = strReportName.Replace("\", "_")
                strReportName = strReportName.Replace("|", "_")
                ' Each "<" and each ">" is replaced on its own.
                strReportName = strReportName.Replace("<", "_")
                strReportName = strReportName.Replace(">", "_")
                strReportName = strReportName.Replace("*", "_")
                strReportName = strReportName.Replace("?", "_")
                strReportName = strReportName.Replace(":", "_")
                strReportName = strReportName.Replace("""", "_")
            End If


            ' Both values start empty, are passed to GetPreviousSettings, and are then handed to
            ' the Mailer constructor as its last two arguments.
            Dim tsEmail As String = String.Empty
            Dim tsKey As String = String.Empty
            Call GetPreviousSettings(tsEmail, tsKey)
            'Create mailer object
            objMail = New Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", _
             "9.0", strReportName, mGlob.CurrentPath("", True), mGlob.CurrentPath("ARKWEErrorLog.Log", True), _
            IsTestDomain, 10, tsEmail, tsKey)

            blnSendMailSuccess = True

            If blnSendMailSuccess Then
                'Validate report name
                strReportName = strReportName.Replace(":", "-")
                strReportName = strReportName.Replace("/", "-")
                strReportName = strReportName.Replace("=", "-")
                objMail.AddReportHeader("Report Name", strReportName)

                'If the report generation date is passed then Add report generation date in report header
                If Not String.IsNullOrEmpty(ReportGeneratedDate) Then
                    objMail.AddReportHeader("Generated on", ReportGeneratedDate)
                End If

                ' The optional parameters default to the literal text "Nothing", so this outer
                ' test passes even when the caller omits both. The inner test then requires at
                ' least one value to differ from that text. With the domain left at its default
                ' and the host set to "SRV1", the header becomes Server "SRV1". If both are left
                ' at their defaults, no domain or server header is added.
                If Not String.IsNullOrEmpty(strDomainName) Or Not String.IsNullOrEmpty(strHostName) Then
                    If Not strDomainName = "Nothing" Or Not strHostName = "Nothing" Then
                        ' A null, empty or defaulted domain puts the host under a Server header instead,
                        ' because VB string equality treats Nothing as "".
                        If Not strDomainName = "" AndAlso Not strDomainName = "Nothing" Then
                            objMail.AddReportHeader("Domain ", strDomainName)
                        Else
                            objMail.AddReportHeader("Server ", strHostName)
                        End If
                    End If
                End If
            End If

            ' The SMTP server and sender address are stored only when the mailer exposes a
            ' non-empty sender address.
            If Not String.IsNullOrEmpty(objMail.FromAddress) Then
                Call StoreConfigSettings(objMail.SMTPServerName, objMail.FromAddress)
            End If

        Catch
            ' Any error raised in the Try block is logged under this routine's name, and the
            ' function returns False.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "EmailReportViewerDataExForPermissionData")
            EmailReportViewerDataEXForPermissionData = False
        Finally
            LockWindowUpdate(0)
            ' The mailer and recordset references are cleared on every exit path, including after
            ' an error.
            objMail = Nothing

            'Release the memory for record sets
            rsAttachment = Nothing
        End Try
    End Function


#Region "Enumerator"
    ''' <summary>
    ''' Clears the list passed in, asks for the scan profile's domains, then fetches each domain's
    ''' hosts and appends the ones not already present. The result keeps the first-seen order, and a
    ''' host listed under two domains appears once. List.Contains compares with exact case, so "PC1"
    ''' and "pc1" are both kept. If an error occurs, the list keeps whatever was added before it,
    ''' and the error is logged.
    ''' </summary>
    Public Sub GetComputerListView(ByVal profilename As String, ByRef computerlist As List(Of String))
        Dim domainnamelist As New Object
        Dim hostnamelist As New Object
        Try
            computerlist.Clear()
            If GetDomainListForScanProfile(profilename, domainnamelist, hostnamelist) Then
                If Not domainnamelist Is Nothing Then
                    Dim tempdomainname As Object
                    ' The domain list is an Object filled by the helper, and it is enumerated
                    ' late-bound, which Option Strict Off allows.
                    For Each tempdomainname In domainnamelist
                        Dim hostnames As New List(Of String)
                        Dim GroupName As New Object
                        ' The group name returned alongside the hosts is not used here.
                        GetComputerListForScanProfile(profilename, CType(tempdomainname, String), hostnames, GroupName)
                        For Each tempcompname As String In hostnames
                            If Not computerlist.Contains(tempcompname) Then
                                computerlist.Add(tempcompname)
                            End If
                        Next
                        hostnames = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetComputerListView")
        End Try
    End Sub

#End Region

#Region "Permissions Report"
    '************************************************************************************
    '* FUNCTION:   GetReportHostInputOption_UserScanProfile()
    '* DESCRIPTION: Retrieves the Host Input Option for the specified Report Name, DB Name and
    '               table name.
    '* PARAMETERS: strReportName   - Report Name 
    '              strTaskName As String -  Host input option name 
    '*              strReportDBName   - Report DB name
    '*              strTableName      - Table Name 
    '* RETURNS:    the scan profile option set for a specific report
    '* PROCESSING: true if successful
    '*************************************************************************************
    '* Y-O-Y CHANGES
    '* Create New function:30/04/2009; Reason: For Host Input Option based On Scan Profile;
    Public Function GetReportHostInputOption_UserScanProfile(strReportName As String, strTaskName As String, _
                                blnFromSchedule As Boolean, ByRef strProfileName As String, _
                                ByRef ProfileType As AppConstants.ScanProfileType2) As Int16
        ' Errors jump to L1, which logs and then resumes at L0, so the value assignment and
        ' connection cleanup at L0 run on both success and failure.
        On Error GoTo L1
        Dim recordSet As Object = Nothing
        Dim objCon As Object = Nothing
        Dim intOutput As Int16 = 0
        Dim strSQL As String
        Dim strGroupName As String
        Dim strReportDBName, strTableName As String

        ' The ByRef outputs are reset first, so when no row matches the caller gets Nothing,
        ' spTypeUnknown and a return value of 0.
        strProfileName = Nothing
        ProfileType = AppConstants.ScanProfileType2.spTypeUnknown

        ' A scheduled run reads the settings from the TempScheduleInfo database; an interactive
        ' run reads them from the Schedule database.
        If blnFromSchedule Then
            strReportDBName = MainModule.GObj_DataHandler.DbName("TempScheduleInfo")
        Else
            strReportDBName = MainModule.GObj_DataHandler.DbName("Schedule")
        End If


        strTableName = "[tblReportHostInputSettings]"
        ' Rows are filtered to the report name and StepNumber 2; the task name is added as a
        ' further filter only when it is not empty. Each value passes through Quotes before it is
        ' concatenated into the SQL text.
        strGroupName = " WHERE [Report Name] = " & Quotes(strReportName) & " and [StepNumber]=2"

        If ISEmpty(strTaskName) = False Then
            strGroupName = strGroupName & " And [TaskName] = " & Quotes(strTaskName)
        End If

        objCon = CreateObject("ADODB.Connection")
        If (OpenConnection(objCon, strReportDBName)) Then
            recordSet = CreateObject("ADODB.Recordset")
            strSQL = "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strTableName & strGroupName
            ' The recordset is opened forward-only and read-only with a client cursor; only the
            ' first matching row is read, even if several rows match.
            If (OpenRecordSet(recordSet, strSQL, objCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)) Then
                'FIX-10156_Disk_Space_report_incorrectly_displaying_Volumes

                If Not recordSet.EOF Then

                    ' If Profile Name holds a database null, CStr raises an error after intOutput
                    ' has already been set. Control then goes through L1 to L0, so the host option
                    ' is still returned while the profile outputs keep their reset values.
                    intOutput = CShort(recordSet("Host Input Option").Value)
                    strProfileName = CStr(recordSet("Profile Name").Value)
                    ProfileType = CInt(recordSet("Profile Type").Value)

                End If

                CloseRecordset(recordSet, True)
            End If
            CloseConnection(objCon)
        End If

' This is the common exit: the function's result is assigned here, and the recordset and
' connection helpers are called again on every path.
L0:
        GetReportHostInputOption_UserScanProfile = intOutput
        CloseRecordset(recordSet, True)
        CloseConnection(objCon)
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetReportHostInputOption_UserScanProfile")
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True for a bare well-known principal name, or for a name with exactly one backslash
    ''' and non-empty domain and account parts. The account part must not be ".", the name must
    ''' contain none of the forbidden characters, and the domain must differ from the account. Any
    ''' error returns False.
    ''' </summary>
    Public Function IsValidAccountNameForPermissionReport(ByVal strAccountName As String) As Boolean
        'Function purpose : Check whether the string has valid Domain\Accountname format
        Dim strAccount As String
        Dim strDomain As String
        Dim iPos As Short
        Try
            IsValidAccountNameForPermissionReport = False
            Dim strTemp As String = Trim(strAccountName)

            ' The well-known check uses the untrimmed input, so " Everyone" fails here; it then
            ' fails the backslash test below and is rejected.
            If IsWellKnownSID(strAccountName) Then
                IsValidAccountNameForPermissionReport = True
                Exit Function
            End If

            ' A missing backslash, a leading backslash or a trailing backslash is rejected; for
            ' example "bob", "\bob" and "corp\" all return False. A Nothing argument becomes ""
            ' through Trim and is rejected the same way.
            iPos = CShort(strTemp.IndexOf("\"))
            If String.IsNullOrEmpty(strTemp) OrElse iPos <= 0 OrElse iPos = (strTemp.Length - 1) Then
                Exit Function
            End If
            'handle the invalid control character
            strDomain = strTemp.Substring(0, iPos)
            strAccount = strTemp.Substring(iPos + 1)
            ' A space on either side of the separator is rejected; for example "corp \bob" and
            ' "corp\ bob" both return False.
            If strDomain.EndsWith(Space(1)) OrElse strAccount.StartsWith(Space(1)) Then
                Exit Function
            End If
            ' The name is rebuilt from the trimmed parts. The checks that follow still see any
            ' further backslash in the account part, so "a\b\c" fails the single-backslash test.
            strAccount = Trim(strDomain) & "\" & Trim(strAccount)
            If strAccount.IndexOf("\") = strAccount.LastIndexOf("\") Then
                If strAccount.Substring(strAccount.IndexOf("\") + 1) <> "." Then
                    If HasInvalidAccountNameChars(strAccount) = False Then
                        ' Mid, InStr and InStrRev take the text before the first backslash and
                        ' after the last one; with exactly one backslash these are the domain and
                        ' the account. The comparison is case-sensitive, so "corp\corp" is
                        ' rejected while "corp\CORP" passes.
                        If (Mid(strAccount, 1, InStr(1, strAccount, "\") - 1) <> Mid(strAccount, InStrRev(strAccount, "\") + 1)) = True Then
                            IsValidAccountNameForPermissionReport = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "IsValidAccountName")
            IsValidAccountNameForPermissionReport = False
        Finally

        End Try
    End Function


    Public Function IsWellKnownSID(ByVal InputName As String) As Boolean

        ' This function checks if the inputed string is well known SID or not and
        'returns a Boolean.
        IsWellKnownSID = False
        Try

            ' Each check is an exact, case-insensitive, whole-string match against a fixed
            ' principal name, with no trimming and no domain prefix. For example, "everyone"
            ' matches, but "NT AUTHORITY\SYSTEM" does not. A Nothing input matches nothing and
            ' returns False.
            If String.Equals(InputName, "Everyone", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Null Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Nobody", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "World Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Local Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Local", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Console Logon", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Creator Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Creator Owner", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Creator Group", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Creator Owner Server", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Creator Group Server", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Owner Rights", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Non-unique Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "NT Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Dialup", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Network", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Batch", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Interactive", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Logon Session", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Service", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Anonymous", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Proxy", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Principal Self", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Authenticated Users", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Restricted Code", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Terminal Server Users", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Remote Interactive Logon", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "This Organization", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Local System", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "NT Authority", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

            If String.Equals(InputName, "Service", StringComparison.InvariantCultureIgnoreCase) Then
                IsWellKnownSID = True
                Exit Function
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "IsWellKnownSID")
        End Try
    End Function

    'Creation Date        :   25-Sep-2006
    'Date of Modification :   25-Sep-2006
    'Purpose              :   Checks whether the passed in string is valid name with respect
    '                         to the invalid char set used by Microsoft. Also checks against
    '                         deviations from this standard charset.
    'Returns              :   True or False
    Public Function HasInvalidAccountNameChars( _
                    ByVal strAccountName As String) As Boolean

        ' Returns True when the name contains any of the listed characters. The backslash is not
        ' in the set, so a Domain\Account string can pass, while a name containing "@", such as
        ' "bob@corp", is rejected. A Nothing argument raises an error that is logged, and the
        ' function returns the False assigned before the check.
        Try
            'initialize return value
            HasInvalidAccountNameChars = False

            'make the check
            If (strAccountName.IndexOfAny(New Char() {"/", Chr(34), "[", "]", ":", "|", "<", ">", "+", "=", ";", ",", "?", "*", "@"}) = -1) Then
                'no match, so strAccountName is free of invalid chars
                HasInvalidAccountNameChars = False
            Else
                'invalid chars were found
                HasInvalidAccountNameChars = True
            End If

            Exit Function

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "HasInvalidAccountNameChars")
        End Try
    End Function

    'Purpose : Delete all their DBs in app path and remove the active enumeration db info from OS global variables
    '          if reuse enumeration info is disabled. If enabled then avoid the active enumeration databaases deletion
    'Return : N/A
    Public Sub DeleteAllTempDBsInAppPath(ByVal strAppPath As String)
        Dim blnNewDataHandler As Boolean
        Dim arrTempEnum As String()
        Dim strTempEnumDBPath As String
        Dim strEnumpath As String
        Try
            ' The .ark file list is taken once at the start; files created after this point are
            ' not considered.
            arrTempEnum = Directory.GetFiles(strAppPath, "*.ark")

            ' When enumeration reuse is on, every .ark file is deleted except the one whose file
            ' name matches the Enumerator database name, compared without regard to case. If no
            ' global data handler exists, a temporary one is created for the lookup and then
            ' cleared, so the global is left at Nothing again.
            If My.Settings.ReuseEnumeration = True Then
                'Remove the temp enumeration database if it exists[because its handled in the end]
                strTempEnumDBPath = ""
                If GObj_DataHandler Is Nothing Then
                    GObj_DataHandler = New WelraTor.DataHandler
                    GObj_DataHandler.GStr_Path = strAppPath
                    blnNewDataHandler = True
                End If
                strEnumpath = GObj_DataHandler.DbName("Enumerator")
                For Each strTempEnumDBPath In arrTempEnum
                    If String.Compare(Path.GetFileName(strEnumpath), Path.GetFileName(strTempEnumDBPath), True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                        ' An error on any file stops the loop, and the remaining files are left in
                        ' place.
                        Kill(strTempEnumDBPath)
                    End If
                Next
                If blnNewDataHandler Then
                    GObj_DataHandler = Nothing
                End If

            Else
                Dim strDummy As String = ""
                ' When reuse is off, deletion uses a wildcard in the folder returned by
                ' CurrentPath rather than strAppPath, and the Enumerator database is deleted along
                ' with the rest.
                Kill(CurrentPath(strDummy, False) & "\*.ark")
            End If

        Catch Excp As Exception
            WriteToLog(Err.Number, Excp.Message, "ARKWE-Main-mGlob", "DeleteAllTempDBsInAppPath")
        End Try
    End Sub

    Public Sub ShowAccountProfileMgr()
        Try


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowAccountProfileMgr")
        End Try
    End Sub

#End Region

#Region "UserScanProfile"
    ''' <summary>
    ''' Clears the list, points the profile helper at the application folder and the error log, and
    ''' lets it fill the list. The function returns True only when at least one profile name was
    ''' loaded. On error, the list may be partly filled and the function returns its default False.
    ''' </summary>
    Public Function GetSavedAccountProfiles(ByRef lstAccountProfiles As List(Of String)) As Boolean
        Dim blnIsDataRetrieved As Boolean = False
        Dim userprofileclass As New NorbeVo.UserProfile
        Try

            lstAccountProfiles.Clear()
            userprofileclass.AppPath = CurrentPath("", False)
            userprofileclass.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
            userprofileclass.GetSavedUserProfile(lstAccountProfiles)


            If lstAccountProfiles.Count > 0 Then
                GetSavedAccountProfiles = True
            Else
                GetSavedAccountProfiles = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSavedAccountProfiles")
        End Try
    End Function

    ''' <summary>
    ''' When profiles exist, the combo gets a "--Select a Profile--" item with value -1 followed by
    ''' the names as plain strings. Otherwise it gets only the EMPTY_PROFILE item. The Finally block
    ''' selects index 0, so the placeholder is shown after every reload, including one that ends in
    ''' an error.
    ''' </summary>
    Public Sub LoadSavedAccountProfiles(ByRef objComboBox As ComboBox)

        'Purpose    : Load the saved account profile names to the combobox 
        'Return     : N/A
        'AOR        : N/A
        'Arguments  : objComboBox --> Account profile combox in the scan profile and enumerator screen's 
        Dim lstAccountProfiles As List(Of String) = New List(Of String)

        Dim j As Integer = 0

        Dim lngCtr As Long = 0

        Cursor.Current = Windows.Forms.Cursors.WaitCursor
        Try
            objComboBox.Items.Clear()

            If GetSavedAccountProfiles(lstAccountProfiles) Then
                objComboBox.Items.Add(New VB6.ListBoxItem("--Select a Profile--", -1))
                If (lstAccountProfiles.Count > 0) Then
                    For Each strAccountProfile As String In lstAccountProfiles
                        objComboBox.Items.Add(strAccountProfile)
                    Next
                End If
            Else
                objComboBox.Items.Add(New VB6.ListBoxItem(EMPTY_PROFILE, -1))
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadSavedAccountProfiles")
        Finally
            If objComboBox.Items.Count > 0 Then
                objComboBox.SelectedIndex = 0
            End If
            Cursor.Current = Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' After the helper creates a profile, its name is read back from strSavedAccountProfileName.
    ''' The combo is reloaded, which resets the selection to the placeholder, and the name is then
    ''' looked up with FindStringExact, which ignores case. If the name stays empty or is not found,
    ''' the placeholder remains selected.
    ''' </summary>
    Public Sub CreateAccountProfile(ByVal objCombo As ComboBox)

        'Purpose    :   Create an account profile also load account profile in combo box 
        'Return     :   N/A
        'AOR        :   N/A
        'Arguments  :   objCombo --> Account profile combo box in scan profile screen
        Dim blnSuccess As Boolean = False
        Dim objUserProfile As NorbeVo.UserProfile
        Dim strSavedAccountProfileName As String = String.Empty
        Dim lngPos As Long

        Try

            objUserProfile = New NorbeVo.UserProfile

            objUserProfile.AppPath = CurrentPath("", False)
            objUserProfile.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
            objUserProfile.CreateNewAccountProfile(strSavedAccountProfileName)

            objUserProfile = Nothing

            LoadSavedAccountProfiles(objCombo)
            'If a new account profile was created then select it in the combo
            If objCombo.Items.Count > 0 Then
                If Not String.IsNullOrEmpty(strSavedAccountProfileName) Then
                    lngPos = objCombo.FindStringExact(strSavedAccountProfileName)
                    If lngPos >= 0 Then
                        objCombo.SelectedIndex = CInt(lngPos)
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CreateAccountProfile")
        End Try
    End Sub

    ''' <summary>
    ''' No return type is declared, so under Option Strict Off the function returns Object holding a
    ''' Boolean. The edit is attempted only when the profile row is found in the database;
    ''' otherwise, and on any error, the result is False.
    ''' </summary>
    Public Function EditAccountProfile(ByVal StrProfileName As String)

        'Purpose    :   Edit the selected profile name  
        'Return     :   True if the profile was edited
        'AOR        :   N/A
        'Arguments  :   StrProfileName --> Account profile name to edit

        Dim objUserProfile As NorbeVo.UserProfile
        Dim blnSuccess As Boolean = False

        Try

            objUserProfile = New NorbeVo.UserProfile
            objUserProfile.AppPath = CurrentPath("", False)
            objUserProfile.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
            If IsSavedAccountProfileExists(StrProfileName) = True Then
                If objUserProfile.EditExistingProfile(StrProfileName) Then
                    blnSuccess = True
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "EditAccountProfile")
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' The database path comes from the backend type: an MDB backend uses the profile database
    ''' file, and a SQL backend uses the SQL database name. Any other backend leaves the path empty.
    ''' The table name is prefixed with GetSQLTablesName inside brackets, and GetRecordCount's
    ''' result serves directly as the existence test. Errors are logged and return False.
    ''' </summary>
    Private Function IsSavedAccountProfileExists(ByVal strSavedAccountProfileName As String) As Boolean
        Dim blnExists As Boolean = False
        Dim strWhereClause As String = String.Empty
        Dim strDBPath As String = String.Empty

        Try


            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                strDBPath = CurrentPath(ENTERPRISE_USER_PROFILE_DATABASE, True)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                strDBPath = ADConnectionManager.GetSQLDBName
            End If


            strWhereClause = "[Profile Name]=" & Quotes(strSavedAccountProfileName)
            If GetRecordCount("[" & ADConnectionManager.GetSQLTablesName & "SCPRUSERtblUserSavedProfiles]", strDBPath, strWhereClause) Then
                blnExists = True
            Else
                blnExists = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "IsSavedAccountProfileExists")
        End Try
        Return blnExists
    End Function

#End Region


End Module
End Namespace
