' Shared helpers for the report collectors. They record per-report errors and run status in the
' report database, append errors to a local text log, pick out directory-service failures, and
' declare Win32 entry points and flag constants. Each database routine takes its path from
' ADConnectionManager.BackEndDatabase: 0 uses OpenConnection and CloseConnection on an unprefixed
' table, and other values use the Ex connection helpers with a prefixed table name. The database
' routines trap errors with On Error, pass them to WriteToLog and resume at a cleanup label that
' closes whatever connection or recordset is still set.
Imports ARKWECommon.mGlob
Imports System.Runtime.InteropServices
Imports ARKWECommon
Imports IxtaVik.clsSecurityReport
Imports IxtaVik.clsActiveDirectoryReports
Imports IxtaVik.clsUserReports
Imports IxtaVik.clsComputerReports
Imports IxtaVik.clsAdvancedDirectoryReports
Imports IxtaVik.clsGroupPolicyReports
Imports IxtaVik.clsAzureADReports
Imports IxtaVik.clsAzureADGraph
Imports IxtaVik.clsOffice365Reports
Imports System.ServiceProcess
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Reflection
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Management

Partial Module mFunctions

#Region "Local Const"
    ''' <summary>
    ''' Module label that every error handler in this module passes to WriteToLog.
    ''' </summary>
    Private Const CLASSNAME As String = "DataCom-mFunctions"
    ''' <summary>
    ''' The NI variants hold the same text as Allow and Deny, so comparing a value against these
    ''' strings cannot tell the plain and NI kinds apart.
    ''' </summary>
    Public Const POWER_SEARCH_ALLOW As String = "Allow"
    Public Const POWER_SEARCH_DENY As String = "Deny"
    Public Const POWER_SEARCH_ALLOWNI As String = "Allow"
    Public Const POWER_SEARCH_DENYNI As String = "Deny"
    Public Const WMI_SERVICE As String = "Winmgmt"
    Private fullNameDoubleQuote As Boolean
    Private fullNameQuoteValue As String
#End Region

#Region "Enumeration Constatnts"
    ''' <summary>
    ''' Server-type bit flags for the servertype argument of NetServerEnum; they can be combined
    ''' with Or. SV_TYPE_DOMAIN_ENUM is the high bit, so as an Int32 it is negative.
    ''' </summary>
    Public Const SV_TYPE_SERVER As Int32 = &H2
    Public Const SV_TYPE_DOMAIN_ENUM As Int32 = &H80000000
    Public Const SV_TYPE_DOMAIN_CTRL As Int32 = &H8
    Public Const SV_TYPE_DOMAIN_BAKCTRL As Int32 = &H10
    ''' <summary>
    ''' Each OS flag is a distinct power of two so one filter can hold several. For example,
    ''' OS_TYPE_WINDOWS_7 Or OS_TYPE_WINDOWS_2008_SERVER_R2 gives &amp;H300. OS_TYPE_ALL is zero,
    ''' meaning no bit is set.
    ''' </summary>
    Public Const OS_TYPE_ALL As Int32 = &H0
    Public Const OS_TYPE_WINDOWS_NT_SERVER As Int32 = &H1
    Public Const OS_TYPE_WINDOWS_NT_WORKSTATION As Int32 = &H2
    Public Const OS_TYPE_WINDOWS_2000_SERVER As Int32 = &H4
    Public Const OS_TYPE_WINDOWS_2000_PROFESSIONAL As Int32 = &H8
    Public Const OS_TYPE_WINDOWS_XP_PROFESSIONAL As Int32 = &H10
    Public Const OS_TYPE_WINDOWS_2003_SERVER As Int32 = &H20
    Public Const OS_TYPE_WINDOWS_VISTA As Int32 = &H40
    Public Const OS_TYPE_WINDOWS_2008_SERVER As Int32 = &H80
    Public Const OS_TYPE_WINDOWS_7 As Int32 = &H100
    Public Const OS_TYPE_WINDOWS_2008_SERVER_R2 As Int32 = &H200
    Public Const OS_TYPE_WINDOWS_8 As Int32 = &H400
    Public Const OS_TYPE_WINDOWS_SERVER_2012 As Int32 = &H800
#End Region

