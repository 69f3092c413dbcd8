Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Data.OleDb
Imports Pelvera.Win32
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports Hyper_V_Suite_Expert
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports Pelvera.Win32.Crypto
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.Sql
Imports System.Security.Cryptography

Partial Public Module mGlob

    Function CurrentPath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        '~~> Function to get the Path of any file
        '~~> and Include a back slash if the user wants it. 
        If IncludeBackSlash Then
            ' A backslash is inserted only when the configured folder does not already end with
            ' one. For example, "C:\Data" with "x.log" gives "C:\Data\x.log", and "C:\Data\" gives
            ' the same result.
            CurrentPath = RetrieveDataFromConfiguration() & IIf(Right(RetrieveDataFromConfiguration(), 1) <> "\", "\", "") & AStr_FileName
        Else
            ' Without the separator the two parts are joined as they are, so the caller must
            ' supply any backslash.
            CurrentPath = RetrieveDataFromConfiguration() & AStr_FileName
        End If
    End Function

    Function ProgramFilePath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String

        ' ******************************************************************************
        ' * Purpose:  All dat files are stored in the Program File directory for Expert
        ' * Inputs:   AstrFileName
        ' * Output:   Returns the full path
        ' *
        ' * Date:     29th June 2002
        ' *
        ' *
        ' ******************************************************************************

        '~~> Function to get the Path of any file
        '~~> Get the Path from the Reg instead of App.Path

        If IncludeBackSlash Then
            ' The base folder here is Application.StartupPath, the folder of the running
            ' executable, not the configured data folder used by CurrentPath.
            ProgramFilePath = Application.StartupPath & IIf(Right(Application.StartupPath, 1) <> "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = Application.StartupPath & AStr_FileName
        End If
    End Function


    Public Function Nvl(ByVal AData As Object, ByRef AStr_Default As String) As Object

        '++Inc:0005
        ' *****************************************************************
        ' *  Program    : ARK globals
        ' *  Desc       : Equivalent to the Nvl function of oracle, If Adata is DBNull then returns Str_Default otherwise returns Adata
        ' *  Parms      : AData - DB Field
        ' *             : AStr_Default  - Default Value is Null
        ' *  Returns    : AData or the default value
        ' ****************************************************************

        If IsDBNull(AData) Then
            ' Only DBNull is replaced. A value of Nothing or an empty string is passed through
            ' unchanged.
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If

    End Function


    Public Function Quotes(ByVal Data As Object) As String

        '++Inc:0005
        ' *****************************************************************
        ' *  Program    : ARK globals
        ' *  Desc       : Add quotes to string.
        ' *  Parms      : Data - A String
        ' *  Returns    : quote added data
        ' ****************************************************************

        Quotes = "'" & Replace(Data, "'", "''") & "'"

    End Function


    Public Function ToAscii(ByRef strIn As String) As String

        ' *******************************************************************
        ' * Function  : ToAscii
        ' * Purpose   : Wrapper to maintain backward compatibility
        ' * Arguments : strIn                                          [In] : Unicode string
        ' *
        ' * Returns   : String in Ascii
        ' * Remarks   : Calls (in order)
        ' *                     Conversion
        ' * Date      : 07/23/09
        ' *******************************************************************


        ToAscii = ARKWECommon.mGlob.ToAscii(strIn)
    End Function
    Public Function ToUnicode(ByRef strIn As String) As String
        '++Inc:0006


        ' *******************************************************************
        ' * Function  : ToUnicode
        ' * Purpose   : Wrapper to maintain backward compatibility to ToAscii
        ' *             In the new version of ARK code all the ToAscii is renamed
        ' *             to ToUnicode
        ' * Arguments : strIn                                        [In] : Ascii string
        ' *
        ' * Returns   : String in Unicode
        ' * Remarks   : Calls (in order)
        ' *                     Conversion
        ' * Date      : 04/15/11
        ' *******************************************************************


        ToUnicode = ARKWECommon.mGlob.ToUnicode(strIn)
    End Function

    Public Function ActivateDlg(ByRef hWindow As Integer) As Object

        ' *****************************************************************
        ' *  Program    : ARK globals
        ' *  Desc       : Activates the BrowseFolder dialog
        ' *  Parms      : Window handle as int
        ' *  Returns    : BrowseFolder
        ' ****************************************************************

        Dim sPath As String = ""
        Dim x As Short, lpIDList As Integer

        Dim BrowseInfo As BrowseInfo
        BrowseInfo.hWndOwner = hWindow
        BrowseInfo.ulFlags = 1
        lpIDList = SHBrowseForFolder(BrowseInfo)
        ' A zero ID list means the dialog was cancelled, and the function then returns an empty
        ' string.
        If lpIDList Then
            ' SHGetPathFromIDList writes into a caller buffer that must hold at least MAX_PATH
            ' (260) characters, so the string is pre-filled with nulls to that size.
            sPath = New String(Chr(0), 260)
            SHGetPathFromIDList(lpIDList, sPath)
            ' The ID list returned by SHBrowseForFolder is owned by the caller and must be freed
            ' with CoTaskMemFree after the path has been read.
            CoTaskMemFree(lpIDList)
            ' The path ends at the first null. Everything after it is unused buffer and must be
            ' cut off before the string is returned.
            x = InStr(sPath, Chr(0))
            If x Then
                sPath = Left(sPath, x - 1)
            End If
        End If
        ActivateDlg = sPath

    End Function


    Public Function HasData(ByRef AStr_Query As String, ByRef AStr_DbFullName As String) As Boolean

        ' +++Inc:0009
        ' *******************************************************************************
        ' *  Function   : HasData
        ' *
        ' *  Description: Opens recordset on DB
        ' *
        ' *  Arguments  : Query String
        ' *
        ' *  Returns    : boolean whether database has required record or not
        ' *
        ' *  Notes      : Calls
        ' *
        ' *  Date       : 07/23/99
        ' *
        ' *  Status     : June 21, 2000.
        ' *               Since HasData opens a recordset with the above criteria it turns out that the
        ' *               connection needs to be closed as it is now not being used.
        ' *
        ' *  Modification : 10/09/2013
        ' *                 Incorporated Unicode
        ' *******************************************************************************

        Dim objCn, objRs As Object
        On Error GoTo L1
        objCn = Nothing
        objRs = Nothing

        ' SQL Server uses the Ex helpers. Any other back end goes through ADODB with a
        ' forward-only, read-only client cursor, which is enough to test for a first row.
        If ADConnectionManager.BackEndDatabase = BackEndDB.SqlServer Then
            If OpenDBConnectionEx(objCn, AStr_DbFullName) Then
                If OpenRecordsetEx(objCn, objRs, AStr_Query) Then
                    ' EOF is False right after open only when the query returned at least one row.
                    ' If the open fails or an error occurs, HasData keeps its default of False.
                    HasData = Not objRs.EOF
                    CloseRecordsetEx(objRs)
                End If
                CloseDBConnectionEx(objCn)
            End If
        Else
            objCn = CreateObject("ADODB.Connection")
            objRs = CreateObject("ADODB.Recordset")
            If OpenConnection(objCn, AStr_DbFullName) Then
                If OpenRecordSet(objRs, AStr_Query, objCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    HasData = Not objRs.EOF
                    CloseRecordset(objRs, True)
                End If
                CloseConnection(objCn)
            End If
        End If
' This block finds objRs or objCn still set only when an error jumped to L1 before the normal
' close. On the Access path, CloseRecordset and CloseConnection set their ByRef argument to
' Nothing, so after a clean run both are already Nothing here.
L0:     If Not objRs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = BackEndDB.Access Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
        End If
        If Not objCn Is Nothing Then
            If ADConnectionManager.BackEndDatabase = BackEndDB.Access Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
        End If

        ' ******************************************************************************
        ' * Error handling
        ' ******************************************************************************
        Exit Function
L1:     WriteToLog(Err.Number, Err.Description, "mGlob", "HasData")
        Resume L0
    End Function

    Public Function Zap(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean

        '++Inc:0010
        ' ****************************************************************************
        ' * Function   : Zap
        ' *
        ' * Purpose    : Delete a data from a table
        ' *
        ' * Inputs     : Astr_TableName - Table from which to delete
        ' *              Astr_DbName    - Data base name
        ' *              astrCondition  - Optional condition for the delete
        ' *
        ' * Outputs    : True if Deletion is done, False otherwise
        ' *
        ' * Date       : 06/11/01
        ' *
        ' *  Modification : 10/09/2013
        ' *                 Incorporated Unicode
        ' *
        ' ****************************************************************************


        ' +++Inc:0012
        ' ****************************************************************************
        '*++ add begin : optional parameter
        ' * Modification:
        '** Date     : 08/15/2001
        '** Modification: 1. Added object astrCondition
        '*++ add end : optional parameter
        ' ****************************************************************************

        On Error GoTo L0
        Dim objCn As Object
        objCn = CreateObject("ADODB.Connection")
        OpenConnection(objCn, Astr_DbName)

        ' Option 128 is ADO's adExecuteNoRecords, so the DELETE returns no recordset.
        ' astrCondition is appended after " Where " exactly as given, so an empty string deletes
        ' every row in the table. Any error jumps to L0, logs, and leaves Zap at its default of
        ' False.
        objCn.Execute(("Delete from " & Astr_TableName) & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)

        CloseConnection(objCn)
        Zap = True
        Exit Function
L0:     WriteToLog(Err.Number, Err.Description, "mGlob", "Zap")
        CloseConnection(objCn)
    End Function

    Public Function Pad(ByVal aInfo As Object, ByVal aiResultWidth As Short, Optional ByVal astrAddCharacter As String = " ") As String

        ' *******************************************************************************************
        ' *  Program    : globals Fle
        ' *  Desc       : This function takes the Character/Number and increases its length to width by given width by
        ' *               adding character to the right if the width is greater than the length of the string.
        '                if the width is less than set to the width.
        ' *  Parms      : aInfo - Number/character to increase length
        ' *               width - length to be increased to.
        ' *
        ' *
        ' * Date       : 01/15/00
        ' *
        ' * Modification History:
        ' *
        ' * Date:  01/14/02
        ' * Reason:Optimized Code.
        ' *
        ' *
        ' *
        ' *  Returns    : Returns the padded string
        ' *******************************************************************************************


        Dim I As Short, iLength As Short
        Dim AstrOut As String

        AstrOut = aInfo 'Initialize output
        iLength = Len(AstrOut) 'Get current length

        ' The loop runs from the current length up to the width inclusive, so it always adds at
        ' least one character when the text is shorter. Left then trims back to exactly
        ' aiResultWidth. For example, "ab" with width 5 becomes "ab    " (6 chars), then "ab   ".
        ' "abcdef" with width 3 skips the loop and returns "abc".
        For I = iLength To aiResultWidth 'Is longer than current
            AstrOut = AstrOut & astrAddCharacter 'Add another character
        Next 'Next I

        ' Trimming here also keeps the result at the requested width when astrAddCharacter is
        ' longer than one character.
        Pad = Left(AstrOut, aiResultWidth)

    End Function

    Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean

        ' *******************************************************************************************
        ' *  Program    : mGlob Functions
        ' *  Desc       : Opens a connection to the database passed and returns TRUE if able to open else False
        ' *  Parms      :  objConnection -  Connection to be opened
        ' *               : strDatabaseName - database name for the connection
        ' *  Returns    :Sets the objConnection to Opens a database and returns a MS ADODB Connection object
        '           :Returns TRUE if successful else FALSE
        ' *  Date       : 7/12/98
        ' *******************************************************************************************

        On Error GoTo L1

        OpenConnection = False

        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If

        If Not objConnection Is Nothing Then
            With objConnection
                ' The provider is set before Open, so strDatabaseName is passed to Jet as the data
                ' source, normally the path of an Access database file. The result is True only
                ' when Open raises no error.
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            OpenConnection = True
        End If
        ' ******************************************************************************
        ' * Error handling
        ' ******************************************************************************
L0:     Exit Function
L1:     OpenConnection = False
        WriteToLog(Err.Number, Err.Description, "mGlob", "ArkMain-OpenConnection")
        Resume L0

    End Function

    Function OpenRecordSet(ByRef aObjRs As Object, ByVal AStr_Query As String, ByVal aObjCn As Object, Optional ByVal AE_CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, Optional ByVal AE_LockType As LockTypeEnum = LockTypeEnum.adLockPessimistic, Optional ByVal AE_CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseClient) As Boolean

        ' *******************************************************************************************
        ' *  Program    : mGlob Functions
        ' *  Desc       :
        ' *  Parms      : aObjRs         - Recordset to be opened
        ' *               AStr_Query     - User Query
        ' *               aObjCn         - Connection obj
        ' *               AE_CursorType  - Cursor Type
        ' *               AE_LockType    - Lock Type
        ' *               AE_CursorLoc   - Cursor Loc
        ' *  Returns    :Opens a recordset and returns the same as a MS ADODB RecordSet object
        ' *               Refer the object browser for the RecordSet object
        ' *  Notes      : If No Cursor type/Lock Type/Cusrsor location is passed default values
        ' *               are used.
        ' *
        ' *  Date       : 7/12/98
        ' *  Modification History:
        ' *  Updated    : 11/5/99
        ' *             - Modified the function so that it defaults all cursor options and does a pessimistic lock
        ' *******************************************************************************************


        ' *******************************************************************************************
        ' *********************************************************************
        ' *                           History                                 *
        ' *===================================================================*
        ' *  Date    SPR/VPR        Version    Description                    *
        ' *===================================================================*
        ' *  17Feb09 JERHYPERV-114   1.1       Condition Added.               *
        ' *********************************************************************

        '++Inc:0007
        On Error GoTo L0
        ' The result starts as True, and only the error handler turns it to False.
        OpenRecordSet = True

        If aObjRs Is Nothing Then
            aObjRs = CreateObject("ADODB.Recordset")
        End If

        If Not aObjRs Is Nothing Then
            ' Lock type, cursor type, cursor location and connection are all set before Open
            ' because ADO reads these settings when the recordset is opened.
            With aObjRs
                .LockType = AE_LockType
                .CursorType = AE_CursorType
                .CursorLocation = AE_CursorLocation
                .ActiveConnection = aObjCn
                .Open(AStr_Query)
            End With
        End If

        ' ******************************************************************************
        ' * Error handling
        ' ******************************************************************************
        Exit Function
L0:     OpenRecordSet = False
        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "OpenRecordset")
    End Function

    Sub CloseConnection(ByRef aObjCn As Object)

        ' *******************************************************************************************
        ' *  Program    : mGlob Functions
        ' *  Desc       : Closes the Connection object passed
        ' *  Parms      : Connection object
        ' *  Returns    : Nothing
        ' *  Date       : 7/12/98
        ' *******************************************************************************************

        On Error GoTo L0

        If aObjCn Is Nothing Then Exit Sub
        ' A State of 1 is ADO's adStateOpen. Calling Close on an object that is already closed
        ' would raise an error, so only open connections are closed.
        If aObjCn.state = 1 Then
            aObjCn.Close()
        End If
        aObjCn = Nothing
        ' ******************************************************************************
        ' * Error handling
        ' ******************************************************************************
        Exit Sub
L0:     WriteToLog(Err.Number, Err.Description, "mGlob", "CloseConnection")
        ' Resume Next continues after the failing statement, so a failed Close still reaches the
        ' line that releases the reference.
        Resume Next

    End Sub

    Sub CloseRecordset(ByRef aObjRs As Object, Optional ByRef abSetNothing As Boolean = True)

        ' *******************************************************************************************
        ' *  Program    : mGlob Functions
        ' *  Desc       : Closes the RecordSet object passed.
        ' *  Parms      : RecordSet obj, and abSetNothing - whether to set the obj passed to nothing.
        ' *               if true sets the obj to Nothing (Just pass False to this if you do not
        ' *               want to set to blank
        ' *  Returns    : Nothing
        ' *  Date       : 7/12/98
        ' *******************************************************************************************


        On Error GoTo L0

        If aObjRs Is Nothing Then Exit Sub

        ' Only an open recordset (State 1) is closed. When abSetNothing is False, the caller's
        ' variable keeps its reference after closing.
        If aObjRs.state = 1 Then
            aObjRs.Close()
            If Err.Number Then
                aObjRs.CancelUpdate()
            End If
        End If

        If abSetNothing Then
            aObjRs = Nothing
        End If

        ' ******************************************************************************
        ' * Error handling
        ' ******************************************************************************
        Exit Sub
L0:     WriteToLog(Err.Number, Err.Description, "mGlob", "CloseRecordset")
        Resume Next

    End Sub

    Public Function IsFieldPresentInGrid(ByRef objGrid As Object, ByVal strFieldName As String) As Short

        ' *******************************************************************************************
        ' *  Program    : mGlob
        ' *  Desc       : Searches the grid and returns the positional number of the field passed.
        ' *  Parms      : objGrid, strFieldName
        ' *  Returns    : Position of the field, -1 if not found
        ' *  Date       : 1/21/98
        ' *******************************************************************************************

        Dim I As Short
        Dim iPosition As Short

        iPosition = -1

        For I = 0 To objGrid.ColumnCount - 1
            ' strFieldName must include square brackets, so a column headed Name matches only
            ' "[Name]". The comparison is case-sensitive, and the first matching column wins.
            If "[" & objGrid.Columns(I).HeaderText & "]" = strFieldName Then
                iPosition = I
                Exit For
            End If
        Next

        IsFieldPresentInGrid = iPosition

    End Function

    Public Function IsItemPresentInList(ByRef SourceControl As Object, ByVal strItem As String, Optional ByRef varIndex As Object = Nothing) As Boolean

        ' *******************************************************************************************
        ' *  Program    : mGlob Function
        ' *  Desc       : Searches the Combo box and Listbox Controls Items for the existence of a String
        ' *               Given.
        ' *  Parms      : Combo or Listbox Control,Searching Item
        ' *  Returns    : Boolean indicating presence
        ' *  Date       : 6/23/98
        ' ************************************ V4.0 Stream ******************************************

        Dim I As Short

        'Initialize
        IsItemPresentInList = True

        For I = 0 To SourceControl.Items.Count - 1

            'If the string is found - return true. Iterate for the full list otherwise
            If UCase(SourceControl.Items(I).ToString()) = UCase(strItem) Then
                ' The index is written back only when the caller passes a non-Nothing varIndex.
                ' With the default of Nothing, the position is not returned.
                If IsNothing(varIndex) = True Then
                Else
                    varIndex = I
                End If
                Exit Function
            Else
            End If
        Next 'for each item in the listbox

        'Not found
        IsItemPresentInList = False
    End Function

    Public Function IsDomainResourceName(strResourceName As String) As Boolean
        ' *****************************************************************
        ' *  Program    : mglob
        ' *  Desc       : Checks whether the resource name is a domain resource name.
        ' *  Parms      : StrResource Name
        ' *  Returns    : TRUE if a domain resource name otherwise returns FALSE
        ' *  Date       : 06/20/09
        ' *****************************************************************
        If Not ISEmpty(Trim(strResourceName)) Then
            ' Names must match exactly, including case. A blank or empty name skips the test and
            ' returns the default of False.
            If (strResourceName = "Domains") Or (strResourceName = "Memory") Or (strResourceName = "NetworkConfigurations") Or (strResourceName = "EnvironmentInfos") Or (strResourceName = "CurrentStatus") Or (strResourceName = "DVDDrive") Or (strResourceName = "IntegrationServices") Or (strResourceName = "HardDisk") Or (strResourceName = "Networking") Or (strResourceName = "Summary") Or (strResourceName = "Processor") Or (strResourceName = "Replication") Or (strResourceName = "Snapshots") Then
                IsDomainResourceName = True
            Else
                IsDomainResourceName = False
            End If
        End If
    End Function

    Public Function GetComputerDomainName(strComputerName As String, strUserName As String, strPassword As String, blnShowConnectAsDlg As Boolean, lngHandletoWindow As Integer, ByRef strNetbiosDomainName As String, ByRef strNetbiosComputerName As String, ByRef varErrorInfo As Object) As Boolean
        '********************************************************************************
        'Description:   This procedure is used to get the NetBIOS name of a connected
        '               computer, the NetBIOS name of its domain, and the error code and
        '               error info of any exception.
        'Parameters:
        '   IN:         strComputerName - Computer name or IP address
        '               strUserName - The user name of the specified computer
        '               strPassword - The password of the specified computer
        '               blnShowConnectAsDlg - Displays the "Connect As..." dialog box only
        '                when connecting to the local computer.
        '               lngHandletoWindow - The window handle which is used as the parent
        '               window to display the "Connect As..." dialog box.
        '               strNetbiosDomainName - The NetBIOS name of the computer's domain
        '                                      if business success.
        '               strNetbiosComputerName - The NetBIOS name of the specified computer
        '                                        if business success.
        '               varErrorInfo - Error code and error info if an error occurs.
        '               strErrorinfo-string associate with error No
        '   Out:        GetComputerDomainName returns True if call is successfull or will return false
        '********************************************************************************
        '*********************************************************************
        '*                           History                                 *
        '*===================================================================*
        '*  Date    SPR/VPR        Version    Description                    *
        '*===================================================================*
        '*  27Jan10 BILRM00038738  General    Ark has to handle              *
        '*                                    this special                   *
        '*                                    character in the               *
        '*                                    name and convert it            *
        '*                                    to string.                     *
        '*********************************************************************
        On Error GoTo L1
        Dim lngReturnCode As Integer
        Dim blnReturnValue As Boolean
        Dim objArkInfo As Object
        Dim strErrorInfo As String = ""
        objArkInfo = CreateObject("HyperVSuiteSupport.ARKInfo")
        ' The support object logs to the same configuration folder that CurrentPath resolves.
        objArkInfo.ErrorLogFileName = CurrentPath("ARKWEHyperVErrorLog.Log", True)
        objArkInfo.WindowHWND = lngHandletoWindow
        lngReturnCode = objArkInfo.GetNETBIOSName(strComputerName, strUserName, strPassword, blnShowConnectAsDlg, strNetbiosComputerName, strNetbiosDomainName, strErrorInfo)
        ' Any non-zero code from GetNETBIOSName counts as failure. The code -1 is given a generic
        ' exception message, and an empty message is replaced so that varErrorInfo(1) is never
        ' blank.
        If lngReturnCode Then
            If lngReturnCode = -1 Then
                strErrorInfo = "An exception occurred."
            End If
            ' On failure, varErrorInfo becomes a two-element array of {code, message}. On success
            ' it is left exactly as the caller passed it.
            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = lngReturnCode
            If ISEmpty(strErrorInfo) Then
                strErrorInfo = "An unknown error occurred."
            End If
            varErrorInfo(1) = strErrorInfo
            blnReturnValue = False
            'Modified On 27Jan10 to handle the special character added into the user ID
            WriteToLog(lngReturnCode, strErrorInfo, "ARKWEHyper-V-Common-mGlob", "GetComputerDomainName")
        Else
            blnReturnValue = True
        End If
L0:     objArkInfo = Nothing
        GetComputerDomainName = blnReturnValue
        Exit Function
' A COM or runtime error is reported in the same {code, message} shape as a failing return code,
' so callers handle both the same way.
L1:     lngReturnCode = Err.Number
        strErrorInfo = Err.Description
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngReturnCode
        varErrorInfo(1) = strErrorInfo
        blnReturnValue = False
        WriteToLog(lngReturnCode, strErrorInfo, "ARKWEHyper-V-Common-mGlob", "GetComputerDomainName")
        Resume L0
    End Function


    Public Function LookupEvaluationDomainList(strDomainName As String, ByRef varEvalDomainList As Object) As Boolean
        ' ***************************************************************************
        ' *  Program    : mGlob
        ' *  Desc       : Lookup current list of evaluation domains to find the one that matched the specified domain name.
        ' *  Parms      : strDomainName is the name of the domain to search for in the specified varible.
        ' *               varEvalDomainList is the variable that contains the list of domains to be searched
        ' *  Returns    : Returns TRUE if the domain name was found.  Otherwise, returns False
        ' *  Date       : Oct. 31, 2008
        ' *    Modification History:
        ' *    Date          Reason
        ' *    08/20/2009    Modified for Hyper-V Arch changes......
        ' *    01/12/2011    SPR HVS2008R2-75
        ' ***************************************************************************

        On Error GoTo L1

        Dim I As Short

        LookupEvaluationDomainList = False

        If Not ISEmpty(Trim(strDomainName)) Then
            If Not IsNothing(varEvalDomainList) Then
                ' varEvalDomainList must be an array here. Anything else raises an error, which is
                ' logged and returns False.
                For I = 0 To UBound(varEvalDomainList)
                    ' The match ignores case. The whole list is scanned even after a hit, and a
                    ' list of Nothing or a blank name returns False.
                    If LCase(strDomainName) = LCase(varEvalDomainList(I)) Then
                        LookupEvaluationDomainList = True
                    End If
                Next
            End If
        End If
L0:     Exit Function

L1:     WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "LookupEvaluationDomainList")
        Resume L0

    End Function

    Public Function UpdateAppEvalDomainList(ByRef varAppEvaluationDomainList As Object, strDomainName As String) As Boolean
        ' ***************************************************************************
        ' *  Program    : mGlob
        ' *  Desc       : Update the current list of evaluation domains in the application if domain name is not included in
        ' *               the list
        ' *  Parms      : strDomainName is the name of the domain to add to the list
        ' *             : varAppEvaluationDomainList is the variable that contains the list of evaluation domains for the app.
        ' *  Returns    : None
        ' *  Date       : Nov. 1, 2008
        ' ***************************************************************************
        Dim iUBound As Short

        UpdateAppEvalDomainList = False

        ' Blank or whitespace-only names leave both the list and the stored count unchanged.
        If Not ISEmpty(Trim(strDomainName)) Then
            ' The first name creates a one-element array. Each later call grows the array by one
            ' and stores the name at the new last index.
            If IsNothing(varAppEvaluationDomainList) Then
                iUBound = 0
                ReDim varAppEvaluationDomainList(iUBound)
                varAppEvaluationDomainList(iUBound) = strDomainName
            Else
                ' iUBound is a Short, so the list cannot grow past 32767 entries.
                iUBound = UBound(varAppEvaluationDomainList)
                ReDim Preserve varAppEvaluationDomainList(iUBound + 1)
                varAppEvaluationDomainList(iUBound + 1) = strDomainName
            End If

            If Not IsNothing(varAppEvaluationDomainList) Then
                ' The count is the number of elements, UBound + 1, so three names give a count of
                ' 3.
                SetAppEvalDomainCount(UBound(varAppEvaluationDomainList) + 1)
            End If
        End If
    End Function

    Public Function SetAppEvalDomainCount(iDomainCount As Short) As Boolean
        ' ***************************************************************************
        ' *  Program    : mGlob
        ' *  Desc       : Sets the evaluation domain count for the application
        ' *  Parms      : Evaluation domain count
        ' *  Returns    : True if success, Otherwise returns False
        ' *  Date       : 11/1/2008
        ' *
        ' ***************************************************************************
        If iDomainCount > 0 Then
            giAppEvaluationDomainCount = iDomainCount
            SetAppEvalDomainCount = True
        Else
            SetAppEvalDomainCount = False
        End If
    End Function


End Module
