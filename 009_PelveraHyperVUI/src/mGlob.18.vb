' Shared enumerations for the database back end and ADO recordset options, Active Directory
' discovery of computers, saving of the discovered computers, and a wrapper over the Windows
' Credential Manager. EnumerateComputersTreeNode returns a Dictionary mapping host name to "DC",
' "Member" or an empty string. SaveADComputerListToDB takes a dictionary of that shape and appends
' one row per entry. Every branch reads ADConnectionManager.BackEndDatabase to choose between
' late-bound ADODB objects for MDB and the Ex helpers for SQL, so that setting must stay fixed
' during a call. Errors are logged through WriteToLog and not rethrown.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text
Imports vb = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Devices
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Partial Module mGlob
    Public Enum ShowModules
        ShowAllModules = 0
        LicensedModulesonly = 1
    End Enum
    ''' <summary>
    ''' SQLAuthentication and SQLServerAuthentication share the value 1, so a comparison against
    ''' either name matches the same setting.
    ''' </summary>
    Public Enum AuthenticationMode
        WindowsAuthentication = 0
        SQLAuthentication = 1
        SQLServerAuthentication = 1
    End Enum

    Public Enum DatabaseOption
        MDB = 0
        SQL = 1
    End Enum
    ''' <summary>
    ''' Values follow the ADO lock-type constants, with short aliases that share the same numbers,
    ''' e.g. Optimistic and adLockOptimistic are both 3.
    ''' </summary>
    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
        [ReadOnly] = 1
        Pessimistic = 2
        Optimistic = 3
    End Enum
    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
        ForwardOnly = 0
        Dynamic = 2
    End Enum
    Public Enum TaskTypeEnum
        TaskTypeUnknown = -1
        TaskTypeStandard = 0
        TaskTypeBuiltin = 1
    End Enum
    ''' <summary>
    ''' adUseClient, adUseClientBatch and Client are all 3. Any of them passed to OpenRecordSet
    ''' gives the same client-side cursor.
    ''' </summary>
    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
        adUseClientBatch = 3
        Client = 3
    End Enum
    Partial Public Class GetDomainsData
        ''' <summary>
        ''' Appends one row per dictionary entry to the servers table of the chosen back end. It
        ''' does not check for rows already stored, so calling it twice with the same data adds the
        ''' rows twice.
        ''' </summary>
        Public Sub SaveADComputerListToDB(ByVal strDomainName As String, ByVal dcComputerItems As System.Collections.Generic.Dictionary(Of String, String))
            Dim cn As Object = Nothing 'ADODB.Connection
            Dim mrs As Object = Nothing    'ADODB.Recordset
            Dim ret As Boolean = False
            Dim RecordSetOpen As Boolean = False
            Try
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    cn = CreateObject("ADODB.Connection")
                    mrs = CreateObject("ADODB.Recordset")
                    ' The MDB database is located through CurrentPath with the file name
                    ' HyperVMain.lst.
                    ret = OpenConnection(cn, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    ret = OpenDBConnectionEx(cn, ADConnectionManager.GetSQLDBName)
                End If
                If ret = True Then
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        ' The condition 1=2 matches no rows, so the recordset opens empty and
                        ' serves only as a target for AddNew.
                        RecordSetOpen = OpenRecordSet(mrs, "Select * from [tblADServers] where 1=2", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        ' For SQL, the table name is the configured prefix from GetSQLTablesName
                        ' joined to MainDBtblADServers.
                        RecordSetOpen = OpenRecordsetEx(cn, mrs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where 1=2")
                    End If
                    If RecordSetOpen Then
                        Dim strDCName As String
                        Dim strType As String
                        For Each strDCName In dcComputerItems.Keys
                            strType = String.Empty
                            dcComputerItems.TryGetValue(strDCName, strType)
                            ' Entries whose key is an empty string are skipped. Their value is
                            ' looked up but not stored.
                            If Not String.IsNullOrEmpty(strDCName) Then
                                mrs.Addnew()
                                ' The domain column is named "Domain Name" in the MDB schema and
                                ' "DomainName" in the SQL schema. The host and type columns keep
                                ' the same names in both.
                                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                                    mrs("Domain Name") = strDomainName
                                Else
                                    mrs("DomainName") = strDomainName
                                End If
                                mrs("Host Name") = strDCName
                                mrs("Server Type") = strType
                                mrs.Update()
                            End If
                        Next strDCName
                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseRecordset(mrs, True)
                    Else
                        CloseRecordsetEx(mrs)
                    End If
                End If
                ' The connection is closed even when opening it returned False. The recordset is
                ' closed only inside the ret = True branch.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(cn)
                Else
                    CloseDBConnectionEx(cn)
                End If
            Catch exp As System.Exception
                ' After logging, both objects are closed here because the normal close calls above
                ' may have been skipped by the exception.
                WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "SaveADComputerListToDB")
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(mrs, True)
                    CloseConnection(cn)
                Else
                    CloseRecordsetEx(mrs)
                    CloseDBConnectionEx(cn)
                End If
            Finally
                If cn IsNot Nothing Then cn = Nothing
                If mrs IsNot Nothing Then mrs = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Searches the domain for computer objects and keeps those that are enabled, reachable (or
        ''' are DCs) and pass IsHostingComputerSystem. Failures for one computer are logged and the
        ''' loop goes on. A failure in binding or searching is logged and ends the search, returning
        ''' whatever has been collected so far.
        ''' </summary>
        Public Function EnumerateComputersTreeNode(ByVal strDomainName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLocalBinding As Boolean) As Dictionary(Of String, String)
            Dim domContext As System.DirectoryServices.ActiveDirectory.DirectoryContext
            Dim dnsDComputer As System.DirectoryServices.ActiveDirectory.DomainControllerCollection
            Dim calculateValue As Integer = 0
            Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
            Dim searcher As System.DirectoryServices.DirectorySearcher
            Dim entry As DirectoryEntry
            Dim results As SearchResultCollection
            Dim props As String()
            Dim result As SearchResult
            Dim property1 As ResultPropertyCollection
            Dim type As String = String.Empty
            Dim computerType As String = String.Empty
            Dim eachValue As String
            Dim dcComputerItems As New Dictionary(Of String, String)
            Dim dcName As String = String.Empty
            Dim calculateDC As Integer = 0
            Dim ObjComputerCount As Integer = 0
            Try
                Try
                    dcName = GetPDCName(strDomainName, UserName, Password, dcName)
                    If IsLocalBinding = False Then
                        If dcName <> String.Empty Then
                            If dcName <> String.Empty Then
                                ' GetPDCName may give the name with leading backslashes, e.g.
                                ' "\\DC01". Removing them and trimming leaves "DC01", which
                                ' DirectoryContext expects as a server name.
                                dcName = dcName.Replace("\\", "").Trim
                            End If
                            ' With IsLocalBinding False, the context binds to that server using
                            ' the supplied UserName and Password. The other branch binds with the
                            ' current process identity.
                            domContext = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, dcName, UserName, Password)
                        End If
                    Else
                        If dcName <> String.Empty Then
                            dcName = dcName.Replace("\\", "").Trim
                        End If
                        domContext = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, dcName)
                    End If
                    objDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(domContext)
                    entry = objDomain.GetDirectoryEntry
                    If Not entry Is Nothing AndAlso Not entry.Path = String.Empty Then
                        props = New String() {"useraccountcontrol", "name", "lastlogon", "pwdlastset"}
                        ' The filter returns every object whose category is computer. Only the
                        ' four listed attributes are loaded for each result.
                        searcher = New System.DirectoryServices.DirectorySearcher(entry, "(&(objectcategory=computer))", props)
                        results = searcher.FindAll
                        ObjComputerCount = results.Count
                        For Each result In results
                            type = String.Empty
                            computerType = String.Empty
                            property1 = result.Properties
                            ' If the attribute has more than one value, the last one wins. A
                            ' result with no value keeps the number left from the previous
                            ' computer.
                            For Each Value In property1("useraccountcontrol")
                                calculateValue = CInt(Value)
                                calculateDC = calculateValue
                            Next
                            ' Not has higher precedence than And, so this is (Not calculateDC) And
                            ' 2. It is nonzero only when the 2 bit is clear. For example, 4096
                            ' passes and is typed Member, while 4098 fails and the computer is
                            ' skipped.
                            If Not calculateDC And 2 Then
                                ' 67112960 is tested first, so a value with both of its bits is DC;
                                ' any other value with the 4096 bit set is Member.
                                ' 532480 is 524288 + 8192, so that test needs both bits. A value
                                ' matching none of the masks leaves type as an empty string.
                                If (calculateDC And 67112960) = 67112960 Then
                                    type = "DC"
                                ElseIf calculateDC And 4096 Then
                                    type = "Member"
                                ElseIf (calculateDC And 532480) = 532480 Then
                                    type = "DC"
                                ElseIf calculateDC And 8192 Then
                                    type = "DC"
                                End If
                                ' As with useraccountcontrol, the last value of the name attribute
                                ' is used as the host name.
                                For Each eachValue In property1("name")
                                    computerType = eachValue.ToString
                                Next
                                If Not String.IsNullOrEmpty(computerType) Then
                                    Try
                                        If Not String.IsNullOrEmpty(computerType) Then
                                            ' Or does not short-circuit, so IsComputerAvailable
                                            ' runs even when Ping succeeds. An exception from
                                            ' either call lands in the per-computer Catch below.
                                            If My.Computer.Network.Ping(computerType) = True Or ADConnectionManager.IsComputerAvailable(computerType) Then
                                                If IsHostingComputerSystem(computerType, UserName, Password, strDomainName, False) Then
                                                    ' Dictionary.Add throws on a name already present.
                                                    ' The Catch logs it, and the first entry is kept.
                                                    dcComputerItems.Add(computerType, type)
                                                End If
                                            Else
                                                ' An unreachable computer typed DC is still tested
                                                ' with IsHostingComputerSystem. An unreachable
                                                ' computer of any other type is only logged.
                                                If type = "DC" Then
                                                    If IsHostingComputerSystem(computerType, UserName, Password, strDomainName, False) Then
                                                        dcComputerItems.Add(computerType, type)
                                                    End If
                                                Else
                                                    WriteToLog(0, """" & computerType & """" & " is skipped because it is currently not availble in network.", "SELLETOHyperV-mMain", "EnumerateComputersTreeNode for domain=" & strDomainName)
                                                End If
                                            End If
                                        End If
                                    Catch ex1 As Exception
                                      WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "EnumerateComputersTreeNode for computer=" & computerType)
                                    End Try
                                End If
                            End If
                            ' The counter starts at results.Count and is raised once per result,
                            ' so it ends at twice the number of results found.
                            ObjComputerCount = ObjComputerCount + 1
                        Next
                    End If
                Catch ex3 As Exception
                    WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "EnumerateComputersTreeNode for domain=" & strDomainName)
                End Try
            Finally
                domContext = Nothing
                ' Disposing the result collection, searcher and entry releases the directory
                ' handles. Each is checked for Nothing because an early exception may leave them
                ' unassigned.
                If results IsNot Nothing Then results.Dispose()
                results = Nothing
                objDomain = Nothing
                If searcher IsNot Nothing Then searcher.Dispose()
                If entry IsNot Nothing Then entry.Dispose()
                entry = Nothing
                searcher = Nothing
            End Try
            ' Returns an empty dictionary when binding or searching failed before any computer was
            ' added.
            Return dcComputerItems
        End Function
    End Class
    Public Class StoreCredentials

        ' Determines how the credential is to be persisted
        Friend Enum CredentialPersistence As UInt32
            Session = 1
            LocalMachine
            Enterprise
        End Enum

        ' Advanced API call
        Public Enum CredentialType As Integer
            Generic = 1
            DomainPassword
            DomainCertificate
            DomainVisiblePassword
            GenericCertificate
            DomainExtended
            Maximum
            ''' <summary>
            ''' Maximum is 7, so MaximumEx is 1007.
            ''' </summary>
            MaximumEx = Maximum + 1000
        End Enum

        ''' <summary>
        ''' Sequential Unicode layout matches the Win32 CREDENTIALW structure that CredWrite reads.
        ''' String fields are IntPtr so the caller allocates and frees their memory.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Public Structure CREDENTIALS
            Public Flags As System.UInt32
            Public Type As CredentialType
            Public TargetName As System.IntPtr
            Public Comment As System.IntPtr
            Public LastWritten As System.Runtime.InteropServices.ComTypes.FILETIME
            Public CredentialBlobSize As System.UInt32
            Public CredentialBlob As System.IntPtr
            Public Persist As System.UInt32
            Public AttributeCount As System.UInt32
            Public Attributes As System.IntPtr
            Public TargetAlias As System.IntPtr
            Public UserName As System.IntPtr
        End Structure
        'Stores the credential into the Windows Credentials Manager.
        'Call the WriteCredential function to store user credential.
        Public Function WriteCredential(ByVal applicationName As String,
                                        ByVal userName As String,
                                        ByVal secret As String,
                                        ByVal description As String) As Integer
            Try
                Dim byteArray As Byte() = System.Text.Encoding.Unicode.GetBytes(secret)
                ' The secret is measured in UTF-16 bytes, so 257 characters give 514 bytes. Going
                ' over 512 is only logged, and the write still goes ahead.
                If byteArray.Length > 512 Then
                    '********************************************
                    ' The secret message has exceeded 512 bytes. 
                    ' Refer to REMARKS section of CRED_MAX_CREDENTIAL_BLOB_SIZE 
                    ' in MSDN site.
                    '********************************************
                    WriteToLog(Err.Number, "The secret message has exceeded 512 bytes.", "MGlob-StoreCredentials", "WriteCredential")
                End If
                Dim credential As CREDENTIALS = New CREDENTIALS
                With credential
                    .AttributeCount = 0
                    .Attributes = IntPtr.Zero
                    .Comment = IntPtr.Zero
                    .TargetAlias = IntPtr.Zero
                    ' Indicates a standard password.
                    .Type = CredentialType.DomainPassword
                    ' Credential will persist across all Logons of the user, 
                    ' but it is not visible to other users who logon to the same computer.
                    .Persist = 3
                    ' The blob size counts the UTF-16 bytes without a terminator, so the null that
                    ' StringToCoTaskMemUni appends is not stored.
                    .CredentialBlobSize = CType(System.Text.Encoding.Unicode.GetBytes(secret).Length, UInteger)
                    .TargetName = Marshal.StringToCoTaskMemUni(applicationName)
                    .CredentialBlob = Marshal.StringToCoTaskMemUni(secret)
                    ' A Nothing userName falls back to the account name of the current process.
                    .UserName = Marshal.StringToCoTaskMemUni(If(userName IsNot Nothing, userName, System.Environment.UserName))
                End With
                ' Write the info into the CredMan storage.
                Dim written As Boolean = CredWrite(credential, 0)
                ' The error code is read straight after CredWrite, before the frees below, so it
                ' still belongs to CredWrite.
                Dim lastError As Integer = Marshal.GetLastWin32Error()
                Marshal.FreeCoTaskMem(credential.TargetName)
                ' The secret buffer is zeroed before it is freed, so the plain text does not
                ' remain in unmanaged memory. The other two buffers are simply freed.
                Marshal.ZeroFreeCoTaskMemUnicode(credential.CredentialBlob)
                Marshal.FreeCoTaskMem(credential.UserName)

                If written Then
                    Return 0
                Else
                    WriteToLog(Err.Number, "CredWrite failed with the error code " & lastError, "MGlob-StoreCredentials", "WriteCredential")
                    Return lastError
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "MGlob-StoreCredentials", "WriteCredential")
                Return Marshal.GetHRForException(ex)
            End Try
        End Function
        ''' <summary>
        ''' Fills credentialPtr with a credential allocated by the system. That memory is released
        ''' with CredFree.
        ''' </summary>
        <DllImport("Advapi32.dll",
           EntryPoint:="CredReadW",
           CharSet:=CharSet.Unicode,
           SetLastError:=True)>
        Public Shared Function CredRead(target As String, type As StoreCredentials.CredentialType, reservedFlag As Integer, ByRef credentialPtr As IntPtr) As Boolean
        End Function

        <DllImport("Advapi32.dll",
            EntryPoint:="CredWriteW",
            CharSet:=CharSet.Unicode,
            SetLastError:=True)>
        Public Shared Function CredWrite(<[In]> ByRef userCredential As StoreCredentials.CREDENTIALS, <[In]> flags As UInt32) As Boolean
        End Function

        ''' <summary>
        ''' Returns an array of credential pointers matching the filter, with its length in count.
        ''' The array is released with CredFree.
        ''' </summary>
        <DllImport("advapi32",
            EntryPoint:="CredEnumerate",
            CharSet:=CharSet.Unicode,
            SetLastError:=True)>
        Public Shared Function CredEnumerate(filter As String, flag As Int32, ByRef count As Int32, ByRef pCredentials As IntPtr) As Boolean
        End Function

        <DllImport("Advapi32.dll", EntryPoint:="CredFree", SetLastError:=True)>
        Public Shared Function CredFree(<[In]> cred As IntPtr) As Boolean
        End Function
    End Class
End Module
