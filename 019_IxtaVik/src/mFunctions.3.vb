' Helper routines for credentials, connections and remote queries, all reporting failure through a
' return value rather than by throwing. One routine registers domain credentials with a connection
' manager, and another probes a remote registry key. Paired routines open and close Jet OLE DB and
' SQL Server connections; the SQL pair reads the server name, authentication mode and credentials
' from shared ADConnectionManager state and leaves the connection open for the caller. ZapSQLTable
' deletes table rows through the mGlob connection helpers. The two WMI functions open root\cimv2
' through WMIOpenObjectEx, report problems as a two-element varErrorInfo array of number and
' message, and log errors through mGlob.WriteToLog.
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ARKWECommon
Imports System.Management
Partial Module mFunctions

#Region " Constants "


#End Region

#Region " Functions / Sub / Property "
    ' -- Last Updated: 03-June-2012
    Function AddUserContextInfoOfDomainToConnMGR(ByRef objConMGR As Object, _
                                                 ByVal strDomainName As String, _
                                                 ByVal strHostName As String, _
                                                 ByVal strAccount As String, _
                                                 ByVal strAuthInfo As String, _
                                                 ByVal ConnectionStatusValue As ConnectionStatusValues) As String

        ' --- Adds a connection object to the ADConnectinManager based on the passed credentials

        ' RETURNS:   Returns nothing if the connection information is already available in the connection manager, or returns the Connection ID if the connection information is successfully added to the connection manager

        Dim objAsInfo As Object
        Dim strConnID As String
        Dim strUserAccount As String

        ' The connection ID is simply the domain name, so two calls for the same domain produce
        ' the same ID. When objConMGR is Nothing the function returns Nothing without building
        ' anything.
        AddUserContextInfoOfDomainToConnMGR = Nothing

        If Not objConMGR Is Nothing Then

            strConnID = strDomainName
            strUserAccount = strAccount

            ' objAsInfo is typed Object, so SetInfo and the later AddConnection are late-bound and
            ' resolved only at run time.
            objAsInfo = New SELLETOCommon.ConnectAsInfo

            objAsInfo.SetInfo(ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionID, strConnID)
            objAsInfo.SetInfo(ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyDomainName, strDomainName)
            objAsInfo.SetInfo(ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyHostName, strHostName)
            objAsInfo.SetInfo(ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyUserName, strUserAccount)
            objAsInfo.SetInfo(ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyPassword, strAuthInfo)
            objAsInfo.SetInfo(ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyConnectionStatus, ConnectionStatusValue)

            ' The Boolean from AddConnection alone decides the result: the connection ID on
            ' success, Nothing otherwise.
            If objConMGR.AddConnection(objAsInfo) Then

                AddUserContextInfoOfDomainToConnMGR = strConnID

            Else
                AddUserContextInfoOfDomainToConnMGR = Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Trim of Nothing yields an empty string in Visual Basic, so a Nothing argument also counts as
    ''' empty.
    ''' </summary>
    Public Function ISEmpty(ByVal strName As String) As Boolean

        ' -- Checks whether the passed string is empty after trimming

        If Trim(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If

    End Function


    ''' <summary>
    ''' Opens HKEY_LOCAL_MACHINE on the named host and tries the path read-only. errorNumber is
    ''' written only when an exception occurs, so on success it keeps whatever value the caller
    ''' passed in.
    ''' </summary>
    Public Function IsRegistryAccessAllowed(ByVal strHostName As String, ByVal Registrypath As String, Optional ByRef errorNumber As Integer = 0) As Boolean

        ' -- please note that some keys may be present on XP but not available on 2003 server and vice versa (Please refer the MSDN , Windows Server 2003 page)

        'CHECKS and RETURNS whether the Specified Registry path exists or not
        'reurns not false if the registry path exists 
        'if registry path does not exist or if an error occurs, returns ' false 
        ', so BE CAREFUL WHILE POPULATING  LISTS USING THIS FUNCTION


        Dim objReg As Microsoft.Win32.RegistryKey = Nothing
        Dim objSubKey As Microsoft.Win32.RegistryKey = Nothing
        Dim ErrNum As Long
        Dim strErrDesc As String

        IsRegistryAccessAllowed = False

        'ACCESS REMOTE REGISTRY
        Try
            ' Unreachable hosts, denied access and similar failures surface here as exceptions.
            ' They are handled in the Catch block, where Err.Number is taken from the caught
            ' exception.
            objReg = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strHostName)
            ' OpenSubKey returns Nothing rather than throwing for a missing path, which gives False.
            objSubKey = objReg.OpenSubKey(Registrypath, False)
            IsRegistryAccessAllowed = Not objSubKey Is Nothing

            ' Exit Function inside Try still runs the Finally block, so both keys are closed on
            ' the success path too.
            Exit Function

        Catch Ex As Exception
            ErrNum = Err.Number
            errorNumber = Err.Number

            strErrDesc = Err.Description
            ' The code treats error number 5 as access denied and builds its own message naming
            ' the host. Every other error keeps the runtime description with the host name
            ' appended.
            If Err.Number = 5 Then
                strErrDesc = "Access is Denied for" & Space(1) & strHostName
            Else
                strErrDesc = strErrDesc & strHostName
            End If
            IsRegistryAccessAllowed = False
            mGlob.WriteToLog(ErrNum, strErrDesc, "DataCom-mFunctions", "IsRegistryAccessAllowed")
        Finally
            ' The subkey is closed before its base key. Both checks allow for either key never
            ' having been opened because the failure came earlier.
            If Not objSubKey Is Nothing Then objSubKey.Close()
            If Not objReg Is Nothing Then objReg.Close()
        End Try
    End Function


    ''' <summary>
    ''' DataSource is appended verbatim after the Jet 4.0 provider, e.g. "C:\Data\Inv.mdb" gives
    ''' "Provider = Microsoft.jet.oledb.4.0; data source = C:\Data\Inv.mdb". Failures are swallowed
    ''' without logging.
    ''' </summary>
    Function OpenOLEDBConnection(ByRef dbConnection As OleDbConnection, ByVal DataSource As String) As Boolean

        ' -- Opens an OLE DB database connection

        ' RETURNS:      True, if the DB is open
        '               False if exception has occured

        Const CONN_STRING As String = "Provider = Microsoft.jet.oledb.4.0; data source = "

        OpenOLEDBConnection = False

        Try

            ' The assignment happens before Open, so if Open throws, the caller's variable already
            ' holds a new connection that never opened.
            dbConnection = New OleDbConnection(CONN_STRING & DataSource)
            dbConnection.Open()
            OpenOLEDBConnection = True

        Catch ex As Exception

            OpenOLEDBConnection = False

        End Try

    End Function

    ''' <summary>
    ''' A connection that is Nothing or not open is treated as nothing to do and returns True. False
    ''' comes only from Close throwing.
    ''' </summary>
    Function CloseOLEDBConnection(ByRef dbConnection As OleDbConnection) As Boolean

        ' -- Closes the OLE DB Connection

        ' RETURNS:      True / False

        CloseOLEDBConnection = False

        Try

            If Not IsNothing(dbConnection) Then
                If dbConnection.State = Data.ConnectionState.Open Then
                    dbConnection.Close()
                End If
            End If

            CloseOLEDBConnection = True

        Catch ex As Exception

            CloseOLEDBConnection = False

        End Try

    End Function

    ''' <summary>
    ''' Builds the connection string from ADConnectionManager's current authentication mode and
    ''' server name. The connection is deliberately left open on success for later use by the
    ''' caller.
    ''' </summary>
    Function OpenSQLConnection(ByRef objConnectionObject As SqlConnection, _
                                      Optional ByVal strDatabaseName As String = "Master") As Boolean


        ' ---- But DB Authentication only -----
        ' -- Opens an SQL connection

        ' RETURNS:      True
        '               False, if any error occurs

        Dim strConnString As String = String.Empty

        OpenSQLConnection = False

        Try

            ' If the mode is neither SQL nor Windows authentication, strConnString stays empty.
            ' Open then throws, so the error is logged and False is returned.
            If (ADConnectionManager.CurrentAuthMode = mGlob.AuthenticationMode.SQLAuthentication) Then
                'DB Authentication
                Dim objBuilder As New SqlConnectionStringBuilder("Data Source=" & ADConnectionManager.SQLServerName & _
                                ";Initial Catalog=" & strDatabaseName)
                ' Credentials are set through the builder's properties, which quote special
                ' characters such as ';' in a password. If() turns a Nothing value into an empty
                ' string.
                objBuilder.UserID = If(ADConnectionManager.SQLServerUserName, "")
                objBuilder.Password = If(ADConnectionManager.SQLServerUserPassword, "")
                strConnString = objBuilder.ConnectionString

            ElseIf (ADConnectionManager.CurrentAuthMode = mGlob.AuthenticationMode.WindowsAuthentication) Then
                'Windows Authentication
                strConnString = "Data Source=" & ADConnectionManager.SQLServerName & _
                                ";Initial Catalog=" & strDatabaseName & _
                                ";Integrated Security=SSPI"

            End If

            objConnectionObject = New SqlConnection(strConnString)
            objConnectionObject.Open()

            OpenSQLConnection = True


        Catch ex As Exception

            mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "OpenSQLConnection")
            OpenSQLConnection = False


        Finally

            'Don't close the connection in no exception scenarios
            ' as the same connection is used in OpenDBTableEx function

        End Try

    End Function

    ''' <summary>
    ''' Returns True only if the connection was open and then closed; an already closed connection
    ''' returns False without a log entry. A Nothing argument makes the State check throw, which is
    ''' logged and gives False.
    ''' </summary>
    Function CloseSQLConnection(ByRef objConnectionObject As SqlConnection, _
    Optional ByVal SetNothing As Boolean = False) As Boolean

        ' -- Closes an SQL connection

        ' RETURNS:      True
        '               False, if an error occurs whilst closing the ODBC connection

        CloseSQLConnection = False

        Try

            If objConnectionObject.State = ConnectionState.Open Then

                objConnectionObject.Close()
                CloseSQLConnection = True
            End If

        Catch ex As Exception

            mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "CloseSQLConnection")
            CloseSQLConnection = False

        Finally
            ' Runs after both success and failure, so SetNothing always clears the caller's
            ' reference, even when closing failed.
            If SetNothing = True Then

                objConnectionObject = Nothing
            End If

        End Try

    End Function

 
    ''' <summary>
    ''' Deletes rows from a table, optionally filtered. The return value is True only when the
    ''' connection opened and the delete ran; an open failure or any exception leaves the default
    ''' False.
    ''' </summary>
    Public Function ZapSQLTable(ByVal Astr_TableName As String, _
                                ByVal Astr_DbName As String, _
                                Optional ByVal astrCondition As String = "") As Boolean
        Dim DbObject As Object = Nothing
        Dim strSQL As String = String.Empty

        Try
            If mGlob.OpenDBConnectionEx(DbObject, Astr_DbName) Then
                ' Table name and condition are inserted as given, e.g. ("Orders", db, "Qty=0")
                ' runs "Delete from Orders Where Qty=0", and an empty condition deletes every row.
                DbObject.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, _
                                                                    " Where " & astrCondition, _
                                                                    ""), Reflection.Missing.Value, CShort(OS_TYPE_WINDOWS_2008_SERVER))
                mGlob.CloseDBConnectionEx(DbObject)
                ZapSQLTable = True
            End If
            ' CloseConnection runs on the normal path even after CloseDBConnectionEx, and also
            ' when the open failed. The Catch block repeats both calls so an exception still
            ' releases the connection.
            mGlob.CloseConnection(DbObject)
        Catch Exep As Exception

            mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "ZapSQLTable")
            mGlob.CloseDBConnectionEx(DbObject)
            mGlob.CloseConnection(DbObject)
        End Try
    End Function

#End Region

#Region " Functions / Sub / Property (Private to Module) "

#End Region

#Region " Public Methods"

#Region " DBConnection "
    ''' <summary>
    ''' Declared without an As clause, so the result is an Object holding a Boolean. The server name
    ''' is always required; user name and password are required only when IsWindows is False.
    ''' </summary>
    Public Function IsValidDBInputs(ByVal Servername As String, _
                                    ByVal IsWindows As Boolean, _
                                    ByVal Username As String, _
                                    ByVal password As String)
        Dim bRet As Boolean = False
        Try
            If String.IsNullOrEmpty(Servername) Then Return bRet
            If Not IsWindows Then
                If String.IsNullOrEmpty(Username) Then Return bRet
                If String.IsNullOrEmpty(password) Then Return bRet
            End If
            bRet = True
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "IsValidDBInputs")
        End Try
        Return bRet
    End Function
#End Region

#Region " WMI Query "


    ''' <summary>
    ''' Optional ByRef arguments use their default values (-1, "-1" or -1.1) to mean "not
    ''' requested". A caller asks for a property by passing any other value, e.g. strSystemModel =
    ''' "". Requested properties are reset and then filled, and omitted ones come back untouched.
    ''' </summary>
    Public Function GetComputerSystemProperties(ByVal strTargetHostName As String, _
                                                ByVal strUserName As String, _
                                                ByVal strPassword As String, _
                                                ByRef varErrorInfo As Object, _
                                         Optional ByRef iNumberOfProcessors As Short = -1, _
                                         Optional ByRef strSystemManufacturer As String = "-1", _
                                         Optional ByRef strSystemModel As String = "-1", _
                                         Optional ByRef strSystemType As String = "-1", _
                                         Optional ByRef dblTotalPhysicalMemory As Double = -1.1, _
                                         Optional ByRef strCurrentlyLoggedonUser As String = "-1", _
                                         Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        ' Any error outside the per-property Resume Next block jumps to ErrHandler. The handler
        ' logs it, fills varErrorInfo with number and message, and returns False.
        On Error GoTo ErrHandler

        'Retreive Computer System properties
        'Default value of arguments that need to be retreived is -1, so that such properties need not be retreived

        'NumberOfProcessors:-1
        'SystemManufacturer:-1
        'SystemModel:-1
        'SystemType:-1
        'TotalPhysicalMemory:-1.1
        'UserName:-1

        Dim objWSResult As Object
        Dim objComputerSystemService As Object
        Dim objComputerSystem As Object
        Dim strMessage As String
        Dim ErrNumber As Integer

        objWSResult = Nothing

        GetComputerSystemProperties = False

        ' When WMIOpenObjectEx fails, this function does not touch varErrorInfo, so its content
        ' comes from that call. The result stays False.
        If WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWSResult, varErrorInfo) Then
            objComputerSystemService = objWSResult.ExecQuery("SELECT * FROM Win32_ComputerSystem")

            If Not objComputerSystemService Is Nothing Then

                ' An empty result set counts as failure, with error number -1 and a fixed message.
                If (objComputerSystemService.Count > 0) Then

                    For Each objComputerSystem In objComputerSystemService

                        ' blnCancelbtnClicked is ByVal and cannot change during the loop. When it
                        ' is True the first item exits the loop, and the function still returns
                        ' True with nothing filled.
                        If blnCancelbtnClicked = False Then
                            ' Resume Next isolates each property. A failed read is logged and the
                            ' argument keeps its reset value (-1 or Nothing) while the next
                            ' property is tried.
                            On Error Resume Next

                            If (iNumberOfProcessors <> -1) Then
                                Err.Clear()
                                iNumberOfProcessors = -1
                                If Not IsDBNull(objComputerSystem.NumberOfProcessors) Then
                                    iNumberOfProcessors = objComputerSystem.NumberOfProcessors
                                End If

                                If (Err.Number <> 0) Then

                                    mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties-Number Of Processors")

                                End If
                            End If

                            If (strSystemManufacturer <> "-1") Then
                                Err.Clear()
                                strSystemManufacturer = Nothing
                                If Not IsDBNull(objComputerSystem.Manufacturer) Then
                                    strSystemManufacturer = objComputerSystem.Manufacturer
                                End If

                                If (Err.Number <> 0) Then

                                    mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties-System Manufacturer")

                                End If
                            End If

                            If (strSystemType <> "-1") Then
                                Err.Clear()
                                strSystemType = Nothing
                                If Not IsDBNull(objComputerSystem.SystemType) Then
                                    strSystemType = objComputerSystem.SystemType
                                End If

                                If (Err.Number <> 0) Then

                                    mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties-System Type")

                                End If
                            End If

                            If (strSystemModel <> "-1") Then
                                Err.Clear()
                                strSystemModel = Nothing
                                If Not IsDBNull(objComputerSystem.Model) Then
                                    strSystemModel = objComputerSystem.Model
                                End If

                                If (Err.Number <> 0) Then

                                    mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties-System Model")

                                End If
                            End If

                            ' The exact comparison works because the default literal -1.1 is
                            ' passed through unchanged.
                            If (dblTotalPhysicalMemory <> -1.1) Then
                                Err.Clear()
                                ' The reset uses -1 rather than -1.1, so an unreadable memory
                                ' value comes back as -1.
                                dblTotalPhysicalMemory = -1
                                If Not IsDBNull(objComputerSystem.TotalPhysicalMemory) Then 'Already returned in bytes, to make it  in mb divide by 1048576
                                    ' For example, 8589934592 bytes divided by 1048576 (1024 ×
                                    ' 1024) gives 8192.
                                    dblTotalPhysicalMemory = (objComputerSystem.TotalPhysicalMemory / 1048576)
                                End If
                                If (Err.Number <> 0) Then

                                    mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties-Total Physical Memory")

                                End If
                            End If

                            If (strCurrentlyLoggedonUser <> "-1") Then
                                Err.Clear()

                                strCurrentlyLoggedonUser = Nothing
                                If Not IsDBNull(objComputerSystem.UserName) Then
                                    strCurrentlyLoggedonUser = objComputerSystem.UserName
                                End If

                                If (Err.Number <> 0) Then

                                    mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties - Currently Logged on User")

                                End If

                            End If
                            ' Restores the function-level handler so errors after the property
                            ' block go to ErrHandler again.
                            On Error GoTo ErrHandler


                        Else
                            Exit For
                        End If

                    Next

                    GetComputerSystemProperties = True

                Else
                    GetComputerSystemProperties = False
                    ReDim varErrorInfo(1)

                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Computer System Information available or WMI returned an error."
                End If

            End If
        End If

