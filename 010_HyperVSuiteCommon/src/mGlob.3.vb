' Gathers shared helpers for a partial module: storing and reading an evaluation domain name in a
' local ADO database file, checking a selected host against a global domain list, filling the
' domain tables, parsing UNC paths, reading a value from an installer state file, building SQL
' table names, querying virtual machines over WMI and testing a SQL Server connection. Many
' functions branch on the module settings BackEndDatabase and EnumerationMode, so the same call
' reads different tables or databases depending on them. The ADO routines log errors through
' WriteToLog and then return False instead of raising. The WMI routines do the same and return an
' empty string or an empty list.
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.Drawing.Printing
Imports Pelvera.Win32
Imports System.Management
Imports System.DirectoryServices.AccountManagement
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Module mGlob


#Region "SQL server auto detecting variables and constants"

#End Region
    ''' <summary>
    ''' Appends one row holding the given name to tblEvalInfo in HyperVevn.dat, and returns True
    ''' only when that row's Update has run.
    ''' </summary>
    Public Function SaveEvaluationDomainName(ByVal strFlatDomainName As String) As Boolean

        On Error GoTo ErrorTrap

        Dim blnConnctn As Boolean
        Dim varRs As Object
        Dim varCn As Object
        Dim blnRs As Boolean

        blnConnctn = False

        ' A Nothing, empty or whitespace-only name returns False at once, without opening the
        ' database.
        If ISEmpty(Trim$(strFlatDomainName)) = False Then
            '/  create the connection and recordset object
            varCn = CreateObject("ADODB.Connection")
            '/  open the connection

            Dim strDatabaseFile As String = "HyperVevn.dat"



            ' The file name is resolved through CurrentPath before it is opened; if OpenConnection
            ' fails, no recordset is made and the result stays False.
            blnConnctn = OpenConnection(varCn, CurrentPath(strDatabaseFile, True))
            If blnConnctn Then
                varRs = CreateObject("ADODB.Recordset")
                ' The WHERE 1=2 condition returns no rows but still gives the column layout, so
                ' AddNew can append a row without reading the existing table.
                blnRs = OpenRecordSet(varRs, "SELECT * FROM [tblEvalInfo] WHERE 1=2", varCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                If blnRs Then
                    varRs.AddNew()
                    varRs("Domain Name") = strFlatDomainName
                    varRs.Update()
                    ' An error in AddNew, the field assignment or Update jumps to ErrorTrap, which
                    ' logs it and sets the result to False.
                    SaveEvaluationDomainName = True
                End If
            End If
        End If

' Both the normal path and the error path end here; the recordset and connection are closed only
' when BackEndDatabase is 0, and are not closed here for any other value.
ErrorHandler:   '/ exit point of the function 
        If BackEndDatabase = 0 Then CloseRecordset(varRs, True) '/ close recordset
        If BackEndDatabase = 0 Then CloseConnection(varCn) '/ close connection

        Exit Function
        '/  error occurs, so trap error
ErrorTrap:
        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "SaveEvaluationDomainName")
        SaveEvaluationDomainName = False

        ' Resume clears the error state and runs the cleanup block once before the function exits.
        Resume ErrorHandler
    End Function


    ''' <summary>
    ''' Replaces the caller's array with the domain name read from tblEvalInfo; the result reports
    ''' that the query ran, not that a name was found.
    ''' </summary>
    Public Function GetAppEvalDomainList(ByRef varEvaluationDomainList As Object) As Boolean

        '  varEvaluationDomainList     is      an      dynamic     array,

        '  this    function    will    update      the      array  with  the  domain  that  is found.

        On Error GoTo ErrorTrap

        ''/ PURPOSE :   fills the array with the domain name in tblEvalInfo  RETURNS :   True    if updates the array

        ''//      False   otherwise
        Dim blnConnctn As Boolean
        Dim blnRs As Boolean

        Dim varCn As Object
        Dim varRs As Object

        Dim intCount As Short

        blnConnctn = False
        blnRs = False
        GetAppEvalDomainList = False

        ' Clearing the array first means a failed open or an empty table leaves the caller with
        ' Nothing, never with the previous contents.
        If IsNothing(varEvaluationDomainList) = False Then varEvaluationDomainList = Nothing
        varCn = CreateObject("ADODB.Connection") '/  open the connection
        Dim strDatabaseFile As String = "HyperVevn.dat"
        blnConnctn = OpenConnection(varCn, CurrentPath(strDatabaseFile, True))
        If blnConnctn Then
            varRs = CreateObject("ADODB.Recordset")
            varRs.CursorLocation = 3
            blnRs = OpenRecordSet(varRs, "SELECT * FROM [tblEvalInfo]", varCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            If blnRs = True Then
                With varRs
                    '// Reset the domain list array.
                    If Not .EOF And Not .Bof Then varEvaluationDomainList = New Object(0) {}
                    intCount = 0
                    ' The intCount < 1 limit reads at most one row: with three rows in the table,
                    ' the array gets a single element holding the first row's Domain Name.
                    Do While Not .EOF And intCount < 1
                        varEvaluationDomainList(intCount) = Nvl(varRs("Domain Name").Value, Nothing)
                        intCount = intCount + 1
                        .MoveNext()
                    Loop
                    GetAppEvalDomainList = True
                End With
            End If
        End If

ErrorHandler:   '/ exit point of the function 
        If BackEndDatabase = 0 Then CloseRecordset(varRs, True) '/ close recordset
        If BackEndDatabase = 0 Then CloseConnection(varCn) '/ close connection

        Exit Function
        '/  error occurs, so trap error
ErrorTrap:
        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetAppEvalDomainList")
        GetAppEvalDomainList = False

        Resume ErrorHandler
    End Function

#Region "Host Selection Validation"
    ''' <summary>
    ''' Takes the computer name from the selected tree node and reports whether
    ''' LookupEvaluationDomainList finds it in mVariables.gvarAppEvaluationDomainList.
    ''' </summary>
    Public Function IsValidHostSelection(ByRef objTreeNode As TreeNode) As Boolean

        Dim strCompName As String = ""

        If Not objTreeNode Is Nothing Then
            If objTreeNode.ImageKey = "computers" Then
                strCompName = objTreeNode.Text
            ElseIf objTreeNode.ImageKey = "greencomputer" Then
                ' A "greencomputer" node stands under its computer node, so the parent's text is
                ' used; a node without a parent leaves the name empty.
                If Not objTreeNode.Parent Is Nothing Then strCompName = objTreeNode.Parent.Text
            End If
        End If
        ' For a Nothing node, any other ImageKey or a blank name, the lookup is skipped and the
        ' function returns its default False.
        If ISEmpty(strCompName) = False Then IsValidHostSelection = LookupEvaluationDomainList(strCompName, mVariables.gvarAppEvaluationDomainList)
    End Function
    ''' <summary>
    ''' Runs the same lookup for a name picked in a combo box; a blank name returns False without a
    ''' lookup.
    ''' </summary>
    Public Function IsValidComboHostSelection(ByRef strDomainName As String) As Boolean
        If ISEmpty(strDomainName) = False Then
            IsValidComboHostSelection = LookupEvaluationDomainList(strDomainName, mVariables.gvarAppEvaluationDomainList)
        End If
    End Function
#End Region
    ''' <summary>
    ''' Clears the domain tables when asked, then fills them through an external COM object or
    ''' ShowStatusForDomainEnumeration, but only when the domain table holds no rows.
    ''' </summary>
    Public Function GetDomainList(ByVal strDatabasePathName As String, ByVal blnRefreshList As Boolean) As Boolean

        On Error GoTo ErrorTrap

        Dim blnSuccess As Boolean
        Dim strSQL As String = String.Empty
        Dim m_objDirInfo As Object
        Dim varCn As Object = Nothing
        Dim varRs As Object = Nothing

        blnSuccess = False

        If ISEmpty(strDatabasePathName) = False Then
            ' A refresh empties both the domain and server tables for the current mode, so the
            ' HasData test below finds no rows and enumeration runs again.
            If blnRefreshList = True Then
                If BackEndDatabase = 0 Then
                    If EnumerationMode = 0 Then
                        Zap("tblDomains", strDatabasePathName, "")
                        Zap("tblServers", strDatabasePathName, "")
                    Else
                        Zap("tblADDomains", strDatabasePathName, "")
                        Zap("tblADServers", strDatabasePathName, "")
                    End If
                Else
                    If EnumerationMode = 0 Then
                        ' SQL table names are formed from GetSQLTablesName plus a fixed
                        ' "MainDB..." part, wrapped in brackets.
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", strDatabasePathName, "")
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", strDatabasePathName, "")
                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", strDatabasePathName, "")
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", strDatabasePathName, "")
                    End If
                End If
            End If
            If BackEndDatabase = 0 Then
                If EnumerationMode = 0 Then
                    strSQL = NTFS_MDB_DOMAIN_QUERY
                Else
                    strSQL = "Select * from [tblADDomains]"
                End If

            ElseIf BackEndDatabase = 1 Then
                If EnumerationMode = 0 Then
                    strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                Else
                    strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]"
                End If
            End If
            ' When the domain table already has rows, nothing is enumerated and blnSuccess stays
            ' False, so callers get False even though data exists.
            If HasData(strSQL, strDatabasePathName) = False Then
                m_objDirInfo = CreateObject("HyperVSuiteSupport.ARKInfo")
                m_objDirInfo.ErrorLogFileName = CurrentPath("ARKWEHyperVErrorLog.Log", True)
                If BackEndDatabase = 0 Then
                    m_objDirInfo.IsMDB = True
                ElseIf BackEndDatabase = 1 Then
                    m_objDirInfo.IsMDB = False
                    If EnumerationMode = 0 Then
                        ' The WHERE 1=2 recordset is empty but updatable and is handed to the COM
                        ' object as rsSQLConnct; if it cannot be opened, Exit Function returns
                        ' False and skips the cleanup block.
                        If GetSQLRecordSet(varCn, varRs, GetSQLDBName, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2") = False Then
                            Exit Function
                        End If

                        m_objDirInfo.rsSQLConnct = varRs

                    End If
                End If
                If EnumerationMode = 0 Then
                    ' Only mode 0 uses the COM object's GetDomainList; in the other mode the
                    ' object is set up but enumeration runs through
                    ' ShowStatusForDomainEnumeration.
                    Call m_objDirInfo.GetDomainList(strDatabasePathName)
                Else
                    ShowStatusForDomainEnumeration()
                End If
                If BackEndDatabase = 1 Then
                    If EnumerationMode = 0 Then
                        ' On success the SQL recordset and connection are closed here, which is
                        ' why the cleanup block closes them only when blnSuccess is False.
                        CloseRecordsetEx(varRs)
                        CloseDBConnectionEx(varCn)
                    End If
                End If
                blnSuccess = True

            End If
        End If

ErrorHandler:   '/ exit point of the function 
        ' Resume Next stops a failing close from jumping back into ErrorTrap, so the cleanup runs
        ' once and the function returns blnSuccess.
        On Error Resume Next
        If blnSuccess = False AndAlso Not varRs Is Nothing Then CloseRecordsetEx(varRs)
        If blnSuccess = False AndAlso Not varCn Is Nothing Then CloseDBConnectionEx(varCn)
        m_objDirInfo = Nothing
        GetDomainList = blnSuccess
        Exit Function
        '/  error occurs, so trap error
ErrorTrap:
        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetDomainList")
        Resume ErrorHandler

    End Function
    ''' <summary>
    ''' Pulls the server name out of a path that starts with two backslashes; example:
    ''' "\\SRV01\share" returns True with strComputerName = "SRV01".
    ''' </summary>
    Public Function GetComputerNameFromUncPath(ByVal strUncpath As String, ByRef strComputerName As String) As Boolean
        '  PURPOSE :   to convert the fully qualified computer name to construct its pure name

        '  PARAMS  :   strUNCPath          fully   qualified   computer      name

        '              strComputerName     the     pure     computer   name
        '//To identity the computername in UNC

        On Error GoTo ErrorTrap

        GetComputerNameFromUncPath = False

        ' InStr returns an Integer; a position above 32767 overflows this Short, and the error
        ' path returns False.
        Dim nPos As Short
        ' The search starts at character 3 to skip the leading "\\"; in "\\SRV01\share" it finds
        ' position 8, so Mid takes 8 - 3 = 5 characters.
        nPos = InStr(3, strUncpath, "\")
        ' Without a separator after the server name, as in "\\SRV01", the result is False and
        ' strComputerName is left unchanged; a path like "\\\x" gives position 3 and returns True
        ' with an empty name.
        If nPos > 0 Then
            strComputerName = Mid(strUncpath, 3, nPos - 3)
            GetComputerNameFromUncPath = True

        End If

ErrorHandler:   '/ exit point of the function 
        Exit Function
        '/  error occurs, so trap error
ErrorTrap:
        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetServerNameFromUncPath")
        GetComputerNameFromUncPath = False


        Resume ErrorHandler
    End Function
    ''' <summary>
    ''' Trim$ turns Nothing into an empty string, so Nothing, "" and whitespace-only strings all
    ''' count as empty.
    ''' </summary>
    Public Function ISEmpty(ByVal strName As String) As Boolean

        If Trim$(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If
    End Function

    ''' <summary>
    ''' Returns the text in lower or upper case, or after a round trip through a byte encoding,
    ''' depending on the requested conversion.
    ''' </summary>
    Private Function ConvertText(ByVal strText As String, ByVal enmConversion As ConversionEnum) As String
        Dim objUnicodeEncoding As System.Text.Encoding
        Dim objAnsiEncoding As System.Text.Encoding
        Dim bytSource() As Byte
        Dim bytConverted() As Byte
        If (enmConversion = ConversionEnum.TOLowerCase) Then
            Return strText.ToLower
        ElseIf (enmConversion = ConversionEnum.ToUpperCase) Then
            Return strText.ToUpper
        ElseIf (enmConversion = ConversionEnum.ToUnicode) Then
            objUnicodeEncoding = System.Text.Encoding.Unicode
            bytSource = objUnicodeEncoding.GetBytes(strText)
            ' Converting from Unicode to Unicode leaves the bytes as they are, so this branch
            ' returns text equal to the input.
            bytConverted = System.Text.Encoding.Convert(objUnicodeEncoding, System.Text.Encoding.Unicode, bytSource)
            Return System.Text.Encoding.Unicode.GetString(bytConverted)
        ElseIf (enmConversion = ConversionEnum.FromUniCode) Then
            ' The text goes through code page 1252 and back; characters that code page cannot
            ' encode come back as its replacement character.
            objAnsiEncoding = System.Text.Encoding.GetEncoding(1252)
            bytConverted = objAnsiEncoding.GetBytes(strText)
            Return objAnsiEncoding.GetString(bytConverted)
        Else
            ' Any other conversion value returns Nothing, so callers must handle a Nothing result.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads one property saved in the installer's state file beside the executable, falling back
    ''' to a fixed folder under the common application data folder.
    ''' </summary>
    Public Function RetrieveDataFromInstallState(ByVal propertyName As String) As String
        Dim strDataPath As String = String.Empty
        Dim strErrorMessage As String
        Dim strInstallStateFile As String
        Try
            strErrorMessage = String.Empty
            ' The fallback path is set first, so a missing property, as well as every failure
            ' path, returns this folder.
            strDataPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
            strInstallStateFile = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "ARKWE Installer.InstallState")
            If System.IO.File.Exists(strInstallStateFile) Then
                Dim objStream As System.IO.Stream = Nothing
                Dim blnFound As Boolean = False
                Dim objFormatter As System.Runtime.Serialization.Formatters.Soap.SoapFormatter = Nothing
                Dim htSavedState As System.Collections.Hashtable = Nothing
                Try
                    ' FileShare.None asks for sole access; if another process has the file open,
                    ' the constructor throws and the Catch returns the fallback path.
                    objStream = New System.IO.FileStream(strInstallStateFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
                    objFormatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
                    htSavedState = CType(objFormatter.Deserialize(objStream), System.Collections.Hashtable)
                    ' Only the nested saved states are searched; a key stored at the top level of
                    ' the hashtable is never read.
                    If ((htSavedState Is Nothing) = False) And htSavedState.ContainsKey("_reserved_nestedSavedStates") Then
                        Dim arrNestedStates() As System.Collections.IDictionary = CType(htSavedState.Item("_reserved_nestedSavedStates"), System.Collections.IDictionary())
                        If arrNestedStates IsNot Nothing Then
                            ' The first nested state that contains the property wins, and later
                            ' states are not checked.
                            For Each objNestedState As System.Collections.IDictionary In arrNestedStates
                                If objNestedState.Contains(propertyName) Then
                                    strDataPath = objNestedState.Item(propertyName).ToString()
                                    blnFound = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If blnFound = False Then
                        strErrorMessage = String.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", strInstallStateFile, propertyName)
                    End If
                    ' Returning from inside the Try still runs the Finally block, which closes the
                    ' stream; when the key was not found, the preset fallback path is returned.
                    Return strDataPath
                Catch ex As Exception
                    strErrorMessage = ex.Message
                    strDataPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
                Finally
                    If (objStream Is Nothing) = False Then
                        objStream.Flush()
                        objStream.Close()
                        objStream = Nothing
                    End If
                    objFormatter = Nothing
                    htSavedState = Nothing
                End Try
            Else
                strErrorMessage = String.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", strInstallStateFile)
                strDataPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
            End If
        Catch exOuter As Exception
            strErrorMessage = exOuter.Message
            strDataPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
        End Try
        Return strDataPath
    End Function

    ''' <summary>
    ''' Builds a SQL table name from GetSQLTablesName, the time stamp and a suffix chosen by report
    ''' name; for any other backend it returns an empty string.
    ''' </summary>
    Public Function GetSQLTablesPrefixName(ReportName As String, TimeStamp As String) As Object
        Dim strPrefixName As String = String.Empty, strTableSuffix As String = String.Empty
        Try
            strTableSuffix = String.Empty
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQLExpress Then
                Select Case ReportName
                    Case "NetworkConfigurations"
                        strTableSuffix = "VMNetConfig"
                    Case "Memory"
                        strTableSuffix = "VMMemConfig"
                    Case "CurrentStatus"
                        strTableSuffix = "VMCurrentStatus"
                    Case "IntegrationServices"
                        strTableSuffix = "VMIntegerationServicesInfo"
                    Case "HardDisk"
                        strTableSuffix = "VMHardDiskInfo"
                    Case "Snapshots"
                        strTableSuffix = "VMSnapshotsInfo"
                    Case "Networking"
                        strTableSuffix = "VMNetworkingStatus"
                    Case "Replication"
                        strTableSuffix = "VMReplicationInfo"
                    Case "Summary"
                        strTableSuffix = "VMSummaryInfo"
                    Case "Processor"
                        strTableSuffix = "VMProcessorInfo"
                    Case "EnvironmentInfos"
                        strTableSuffix = "SystemEnvironInfo"
                    Case "DVDDrive"
                        strTableSuffix = "VMDVDDriveInfo"
                    Case "Domains"
                        strTableSuffix = DOM_DB
                    Case "Enumerator"
                        strTableSuffix = ENUMERATOR_DB

                    ' An unknown report name gives an empty suffix, so the result is just the
                    ' tables name followed by the time stamp.
                    Case Else
                        strTableSuffix = String.Empty
                End Select
                ' A scheduled run replaces whatever suffix was chosen, unknown report names
                ' included, with "Info".
                If IsSchedule Then
                    strTableSuffix = "Info"
                End If
                ' Example: ReportName "Memory" with TimeStamp "T1" gives GetSQLTablesName() & "T1"
                ' & "VMMemConfig"; inside this branch the IIf test is always true.
                strPrefixName = ADConnectionManager.GetSQLTablesName() & TimeStamp & IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQLExpress, strTableSuffix, "")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetReportsSQLTablesPrefixName")
        End Try
        Return strPrefixName
    End Function

    ''' <summary>
    ''' Returns the Name property of the Msvm_ComputerSystem instance whose ElementName matches the
    ''' given name, or an empty string when none matches or the query fails.
    ''' </summary>
    Function VirtualMachineGUID(ByVal strVMName As String, ByVal msc As ManagementScope) As String
        VirtualMachineGUID = String.Empty
        Try
            ' Backslashes are escaped before quotes so the backslashes added for quotes are not
            ' doubled again; "O'Brien" becomes O\'Brien, and a Nothing name is searched as an
            ' empty string.
            Dim strQuery As String = "SELECT * FROM Msvm_ComputerSystem Where ElementName='" & If(strVMName, String.Empty).Replace("\", "\\").Replace("'", "\'") & "'"
            Dim objQuery As ObjectQuery = New ObjectQuery(strQuery)
            Dim objSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(msc, objQuery)
            Dim colResults As ManagementObjectCollection = objSearcher.Get
            ' If several instances match, the last one enumerated sets the result.
            For Each objVM As ManagementObject In colResults
                VirtualMachineGUID = objVM.GetPropertyValue("Name").ToString
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "VirtualMachineGUID")
        End Try
    End Function

    ''' <summary>
    ''' Runs the reverse lookup: it matches the Name property and returns ElementName, or an empty
    ''' string when nothing matches or an error is logged.
    ''' </summary>
    Function GetVirtualMachineNameFromGUID(ByVal GUID As String, ByVal msc As ManagementScope) As String
        GetVirtualMachineNameFromGUID = String.Empty
        Try
            Dim strQuery As String = "SELECT * FROM Msvm_ComputerSystem Where Name='" & If(GUID, String.Empty).Replace("\", "\\").Replace("'", "\'") & "'"
            Dim objQuery As ObjectQuery = New ObjectQuery(strQuery)
            Dim objSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(msc, objQuery)
            Dim colResults As ManagementObjectCollection = objSearcher.Get
            For Each objVM As ManagementObject In colResults
                GetVirtualMachineNameFromGUID = objVM.GetPropertyValue("ElementName").ToString
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetVirtualMachineNameFromGUID")
        End Try
    End Function

    ''' <summary>
    ''' Connects to the virtualization WMI namespace on a computer and returns the ElementName of
    ''' every Msvm_ComputerSystem instance except the host's own entry.
    ''' </summary>
    Public Function GetVMList(ByVal strComp As String, ByVal strUser As String, ByVal strPwd As String, Optional ByVal IsLocalCred As Boolean = False) As List(Of String)
        Dim objPath As ManagementPath = Nothing
        Dim lstVMNames As New List(Of String)
        Dim objScope As ManagementScope = Nothing
        Try
            Dim objConnOptions As New ConnectionOptions
            objConnOptions.Username = strUser
            objConnOptions.Password = strPwd
            ' WMI rejects explicit credentials on local connections, so for the local machine, or
            ' when IsLocalCred is set, the scope is built without ConnectionOptions and uses the
            ' current identity.
            If strComp = Environment.MachineName Or IsLocalCred Then
                Dim strOSVersion As String = GetWindowsVersion(strComp, strUser, strPwd)
                ' A version string starting with "6.0" or "6.1" selects root\virtualization; any
                ' other version selects root\virtualization\v2.
                If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                    objScope = New Management.ManagementScope("\\" & strComp & "\root\virtualization")
                Else
                    objScope = New Management.ManagementScope("\\" & strComp & "\root\virtualization\v2")
                End If
            Else
                Dim strOSVersion As String = GetWindowsVersion(strComp, strUser, strPwd)

                If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                    objPath = New ManagementPath("\\" & strComp & "\root\virtualization")
                Else
                    objPath = New ManagementPath("\\" & strComp & "\root\virtualization\v2")

                End If
                objScope = New Management.ManagementScope(objPath, objConnOptions)

            End If
            ' Connect throws when the host cannot be reached or refuses access; the Catch logs
            ' this and the empty list is returned.
            objScope.Connect()

            Dim objVMClass As New ManagementClass("Msvm_ComputerSystem")
            objVMClass.Scope = objScope
            Dim colVMs As ManagementObjectCollection = objVMClass.GetInstances()
            ' An empty collection returns at once; otherwise the loop enumerates a second
            ' GetInstances result, not colVMs.
            If colVMs.Count = 0 Then
                Return lstVMNames
            Else
                For Each objVM As ManagementObject In objVMClass.GetInstances()
                    ' The entry whose Caption is "Hosting Computer System" is skipped, so the list
                    ' contains only the other instances' ElementName values.
                    If Not (objVM("Caption") = "Hosting Computer System") Then

                        lstVMNames.Add(objVM("ElementName").ToString)
                    End If
                Next
            End If
        Catch ex As Exception
            ' The log entry holds the computer name and the message; names added before the error
            ' stay in the returned list.
            WriteToLog(Err.Number, strComp & Space(3) & ex.Message, "MGlob", "GetVMList")
        Finally
        End Try
        Return lstVMNames
    End Function

    ''' <summary>
    ''' Tests whether an ADO connection to the master database on the given server can be opened,
    ''' using Windows or SQL authentication.
    ''' </summary>
    Public Function CheckSQLExistence(ByVal strServerName As String, ByVal DatabaseName As String, Optional ByVal iAuthMode As Integer = 0, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing) As Boolean
        Dim ERRNUMBER As Integer
        Dim ERRDESC As String
        Dim strVersion As String = String.Empty
        Dim strServerversion As String = String.Empty
        Dim objSQLConnection As Object = Nothing
        CheckSQLExistence = False

        Try
            objSQLConnection = CreateObject("ADODB.Connection")
            If iAuthMode = 1 Then
                ' The builder quotes the user name and password, so a ';' or '=' inside them
                ' cannot add extra connection string keys.
                Dim objBuilder As New System.Data.Common.DbConnectionStringBuilder()
                objBuilder.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master"
                objBuilder("User ID") = strUserName
                objBuilder("Password") = strPassword
                objSQLConnection.ConnectionString = objBuilder.ConnectionString
            ElseIf iAuthMode = 0 Then
                objSQLConnection.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master;Integrated Security=SSPI"
            End If
            objSQLConnection.open()
            ' The result is set to True before Close; if Close throws, the Catch resets it to
            ' False.
            CheckSQLExistence = True
            objSQLConnection.Close()

        Catch ex As Exception
            ERRNUMBER = Err.Number
            ERRDESC = Err.Description
            CheckSQLExistence = False
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CheckSQLExistence")
            ' A failure also shows a modal message box, so the caller waits until the user
            ' dismisses it.
            MessageBox.Show("Error occured while opening connection " & Chr(13) & Chr(10) & ERRNUMBER & Chr(13) & Chr(10) & ERRDESC, MsgboxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Function

End Module
