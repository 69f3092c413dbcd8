' WMI, LDAP, ping and service-status helpers for remote hosts, plus SQL helpers for deleting rows
' and filling a servers table, with errors routed to WriteToLog. IsHostAvailable opens a WMI
' connection through WMIOpenObjectEx, then runs a Win32_PingStatus query and uses Quotes to quote
' the host name. Most functions return a Boolean and pass extra detail back through ByRef
' parameters. The ByRef value is either a two-element array holding the error number and
' description, a status code, or a message.
Option Explicit On
Imports IxtaVik
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports System.Net.NetworkInformation
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Text
Imports System.Windows.Forms

Partial Module mFunctions

#Region "Public Constants"


#End Region

#Region "WMI  functions"

    ''' <summary>
    ''' Binds a WMI namespace via the scripting locator and returns False with error details in
    ''' varErrorInfo when the bind raises an error. Because On Error Resume Next is active, no
    ''' exception escapes, so every failure is detected by reading Err.Number after each step.
    ''' </summary>
    Public Function WMIOpenObjectEx(strHostName As String, strWMINameSpace As String,
                                  strUserName As String, strPassword As String,
                                  ByRef objBindedObjectReference As Object,
                                  ByRef varErrorInfo As Object) As Boolean
        On Error Resume Next
        Dim result As Boolean = True
        Dim lngError As Integer
        Dim objLocator As Object
        Dim strErrorDescription As String
        objLocator = CreateObject("WbemScripting.SWbemLocator")
        If objLocator IsNot Nothing Then
            Err.Clear()
            ' Credentials are passed only when both user name and password are non-empty;
            ' otherwise ConnectServer binds with the caller's own identity.
            If (Not String.IsNullOrEmpty(strUserName)) And (Not String.IsNullOrEmpty(strPassword)) Then
                objBindedObjectReference = objLocator.ConnectServer(strHostName,
                                                          strWMINameSpace,
                                                          strUserName, strPassword)
            Else
                objBindedObjectReference = objLocator.ConnectServer(strHostName,
                                                          strWMINameSpace)
            End If
            ' For this specific error the bind is retried with the host omitted and empty
            ' credentials, which connects to the local machine instead.
            If Err.Number = &H80041064 Then
                Err.Clear()
                objBindedObjectReference = objLocator.ConnectServer(, strWMINameSpace, "", "")
            End If
            ' varErrorInfo is filled only on failure, as element 0 = error number and element 1 =
            ' description; callers must not read it when True is returned.
            If Err.Number Then
                lngError = Err.Number
                strErrorDescription = Err.Description
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = lngError
                varErrorInfo(1) = strErrorDescription
                result = False
            End If
            ' The impersonation level is set on the bound services object before it is returned,
            ' so every query made through it uses that level.
            If objBindedObjectReference IsNot Nothing Then
                objBindedObjectReference.Security_.ImpersonationLevel = 3
            End If
        End If
        WMIOpenObjectEx = result
    End Function
    ''' <summary>
    ''' DirectoryEntry does not bind until a property is read, so reading Guid forces the LDAP bind
    ''' and proves the host and credentials work. Returns True only if that read yields a non-empty
    ''' GUID string.
    ''' </summary>
    Public Function OpenLDAPConnectionEx(strHostName As String,
                       strUserName As String, strPassword As String) As Boolean
        Dim Result As Boolean = False
        Try
            Using oDE As DirectoryEntry = _
                            New DirectoryEntry("LDAP://" + strHostName, strUserName,
                            strPassword)
            If oDE IsNot Nothing Then
                If oDE.Guid.ToString Is Nothing Then
                Else
                    If String.IsNullOrEmpty(oDE.Guid.ToString) = False Then
                        Result = True
                    End If
                End If
            End If
            End Using
        Catch ex As Exception
            ' Inside a Catch block the Err object carries the exception's HResult, so these two
            ' codes select a friendlier message box before the failure is logged.
            If Err.Number = &H80004005 Then
                MessageBox.Show("The specified domain does not exist. Specify a valid domain name.",
                    "SELLETO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf Err.Number = &H800704C3 Then
                MessageBox.Show("Logon failure : unknown username or bad password",
                    "SELLETO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(ex.Message, "SELLETO", MessageBoxButtons.OK,
                                 MessageBoxIcon.Information)
            End If
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions",
                    "OpenLDAPConnectionEx for domain=" & strHostName)
            Result = False
        End Try
        OpenLDAPConnectionEx = Result
    End Function

    ''' <summary>
    ''' Deletes every row of strTableName, or only those matching strCondition when it is non-empty;
    ''' strCondition is appended verbatim after WHERE. Returns False if the connection cannot be
    ''' opened or the delete raises an error.
    ''' </summary>
    Public Function Zap(strTableName As String, strDBName As String,
                        Optional strCondition As String = "") As Boolean

        ' error handler for the function
        On Error GoTo errHandler

        ' connection object
        Dim oConnection As Object = Nothing

        ' try to open connection
        If OpenConnection(oConnection, strDBName) Then
            ' connection successfully opened
            ' execute query
            oConnection.Execute("Delete from " & strTableName & _
                                IIf(Len(strCondition) > 0, " Where " & strCondition, ""), , CShort(OS_TYPE_WINDOWS_2008_SERVER))

            ' close connection
            CloseConnection(oConnection)

            ' return success
            Zap = True

            ' exit function
            Exit Function

        End If

        ' return failure
        Exit Function

errHandler:

        ' The connection is closed here as well, because the jump to this handler skips the
        ' CloseConnection on the success path.
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "Zap")
        CloseConnection(oConnection)

        ' return failure
        Zap = False
    End Function

    ''' <summary>
    ''' Pings strTargetHostName from the local machine through WMI's Win32_PingStatus class and
    ''' reports the raw status code in lngStatusCode.
    ''' </summary>
    Public Function IsHostAvailable(strTargetHostName As String,
                                    ByRef lngStatusCode As Integer,
                                    ByRef varErrorInfo As Object) As Boolean

        On Error GoTo errHandler
        Dim objWMIService As Object
        Dim column As Object
        Dim instance_ As Object
        Dim lNumber As Integer
        Dim strDescr As String
        objWMIService = Nothing
        ' -1 marks "no result yet"; it stays -1 if the WMI bind fails or the query returns no
        ' instances.
        lngStatusCode = -1
        If WMIOpenObjectEx(vbNullString, "root\cimv2", vbNullString,
                                vbNullString, objWMIService,
                                varErrorInfo) Then

            column = objWMIService.ExecQuery("SELECT * FROM Win32_PingStatus " _
                                        & "WHERE Address = " & Quotes(strTargetHostName))
            ' If several instances come back, the last one's status code wins.
            For Each instance_ In column
                If Not IsDBNull(instance_.StatusCode) Then
                    lngStatusCode = instance_.StatusCode
                Else
                    'If value is null suppose a wrong host name format, thus assign a corresponding value
                    lngStatusCode = 11003 '11003 - Invalid DNS name 
                End If
            Next
            ' True means a ping status was obtained, not that the host answered: a code such as
            ' 11003 still returns True, so callers must check lngStatusCode for 0.
            If lngStatusCode >= 0 Then
                IsHostAvailable = True
            End If
        End If
exitHandler:
        objWMIService = Nothing
        column = Nothing
        Exit Function


errHandler:
        lNumber = Err.Number
        strDescr = Err.Description
        WriteToLog(lNumber, strDescr, "DataCom-mFunctions",
                "IsHostAvailable")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lNumber
        varErrorInfo(1) = strDescr
        IsHostAvailable = False
        Resume exitHandler

    End Function
    ''' <summary>
    ''' Sends one ICMP echo with a 2000 ms timeout and returns True only for IPStatus.Success;
    ''' replyStatus is left unchanged if Send throws, for example on an unresolvable name.
    ''' </summary>
    Public Function IsHostPinging(strHostName As String, ByRef replyStatus As Long) As Boolean
        Dim result As Boolean = False
        Dim ping As Ping
        Dim options As PingOptions
        Dim reply As PingReply
        ping = New Ping
        options = New PingOptions()
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes("Data Buffer")
        reply = Nothing
        Try
            options.DontFragment = True
            reply = ping.Send(strHostName, 2000, data, options)

            If reply.Status = IPStatus.Success Then
                result = True
            End If
            ' The IPStatus enum value is stored as its numeric code, so a timeout or unreachable
            ' result is still reported to the caller.
            replyStatus = reply.Status
        Catch ex As Exception
            WriteToLog(Err.Number, strHostName & Space(3) & Err.Description,
                    "DataCom-mFunctions", "IsHostPinging")
        Finally
            ping.Dispose()
            ping = Nothing
            options = Nothing

        End Try
        IsHostPinging = result
    End Function

    ''' <summary>
    ''' Returns True only if the named service on strHostName reports Running. strErrorMessage is
    ''' set only when an exception occurs, so a stopped service returns False with the message
    ''' untouched.
    ''' </summary>
    Public Function IsServiceRunning(strHostName As String, strServiceName As String,
       ByRef strErrorMessage As String, Optional strUserName As String = "",
       Optional strPassword As String = "") As Boolean
        Dim lngSessionsPtr As Integer
        Dim result As Boolean
        Try
            ' An authenticated session to the host is opened only when both credentials are given;
            ' the Finally block repeats the same test so the session is removed exactly when it
            ' was created.
            If Not String.IsNullOrEmpty(strPassword) AndAlso
            (Not String.IsNullOrEmpty(strUserName)) Then
                Utilities.EstablishSession(strHostName, strUserName, strPassword, lngSessionsPtr, 0L)
            End If
            Using sController As ServiceController =
                New ServiceController(strServiceName, strHostName)
                If sController.Status = ServiceControllerStatus.Running Then
                    result = True
                End If
            End Using
        Catch ex As Exception
            strErrorMessage = ex.Message
            result = False
        Finally
            If Not String.IsNullOrEmpty(strPassword) AndAlso
            (Not String.IsNullOrEmpty(strUserName)) Then
                Utilities.RemoveSession(strHostName, lngSessionsPtr)
            End If
        End Try
        IsServiceRunning = result
    End Function

    ''' <summary>
    ''' Wraps a value in single quotes for SQL and doubles embedded quotes, e.g. it's becomes
    ''' 'it''s'.
    ''' </summary>
    Public Function Quotes(varData As Object) As String
        ' returns: string with quotes
        ' description: adds quotes to the string and replaces ' with ''
        Quotes = "'" & Replace(CStr(varData), "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Fills the servers table for a domain only when no row for that domain exists yet, so
    ''' repeated calls do not duplicate the list. Returns False only if an error is raised.
    ''' </summary>
    Public Function GetComputersInDomain(strDomainName As String,
            strDatabaseName As String, ReportName As String, TimeStamp As String) As Boolean
        'Purpose : Gets list of all serves in the network and store in Database
        On Error GoTo ErrHandler
        Dim strSQL As String = String.Empty


        Dim sTable As Object = Nothing
        Dim oConnection As Object = Nothing


        Dim servers As Object = Nothing
        Dim oServersTable As Object = Nothing
        Dim dataExists As Boolean = False
        Dim populationNeeded As Boolean = False
        GetComputersInDomain = True
        ' BackEndDatabase 0 uses the plain table name; 1 uses a table name prefixed per report and
        ' timestamp. Any other value leaves strSQL empty.
        If ADConnectionManager.BackEndDatabase = 0 Then
            strSQL = "Select * from [tblServers]"
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            strSQL = "Select * from [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblServers]"
        End If

        Dim checkIfRecordsExistsQuery As String = strSQL & " where DomainName=" & Quotes(strDomainName)
        ' For backend 0 the caller's database name is used; otherwise the SQL database name comes
        ' from ADConnectionManager.
        Dim SQLDBName As String = IIf(ADConnectionManager.BackEndDatabase = 0,
            strDatabaseName, ADConnectionManager.GetSQLDBName())

        If HasData(checkIfRecordsExistsQuery, SQLDBName) = False Then
            Utilities.GetComputersInDomain(strDomainName, strDatabaseName, strSQL)
        End If
ExitHandler:
        Exit Function

ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mfunctions", "GetComputersInDomain")
        GetComputersInDomain = False
        Resume ExitHandler

    End Function

    ''' <summary>
    ''' Parses a WMI datetime string laid out as yyyymmddHHMMSS into a Date. On any parse error it
    ''' logs and returns the fixed fallback date set in the handler.
    ''' </summary>
    Public Function WMIDateToString(dtmDate As Object) As Date
        On Error GoTo errHandler
        Dim strDate As String
        Dim strMonth As String
        Dim strDays As String
        Dim strYear As String
        Dim strHours As String
        Dim strMinutes As String
        Dim strSeconds As String
        Dim intMonth As Integer
        Dim dtmStart As Date
        ' Fixed character positions: 1-4 year, 5-6 month, 7-8 day, 9-10 hour, 11-12 minute, 13-14
        ' second; anything after position 14 is ignored.
        strMonth = Mid(dtmDate, 5, 2)
        strDate = Mid(dtmDate, 7, 2)
        strYear = Left(dtmDate, 4)
        strHours = Mid(dtmDate, 9, 2)
        strMinutes = Mid(dtmDate, 11, 2)
        strSeconds = Mid(dtmDate, 13, 2)
        ' A numeric month such as 04 is turned into its name (April), so CDate cannot swap day and
        ' month under a month-first culture.
        If ISEmpty(strMonth) = False Then
            If InStr(strMonth, "*") = 0 Then
                intMonth = CInt(strMonth)
                strMonth = MonthName(intMonth, False)
            End If
        End If
        ' Produces text shaped like day/MonthName/year hour:minute:second for CDate.
        strDate = strDate & "/" & strMonth & "/" & strYear & " " & strHours _
           & ":" & strMinutes & ":" & strSeconds
        ' WMI wildcard digits written as * become 0. A wildcard month is left unconverted, becomes
        ' 00, and makes CDate fail into the error handler.
        strDate = Replace(strDate, "*", "0")
        dtmStart = CDate(strDate)
        strDate = FormatDateTime(dtmStart, vbGeneralDate)
exitHandler:
        WMIDateToString = dtmStart
        Exit Function
errHandler:
        dtmStart = #1/1/1601#
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions",
                    "WMIDateToString")
        Resume exitHandler

    End Function

#End Region

End Module