ExitHere:
        ' Both the normal path and Resume ExitHere from the handler end here. The WMI object
        ' references are released before returning.
        GetComputerSystemProperties = GetComputerSystemProperties
        objWSResult = Nothing
        objComputerSystem = Nothing
        objComputerSystemService = Nothing

        Exit Function

ErrHandler:
        ErrNumber = Err.Number
        strMessage = Err.Description

        mGlob.WriteToLog(ErrNumber, strMessage, "DataCom-mFunctions", "GetComputerSystemProperties")

        ' ReDim replaces whatever the caller passed with a new two-element array: index 0 holds
        ' the error number, index 1 the message.
        ReDim varErrorInfo(1)
        varErrorInfo(0) = ErrNumber
        varErrorInfo(1) = strMessage

        GetComputerSystemProperties = False
        Resume ExitHere

    End Function

    ''' <summary>
    ''' Although ByRef, strCurrentlyLoggedonUser is only read as the user to look for.
    ''' dtLogonSessionStartTime and strLogonServer are written only for a matching profile;
    ''' otherwise they keep the caller's values.
    ''' </summary>
    Public Function GetLogonSessionStartTimeForUser(ByVal strHostName As String, _
                                                    ByVal strUserName As String, _
                                                    ByVal strPassword As String, _
                                                    ByRef dtLogonSessionStartTime As System.DateTime, _
                                                    ByRef strCurrentlyLoggedonUser As String, _
                                                    ByRef strLogonServer As String, _
                                                    ByRef varErrorInfo As Object) As Boolean

        On Error GoTo ErrHandler

        Dim objWSResult As Object
        Dim objNetworkLoginProfileSrvc As Object
        Dim objNetworkLoginProfile As Object
        Dim strMessage As String
        Dim ErrNumber As Integer

        objWSResult = Nothing

        GetLogonSessionStartTimeForUser = False

        If WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, objWSResult, varErrorInfo) Then
            objNetworkLoginProfileSrvc = objWSResult.ExecQuery("SELECT * FROM Win32_NetworkLoginProfile")

            If Not objNetworkLoginProfileSrvc Is Nothing Then

                If (objNetworkLoginProfileSrvc.Count > 0) Then

                    For Each objNetworkLoginProfile In objNetworkLoginProfileSrvc

                        If Not IsDBNull(objNetworkLoginProfile.Name) Then
                            If LCase(objNetworkLoginProfile.Name) = LCase(Trim(strCurrentlyLoggedonUser)) Then
                                'Logon session of the intended user
                                If Not IsDBNull(objNetworkLoginProfile.LastLogon) Then
                                    ' LogonServer is read in the same block without a DBNull
                                    ' check. A DBNull value fails the String conversion, jumps to
                                    ' ErrHandler and returns False.
                                    dtLogonSessionStartTime = WMIDateToString(objNetworkLoginProfile.LastLogon)
                                    strLogonServer = objNetworkLoginProfile.LogonServer

                                End If
                            End If
                        End If


                    Next

                    ' True means the query returned profiles, not that a matching user was found.
                    GetLogonSessionStartTimeForUser = True

                Else
                    GetLogonSessionStartTimeForUser = False
                    ReDim varErrorInfo(1)

                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Login Profile information available or WMI returned an error."
                End If

            End If
        End If

ExitHere:
        GetLogonSessionStartTimeForUser = GetLogonSessionStartTimeForUser
        objWSResult = Nothing
        objNetworkLoginProfile = Nothing
        objNetworkLoginProfileSrvc = Nothing

        Exit Function

ErrHandler:
        ErrNumber = Err.Number
        strMessage = Err.Description

        mGlob.WriteToLog(ErrNumber, strMessage, "DataCom-mFunctions", "GetLogonSessionStartTimeForUser")

        ' On any handled error the caller receives the logged number and description in the same
        ' two-element layout as the -1 case above.
        ReDim varErrorInfo(1)
        varErrorInfo(0) = ErrNumber
        varErrorInfo(1) = strMessage

        GetLogonSessionStartTimeForUser = False
        Resume ExitHere

    End Function

#End Region
#End Region
End Module