#Region "API Declarations"

    Public strUserNameCollectedDomains As String


    ''' <summary>
    ''' LockWindowUpdate stops drawing in the given window until it is called again with 0.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    ''' <summary>
    ''' NetServerEnum allocates the result buffer itself and returns its address in resultbuf, which
    ''' Win32 requires to be released with NetApiBufferFree. readentries reports how many entries
    ''' came back and totalentries how many exist. domainname is marshalled as VBByRefStr, so the
    ''' String goes in as a writable buffer.
    ''' </summary>
    Public Declare Auto Function NetServerEnum Lib "Netapi32" (<MarshalAs(UnmanagedType.LPTStr)> ByVal servername As String, ByVal level As Integer, ByRef resultbuf As IntPtr, ByVal maxlen As Integer, ByRef readentries As Integer, ByRef totalentries As Integer, ByVal servertype As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef domainname As String, ByVal resukltptr As IntPtr) As Integer
    ''' <summary>
    ''' NetServerGetInfo also returns an API-allocated buffer through resultbuf, and its layout
    ''' depends on level.
    ''' </summary>
    Public Declare Function NetServerGetInfo Lib "Netapi32" (<MarshalAs(UnmanagedType.LPTStr)> ByVal servername As String, ByVal level As Integer, ByRef resultbuf As IntPtr) As Integer

#Region "Declarations for getting ADSI object SID"
    ''' <summary>
    ''' This binds the Unicode entry point, so account and domain names keep every character.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, ByRef cbAccount As Int32, ByVal domainName As String, ByRef cbDomainName As Int32, ByRef use As Int32) As Boolean
    ''' <summary>
    ''' cbSid and cchReferencedDomainName are in/out sizes. When the buffers are too small the call
    ''' fails and sets them to the needed sizes, so the usual pattern is to call twice. Sid is a raw
    ''' pointer, so the caller must supply unmanaged memory of cbSid bytes.
    ''' </summary>
    Public Declare Auto Function LookupAccountName Lib "advapi32.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSystemName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Int32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReferenceDomainName As String, ByRef cchReferencedDomainName As Int32, ByRef peUse As Int32) As Boolean
    ''' <summary>
    ''' ConvertSidToStringSid returns, through ptrSid, a newly allocated string that Win32 requires
    ''' to be freed with LocalFree after reading.
    ''' </summary>
    Public Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (pSID As IntPtr, ByRef ptrSid As IntPtr) As Boolean
    ''' <summary>
    ''' Binds the Unicode entry point and returns a Win32 error code, 0 on success. Adding
    ''' KEY_WOW64_64KEY to sam opens the 64-bit registry view even from a 32-bit process.
    ''' </summary>
    Public Declare Unicode Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExW" (ByVal hkey As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef subkey As String, ByVal options As UInt32, ByVal sam As Int32, ByRef phkResult As IntPtr) As Int32
    ''' <summary>
    ''' Access-mask values for the sam argument of RegOpenKeyEx, combined with Or.
    ''' </summary>
    Public Const KEY_WOW64_64KEY As Int32 = 256
    Public Const KEY_READ As Int32 = 131097
    Public Const KEY_QUERY_VALUE As Int32 = 1
#End Region

#End Region


#Region "SetErrorInfo"
    ''' <summary>
    ''' Function to get the count of the records in the table.
    ''' </summary>
    ''' <param name="strTableName"></param>
    ''' <param name="strDatabase"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="strCondition"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRecordCount(ByRef strTableName As String, ByRef strDatabase As String, ByVal ReportName As String, ByVal strCondition As String) As Integer
        ' Returns the row count of strTableName, optionally filtered by strCondition. It returns 0
        ' when the connection fails, the recordset is closed or empty, or any error occurs.
        ' strCondition is appended as-is after Where, so it must be a complete SQL predicate. For
        ' example, tblError with ErrorNumber=5 runs Select count(*) as Field1 from tblError Where
        ' ErrorNumber=5.
        On Error GoTo ErrHandler

        Dim blnStatus As Boolean, intTotalCount As Integer, objCon As Object, objRe As Object
        blnStatus = False
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnStatus = OpenConnection(objCon, strDatabase)
        Else
            blnStatus = OpenDBConnectionEx(objCon, strDatabase)
            ' On the non-zero backend a recordset object is created here, but the Execute call
            ' below replaces it with its own result.
            objRe = CreateObject("ADODB.RecordSet")
        End If
        intTotalCount = 0
        If blnStatus = True Then
            ' An empty or Nothing strCondition has Len 0, so no Where clause is added and the
            ' whole table is counted.
            objRe = objCon.Execute("Select count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
            If Not objRe Is Nothing Then
                ' State is nonzero only for an open recordset; a closed result leaves the count at
                ' 0.
                If objRe.State() Then
                    If Not objRe.EOF Then intTotalCount = objRe("Field1").Value
                    ' Only the backend-0 recordset is closed here; the other backend's recordset
                    ' is closed in the cleanup below.
                    If ADConnectionManager.BackEndDatabase = 0 Then CloseRecordset(objRe, True)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then CloseConnection(objCon)
        End If
' Reached on the normal path and after an error, so each object is closed according to whether it
' is still set and which backend is active.
ExitHandler:
        GetRecordCount = intTotalCount
        If Not objCon Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        End If
        If Not objCon Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objRe, True)
            Else
                CloseRecordsetEx(objRe)
            End If
        End If
        Exit Function
ErrHandler:
        ' Any failure is logged and the count is forced to 0, so a caller cannot tell an error
        ' from an empty table.
        WriteToLog(Err.Number, Err.Description, CLASSNAME, "GetRecordCount")
        intTotalCount = 0
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Writes the error details to the local error log file.
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="lngErrorNumber"></param>
    ''' <param name="strErrorMessage"></param>
    ''' <param name="strErrorItemDesc"></param>
    ''' <param name="strModuleName"></param>
    ''' <param name="strFunctionName"></param>
    ''' <remarks></remarks>
    Private Sub Err_W_VBA(ByVal strHostName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strErrorItemDesc As String, ByVal strModuleName As String, ByVal strFunctionName As String)
        ' Appends one line per error to ARKWEErrorLog.Log at the path from CurrentPath. Because of
        ' On Error Resume Next, a failure to open or write the file is ignored and never reaches
        ' the caller.
        On Error Resume Next
        Dim blnNewFile As Boolean, intFileNo As Short, intSpace As Short

        ' Dir with ReadOnly, Hidden and System attributes also finds the log when it carries those
        ' attributes. An empty result means the file does not exist yet, so a header block is
        ' written first.
        If Len(Dir(CurrentPath("ARKWEErrorLog.Log", True), FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0 Then
            blnNewFile = True
        Else
            blnNewFile = False
        End If
        ' FreeFile returns an unused file number, so this append does not clash with other files
        ' opened through the same VB file functions.
        intFileNo = FreeFile()
        FileOpen(intFileNo, CurrentPath("ARKWEErrorLog.Log", True), OpenMode.Append)
        If blnNewFile Then
            PrintLine(intFileNo, Space(24) & "Admin Report Kit for Windows Enterprise v9.0" & Space(1) & "Error Log")
            PrintLine(intFileNo, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFileNo, "Copyright © 1999-2019 Contoso Ltd. All Rights Reserved.")
            PrintLine(intFileNo, "-----------------------------------------------------------------------------------------------------------")
        End If
        intSpace = 90 - Len(strModuleName & "-" & strFunctionName & Space(8) & strHostName)
        ' Each entry starts with the local time as mm-dd-yyyy hh:mm:ss and three spaces. Then come
        ' Module-Function and the tab-separated host, error number, message and item description,
        ' so the file can be split on tabs.
        Print(intFileNo, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
        Print(intFileNo, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
        PrintLine(intFileNo, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & lngErrorNumber & vbTab & strErrorMessage & vbTab & strErrorItemDesc)
        FileClose(intFileNo)
    End Sub

    ''' <summary>
    ''' Function to find and set error information in the table "tblError"
    ''' </summary>
    ''' <param name="strReportDBName"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strErrorItemDesc"></param>
    ''' <param name="lngErrorNumber"></param>
    ''' <param name="strErrorMessage"></param>
    ''' <param name="strModuleName"></param>
    ''' <param name="strFunctionName"></param>
    ''' <remarks></remarks>
    Public Sub SetErrorInfo(ByVal strReportDBName As String, ByVal strHostName As String, ByVal strReportID As String, ByVal strErrorItemDesc As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, ByVal ReportName As String, ByVal TimeStamp As String)
        ' Records an error in two places. First it goes to the local log through Err_W_VBA, which
        ' needs no database; then it becomes a row in tblError in the report database. The row
        ' stores strReportID in its ReportName column. The ReportName and TimeStamp parameters
        ' only build the table prefix on the non-zero backend.
        On Error GoTo ErrHandler

        Dim blnStatus As Boolean, objCon As Object, objRe As Object, blnRead As Boolean
        blnStatus = False
        objCon = Nothing
        objRe = Nothing
        blnRead = False

        Err_W_VBA(strHostName, lngErrorNumber, strErrorMessage, strErrorItemDesc, strModuleName, strFunctionName)

        If ADConnectionManager.BackEndDatabase = 0 Then
            blnStatus = OpenConnection(objCon, strReportDBName)
        Else
            blnStatus = OpenDBConnectionEx(objCon, strReportDBName)
        End If
        If blnStatus = True Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The where 1=2 filter returns no rows but an open, updatable recordset with the
                ' table's columns, which AddNew needs in order to insert a row.
                blnRead = OpenRecordSet(objRe, "Select * from [tblError] where 1=2", objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRead = OpenRecordsetEx(objCon, objRe, "Select * from [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblError] where 1=2")
            End If
            If blnRead = True Then
                ' AddNew followed by Update writes one row. If Update fails, the handler logs it
                ' and the cleanup still closes the recordset and connection.
                objRe.AddNew()
                objRe("Src") = strHostName
                objRe("ReportName") = strReportID
                objRe("ErrorNumber") = lngErrorNumber
                objRe("ErrorItemName") = strErrorItemDesc
                objRe("ErrorMessage") = strErrorMessage
                objRe.Update()
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objRe, True)
                Else
                    CloseRecordsetEx(objRe)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        End If
' Shared cleanup for success and failure; each object still set is closed with the helper matching
' the backend.
ExitHandler:
        If objRe IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objRe, True)
            Else
                CloseRecordsetEx(objRe)
            End If
        End If

        If objCon IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        End If
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, CLASSNAME, "SetErrorInfo")
        Resume ExitHandler
    End Sub
#End Region

#Region "SetReportCollectionStatus"
    ''' <summary>
    ''' This function used to track the status of the reports executed.
    ''' </summary>
    ''' <param name="strDomainName"></param>
    ''' <param name="strReportDBName"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strReportName"></param>
    ''' <param name="strStatus"></param>
    ''' <remarks></remarks>
    Public Sub SetReportCollectionStatus(ByRef strDomainName As String, ByRef strHostName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String, ByVal ReportName As String, ByVal TimeStamp As String, Optional ByVal strReportDate As String = Nothing)
        ' Inserts one status row per call with Src, ReportName, ReportStatus and ReportDate. The
        ' optional strReportDate defaults to Nothing and is still passed through Quotes into the
        ' statement.
        On Error GoTo ErrHandler
        Dim blnStatus As Boolean, objCon As Object, strHost As String = String.Empty
        ' The connection object is created here for both backends, before either open helper runs.
        objCon = CreateObject("ADODB.Connection")
        If String.IsNullOrEmpty(strDomainName) Then strHost = strHostName Else strHost = strDomainName  'Pass Domain name while collecting status for multi-domain type Reports.
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnStatus = OpenConnection(objCon, strReportDBName)
            If blnStatus = True Then
                ' The statement is built by concatenation, with each value wrapped by Quotes.
                ' adExecuteNoRecords tells ADO that no result set is expected.
                objCon.Execute("Insert into tblStatus ([Src], [ReportName], [ReportStatus],[ReportDate]) Values(" & Quotes(strHost) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & "," & Quotes(strReportDate) & ")",, adExecuteNoRecords)
                CloseConnection(objCon)
            End If
        Else
            blnStatus = OpenDBConnectionEx(objCon, strReportDBName)
            If blnStatus = True Then
                ' On the non-zero backend the bracketed table name gets the prefix from
                ' GetSQLTablesPrefixName(ReportName, TimeStamp), so the target table depends on
                ' the report name and timestamp.
                objCon.Execute("Insert into [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblStatus] ([Src], [ReportName], [ReportStatus],[ReportDate])" & " Values(" & Quotes(strHost) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & "," & Quotes(strReportDate) & ")",, adExecuteNoRecords)
                CloseDBConnectionEx(objCon)
            End If
        End If
ExitHandler:
        If objCon IsNot Nothing Then
            ' This cleanup tests for backend 1 rather than 0, so any value other than 1 is closed
            ' with CloseConnection here.
            If ADConnectionManager.BackEndDatabase = 1 Then
                CloseDBConnectionEx(objCon)
            Else
                CloseConnection(objCon)
            End If
        End If
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, CLASSNAME, "SetReportCollectionStatus")
        Resume ExitHandler
    End Sub
#End Region

#Region "SetReportStatus"

    ''' <summary>
    ''' This function used to track the status of the reports executed.
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strReportName"></param>
    ''' <param name="strReportDBName"></param>
    ''' <param name="strStatus"></param>
    ''' <remarks></remarks>
    Public Sub SetReportStatus(ByRef strHostName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String, Optional ByVal strResName As String = Nothing, Optional ByVal strDate As String = Nothing)


        ' Same insert as SetReportCollectionStatus, except that Src is always strHostName. On the
        ' non-zero backend the table is GetSQLTablesName() followed by strResName and tblStatus.
        ' For example, strResName Users gives the prefix plus UserstblStatus. A Nothing strResName
        ' concatenates as empty, giving the plain prefixed tblStatus.
        On Error GoTo ErrHandler
        Dim objCon As Object
        objCon = Nothing
        If ADConnectionManager.BackEndDatabase = 0 Then
            ' On backend 0 the connection object is created first. On the other backend objCon
            ' stays Nothing until OpenDBConnectionEx sets it, so the cleanup check below skips it
            ' if that open never assigned it.
            objCon = CreateObject("ADODB.Connection")
            If OpenConnection(objCon, strReportDBName) Then
                objCon.Execute("Insert into tblStatus ([Src], [ReportName], [ReportStatus],[ReportDate]) Values(" & Quotes(strHostName) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & "," & Quotes(strDate) & ")",, adExecuteNoRecords)
                CloseConnection(objCon)
            End If
        Else
            If OpenDBConnectionEx(objCon, strReportDBName) Then
                objCon.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblStatus] ([Src], [ReportName], [ReportStatus],[ReportDate])" & " Values(" & Quotes(strHostName) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & "," & Quotes(strDate) & ")",, adExecuteNoRecords)
                CloseDBConnectionEx(objCon)
            End If

        End If
ExitHandler:
        If Not objCon Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 1 Then
                CloseDBConnectionEx(objCon)
            Else
                CloseConnection(objCon)
            End If
        End If
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, CLASSNAME, "SetReportStatus")
        Resume ExitHandler
    End Sub
#End Region

#Region "SetReportStatusForEnumeration"
    ''' <summary>
    ''' <para>This function used to track the status of the reports executed.</para>
    ''' </summary>
    ''' <param name="strHostName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strReportName"></param>
    ''' <param name="strReportDBName"></param>
    ''' <param name="strStatus"></param>
    ''' <remarks></remarks>
    Public Sub SetReportStatusForEnumeration(ByRef strHostName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String)
        ' Writes a status row without a ReportDate column. On the non-zero backend it targets
        ' GetSQLTablesName() plus EnumerationtblStatus. Backend 0 uses the same unprefixed
        ' tblStatus as the other status writers.
        On Error GoTo ErrHandler
        Dim objCon As Object
        objCon = Nothing
        If ADConnectionManager.BackEndDatabase = 0 Then
            objCon = CreateObject("ADODB.Connection")
            If OpenConnection(objCon, strReportDBName) Then
                objCon.Execute("Insert into tblStatus ([Src], [ReportName], [ReportStatus]) Values(" & Quotes(strHostName) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & ")",, adExecuteNoRecords)
                CloseConnection(objCon)
            End If
        Else
            If OpenDBConnectionEx(objCon, strReportDBName) Then
                objCon.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblStatus] ([Src], [ReportName], [ReportStatus])" & " Values(" & Quotes(strHostName) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & ")",, adExecuteNoRecords)
                CloseDBConnectionEx(objCon)
            End If

        End If
ExitHandler:
        If Not objCon Is Nothing Then
            ' As in the other status writers, only backend 1 uses CloseDBConnectionEx here; every
            ' other value falls to CloseConnection.
            If ADConnectionManager.BackEndDatabase = 1 Then
                CloseDBConnectionEx(objCon)
            Else
                CloseConnection(objCon)
            End If
        End If
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, CLASSNAME, "SetReportStatusForEnumeration")
        Resume ExitHandler
    End Sub
#End Region

#Region "User/OU data collection"
    ''' <summary>
    ''' To check whether the error code is a critical one, or managed same way as it is.
    ''' </summary>
    ''' <param name="lngErrorCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsCriticalErrorCode(ByVal lngErrorCode As Integer) As Boolean
        'HRESULT failed codes
        Const HR_ERROR_DS_SERVER_DOWN As Integer = -2147016646
        ' Returns True only for the three HRESULT values declared here and False for every other
        ' code, including 0. The comparison uses signed Int32 values, which is how COM failures
        ' appear in Err.Number.
        Const HR_ERROR_DS_UNAVAILABLE As Integer = -2147016689
        Const HR_ERROR_DS_OPERATIONS_ERROR As Integer = -2147016672

        Dim bIsCriticalError As Boolean = False

        ' Or evaluates all three comparisons, which is harmless for plain integer tests; one match
        ' is enough to mark the code critical.
        If lngErrorCode = HR_ERROR_DS_SERVER_DOWN _
            Or lngErrorCode = HR_ERROR_DS_UNAVAILABLE _
            Or lngErrorCode = HR_ERROR_DS_OPERATIONS_ERROR Then
            bIsCriticalError = True
        End If

        IsCriticalErrorCode = bIsCriticalError
    End Function
#End Region

End Module
