' Records report collection status and error rows in a report database, and appends errors to a
' text log file. ADConnectionManager.BackEndDatabase selects the store: 0 means a local report
' database, and 1 means a SQL database whose table names carry a prefix built from the report name
' and time stamp. Most other methods read Hyper-V data over WMI. They pick root\virtualization
' when GetWindowsVersion returns a version starting with 6.0 or 6.1, and root\virtualization\v2
' otherwise, then resolve a VM to a GUID through mGlob.VirtualMachineGUID and query classes whose
' SystemName equals it. Guest DNS names and IP addresses are parsed from the XML items of the VM's
' key-value exchange component; logged-on users come from the named machine's cimv2 namespace. A
' final group turns an NTFS access rule into readable text: it expands generic bits, lists
' specific rights joined by '#', and matches that list against named categories.
Imports Hyper_V_Suite_Reporter_DataCom
Imports System.Text
Imports System.Management
Imports System.Net.NetworkInformation

Namespace Global.ARKWE_Hyper_V_reporter.DataCom
    ''' <summary>
    ''' The only module-level state is CLS_NAME, so calls depend on one another only through the
    ''' databases, the log file and the WMI scopes that methods open for themselves or receive from
    ''' the caller.
    ''' </summary>
    Module mfunctions

        ''' <summary>
        ''' Used for logging messages.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const CLS_NAME As String = "DataCom-mFunctions"
        ''' <summary>
        ''' Sets the collection status for given Report
        ''' </summary>
        ''' <param name="strResourceName">Name of the Resource to be Inserted in tblStatus</param>
        ''' <param name="strReportID">Report ID</param>
        ''' <param name="strReportName">Report Name</param>
        ''' <param name="strReportDBName">Report Database path</param>
        ''' <param name="strStatus">Report Status</param>
        ''' <remarks></remarks>
        Public Sub SetReportCollectionStatus(ByRef strResourceName As String, ByRef strReportID As String, ByRef strReportName As String, ByRef strReportDBName As String, ByRef strStatus As String, ReportName As String, TimeStamp As String, Optional strReportDate As String = Nothing)
            ' Unstructured error handling: a failure anywhere below jumps to ErrHandler1, which
            ' logs it and resumes at ErrHandler, so the connection cleanup runs whichever backend
            ' branch was executing.
            On Error GoTo ErrHandler1

            Dim objConAccess As Object = Nothing
            Dim strTableName As String = String.Empty
            Dim strSrc As String = String.Empty
            ' A late-bound ADODB connection that is handed to the open helper of the active
            ' backend; the same object is later given to the matching close helper.
            objConAccess = CreateObject("ADODB.Connection")
            strSrc = strResourceName

            ' Backend 0 inserts into a plain tblStatus table in the report database. Any other
            ' value takes the SQL path, where the table is named from
            ' GetSQLTablesPrefixName(ReportName, TimeStamp) followed by tblStatus.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                'Varify Database can be opened
                If Hyper_V_Suite_Common.mGlob.OpenConnection(objConAccess, strReportDBName) Then

                    '   --- table exists - append data
                    objConAccess.Execute("Insert into tblStatus ([Src], [ReportName], [ReportStatus],[ReportDate])" & _
                                        " Values(" & Hyper_V_Suite_Common.mGlob.Quotes(strSrc) & "," & Hyper_V_Suite_Common.mGlob.Quotes(strReportName) & "," & _
                                        Hyper_V_Suite_Common.mGlob.Quotes(strStatus) & "," & Hyper_V_Suite_Common.mGlob.Quotes(strReportDate) & ")", , CShort(128))

                    '  ----- close the database connection
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConAccess)

                End If

            Else
                'Check whether database exists or not

                If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConAccess, strReportDBName) Then
                    ' The same INSERT text is assembled here into strTableName and again inline in
                    ' the Execute call below, so a change to the columns or quoting has to be made
                    ' in both places.
                    strTableName = "Insert into [" & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblStatus] ([Src], [ReportName], [ReportStatus],[ReportDate])" & _
                                        " Values(" & Hyper_V_Suite_Common.mGlob.Quotes(strSrc) & "," & Hyper_V_Suite_Common.mGlob.Quotes(strReportName) & "," & _
                                        Hyper_V_Suite_Common.mGlob.Quotes(strStatus) & "," & Hyper_V_Suite_Common.mGlob.Quotes(strReportDate) & ")"
                    ' Only Src, ReportName, ReportStatus and ReportDate are written:
                    ' strResourceName fills Src, and strReportName, not strReportID, fills the
                    ' ReportName column. strReportDate is Nothing when omitted and is still passed
                    ' through mGlob.Quotes like the other values.
                    objConAccess.Execute("Insert into [" & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblStatus] ([Src], [ReportName], [ReportStatus],[ReportDate])" & _
                                       " Values(" & Hyper_V_Suite_Common.mGlob.Quotes(strSrc) & "," & Hyper_V_Suite_Common.mGlob.Quotes(strReportName) & "," & _
                                       Hyper_V_Suite_Common.mGlob.Quotes(strStatus) & "," & Hyper_V_Suite_Common.mGlob.Quotes(strReportDate) & ")", , CShort(128))
                    '  ----- close the database connection
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConAccess)
                End If
            End If

' Both paths reach this block: the normal flow falls through after the branches above, and
' ErrHandler1 resumes here. The helper is chosen by backend value 1 versus anything else, so on
' the normal path the close helper is called a second time on the same object.
ErrHandler:
            If objConAccess IsNot Nothing Then
                'close the connection
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConAccess)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConAccess)
                End If
            End If
            ' Exit Sub keeps the normal flow from running into ErrHandler1 and writing a log entry
            ' for an error that did not happen.
            Exit Sub
ErrHandler1:
            ' Err.Number and Err.Description are read before Resume, because Resume clears the Err
            ' object.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(SetReportCollectionStatus))
            Resume ErrHandler
        End Sub

        ''' <summary>
        ''' This function gets the computer's name available in the Domain and Inserts them in database
        ''' </summary>
        ''' <param name="strDomainName">Active Directory Domain name</param>
        ''' <param name="strDatabaseName">Database name for further processing </param>
        ''' <returns>Status</returns>
        ''' <remarks></remarks>
        Public Function GetComputersInDomain(ByVal strDomainName As String, ByVal strDatabaseName As String, ReportName As String, TimeStamp As String) As Boolean
            ' The result is always True: blnStatus starts True and no statement sets it to False,
            ' even after an error has been logged.
            On Error GoTo ErrHandler1

            Dim objConDB As Object = Nothing
            Dim objRsDB As Object = Nothing
            Dim blnIsServerOpen As Boolean = False
            Dim strQuery As String = String.Empty
            Dim objResult As Object = Nothing
            Dim objDB As Object = Nothing
            Dim blnIsDBOpen As Boolean = False
            Dim blnStatus As Boolean = True
            ' Chooses the server table for the backend: plain [tblServers] for 0 and a prefixed
            ' table for 1. Any other backend value leaves strQuery empty, so the HasData query
            ' below would consist of the WHERE clause alone.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                strQuery = "Select * from [tblServers]"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                strQuery = "Select * from [" & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblServers]"
            End If
            ' Single quotes in the domain name are doubled so the name stays inside the SQL
            ' literal; for example a'b.local becomes a''b.local. HasData receives the report
            ' database for backend 0 and the SQL database name from ADConnectionManager for any
            ' other value.
            If Hyper_V_Suite_Common.mGlob.HasData(strQuery & " where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, strDatabaseName, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName)) = False Then
                ' The domain is passed on only when no server row for it exists yet, so repeated
                ' calls for a stored domain do no further work. The base query without the WHERE
                ' clause is passed along with the database name.
                Utilities.GetComputersInDomain(strDomainName, strDatabaseName, strQuery)
            End If

' Reached both by fall-through and by Resume from ErrHandler1; returning here also keeps the
' normal path out of the logging block.
ErrHandler:
            Return blnStatus

ErrHandler1:
            ' Unlike the other methods, this one logs under the literal text mfunctions instead of
            ' CLS_NAME.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mfunctions", NameOf(GetComputersInDomain))
            Resume ErrHandler
        End Function
        ''' <summary>
        ''' Gets the count of records in the given recordset
        ''' </summary>
        ''' <param name="strTableName"></param>
        ''' <param name="strDatabase"></param>
        ''' <returns>No. of records in the given Recordset</returns>
        ''' <remarks></remarks>
        Public Function GetRecordCount(ByRef strTableName As String, ByRef strDatabase As String, ReportName As String, strCondition As String) As Integer
            ' Returns the COUNT(*) of the given table, optionally filtered. The result is 0 when
            ' the database cannot be opened, when the recordset is closed or empty, or when any
            ' statement fails.
            On Error GoTo ErrHandler1

            Dim objConDB As Object = Nothing
            Dim blnIsDBOpen As Boolean = False
            Dim objRecordSetCount As Object = Nothing
            Dim lngRecordCount As Integer
            ' The backend decides which open helper runs, and the Boolean it returns gates the
            ' query below.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                blnIsDBOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(objConDB, strDatabase)
            Else
                blnIsDBOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConDB, strDatabase)
                ' For the SQL backend a recordset object is created up front; Execute below
                ' replaces it whenever the connection opened.
                objRecordSetCount = CreateObject("ADODB.RecordSet")
            End If

            lngRecordCount = 0
            If blnIsDBOpen Then
                ' strTableName and strCondition are inserted verbatim, so the caller supplies any
                ' table prefix, brackets and quoting. Example: table tblServers with condition
                ' DomainName='a' runs Select count(*) as Field1 from tblServers Where
                ' DomainName='a'. An empty condition drops the Where clause entirely.
                objRecordSetCount = objConDB.Execute("Select count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
                If objRecordSetCount IsNot Nothing Then
                    ' A nonzero State means the recordset is open; EOF is checked before Field1 is
                    ' read, so an empty result leaves the count at 0.
                    If objRecordSetCount.State Then
                        If Not objRecordSetCount.EOF Then
                            lngRecordCount = objRecordSetCount("Field1").Value
                        End If
                        ' Only backend 0 closes the recordset and the connection inside this
                        ' block; for the SQL backend both are left to the cleanup after
                        ' ErrHandler.
                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                            ' ----- close the recordset
                            Hyper_V_Suite_Common.mGlob.CloseRecordset(objRecordSetCount)
                        End If
                    End If
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    ' ----- close the connection
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConDB)
                End If
            End If

            'close the connection
ErrHandler:
            ' Assigning the function name sets the return value before cleanup runs, so the count
            ' survives the close calls, and an error path returns the 0 set in ErrHandler1.
            GetRecordCount = lngRecordCount

            ' The connection is closed again through the backend's helper; for backend 0 this
            ' repeats the close done above, so the helpers are called twice on the normal path.
            If objConDB IsNot Nothing Then
                'close the connection
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConDB)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConDB)
                End If
            End If


            If objConDB IsNot Nothing Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    ' ----- close the recordset
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(objRecordSetCount)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSetCount)
                End If
            End If

            ' Keeps the normal flow from entering the logging block.
            Exit Function
ErrHandler1:
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetRecordCount))
            ' Reset so that the cleanup block returns 0 for a failed count rather than a value
            ' read before the failure.
            lngRecordCount = 0
            Resume ErrHandler
        End Function

        ''' <summary>
        ''' Scans the error information into the database
        ''' </summary>
        ''' <param name="strReportDBName">Report Database name</param>
        ''' <param name="strReportID">Report Name</param>
        ''' <param name="strErrorItemDesc">Error Item Decsription</param>
        ''' <param name="lngErrorNumber">Error Number</param>
        ''' <param name="strErrorMessage">Error Message</param>
        ''' <param name="strModuleName">Module in which Error Occured</param>
        ''' <param name="strFunctionName">Funciton in which error occured</param>
        ''' <remarks></remarks>
        Public Sub SetErrorInfo(ByVal strReportDBName As String, ByVal strHostName As String, ByVal strReportID As String, ByVal strErrorItemDesc As String, _
                                             ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, _
                                             ByVal strModuleName As String, ByVal strFunctionName As String, ReportName As String, TimeStamp As String)
            ' Records one error twice: first as a line in the text log through CreateLogEntries,
            ' then as a row in tblError, prefixed for the SQL backend. The file entry is written
            ' even when the database cannot be opened.
            On Error GoTo ErrHandler1

            Dim objConAccess As Object = Nothing
            Dim objRsAccess As Object = Nothing
            Dim blnIsDBOpen As Boolean = False
            Dim bNewRecordsetOpen As Boolean = False
            ' Module and function names reach only the file log; the database row written below
            ' has no columns for them.
            CreateLogEntries(strHostName, lngErrorNumber, strErrorMessage, strErrorItemDesc, strModuleName, strFunctionName)
            ' ----- open the database and recordset
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                blnIsDBOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(objConAccess, strReportDBName)
            Else
                blnIsDBOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConAccess, strReportDBName)
            End If

            If blnIsDBOpen Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    ' The condition 1=2 matches no rows, so the recordset opens empty but carries
                    ' the table's columns, which is all that AddNew needs. Backend 0 requests a
                    ' forward-only, optimistic, client-side recordset through OpenRecordSet; the
                    ' SQL backend uses OpenRecordsetEx.
                    bNewRecordsetOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objRsAccess, "Select * from [tblError] where 1=2", objConAccess, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                Else
                    bNewRecordsetOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConAccess, objRsAccess, "Select * from [" & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblError] where 1=2")
                End If
                If bNewRecordsetOpen Then
                    ' AddNew followed by Update writes exactly one row: strHostName fills Src,
                    ' strReportID fills ReportName, and the number, item description and message
                    ' fill their own columns.
                    objRsAccess.AddNew()
                    objRsAccess("Src") = strHostName
                    objRsAccess("ReportName") = strReportID
                    objRsAccess("ErrorNumber") = lngErrorNumber
                    objRsAccess("ErrorItemName") = strErrorItemDesc
                    objRsAccess("ErrorMessage") = strErrorMessage
                    objRsAccess.Update()
                    ' ------  close the recordset and the connection
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objRsAccess)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRsAccess)
                    End If
                End If
                ' The connection is closed here when it opened. The block after ErrHandler closes
                ' the recordset and the connection again through the same helpers.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConAccess)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConAccess)
                End If
            End If

' Reached by fall-through and by Resume; each object is closed only if it was ever assigned.
ErrHandler:
            If objRsAccess IsNot Nothing Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(objRsAccess)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRsAccess)
                End If
            End If
            If objConAccess IsNot Nothing Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objConAccess)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConAccess)
                End If
            End If
            Exit Sub
ErrHandler1:
            ' A failure in this method is written through WriteToLog only; SetErrorInfo is not
            ' called again for it.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(SetErrorInfo))
            Resume ErrHandler
        End Sub
        ''' <summary>
        ''' Appends an entry to the error log file
        ''' </summary>
        ''' <param name="source"></param>
        ''' <param name="errorlognumber"></param>
        ''' <param name="errormessage"></param>
        ''' <param name="errorname"></param>
        ''' <param name="modulename"></param>
        ''' <param name="functionname"></param>
        ''' <remarks></remarks>
        Private Sub CreateLogEntries(ByVal source As String, ByVal errorlognumber As Integer, ByVal errormessage As String, ByVal errorname As String, ByVal modulename As String, ByVal functionname As String)

            ' On Error Resume Next makes every step best-effort: if the log file cannot be opened
            ' or written, the entry is lost silently and nothing reaches the caller.
            On Error Resume Next
            Dim varReportName As Short
            Dim intFile As Short
            Dim blnIsHeaderRequired As Boolean

            ' Dir returns an empty string when no file matches. The attribute mask lets it also
            ' find a read-only, hidden or system log file, so the header is written only when the
            ' file does not exist yet.
            If Len(Dir(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log"), FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0 Then
                blnIsHeaderRequired = True

            Else
                blnIsHeaderRequired = False
            End If
            ' FreeFile supplies an unused file number. Append mode creates the file when it is
            ' missing and positions writes at its end.
            intFile = FreeFile()
            FileOpen(intFile, Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log"), OpenMode.Append)


            If blnIsHeaderRequired Then
                PrintLine(intFile, Space(24) & "Admin Report Kit for Windows Enterprise v9.0" & Space(1) & "Error Log")
                PrintLine(intFile, "-----------------------------------------------------------------------------------------------------------")
                PrintLine(intFile, "Copyright © 1999-2019 Northwind Labs Inc. All Rights Reserved.")
                PrintLine(intFile, "-----------------------------------------------------------------------------------------------------------")
            End If

            varReportName = 90 - Len(modulename & "-" & functionname & Space(8) & source)
            ' Print writes the invariant-culture general timestamp without a line break, so the
            ' PrintLine after it completes the same line. Example: module DataCom, function X,
            ' source HOST1 and number 5 give the timestamp, three spaces, DataCom-X, then HOST1,
            ' 5, the message and the item name separated by tabs.
            Print(intFile, Now.ToString("G", System.Globalization.CultureInfo.InvariantCulture))
            PrintLine(intFile, Space(3) & modulename & "-" & functionname & vbTab & source & vbTab & errorlognumber & vbTab & errormessage & vbTab & errorname)

            ' The file is closed after every entry, so no handle stays open between calls and each
            ' call reopens the file by path.
            FileClose(intFile)

        End Sub
        ''' <summary>
        ''' This method checks whether the vms are ready to ping
        ''' </summary>
        ''' <param name="strHostName">Host Name</param>
        ''' <param name="replyStatus">Replystatus</param>
        ''' <returns></returns>
        Public Function IsHostPinging(strHostName As String, ByRef replyStatus As Long) As Boolean
            ' Sends one ICMP echo and returns True only for IPStatus.Success; any other status, or
            ' an exception, returns False.
            Dim isAccessible As Boolean = False
            Dim pingServer As Ping = New Ping
            Dim pingOptns As PingOptions = New PingOptions
            ' The echo payload is the 11 ASCII bytes of this fixed text.
            Dim byteArr As Byte() = System.Text.Encoding.ASCII.GetBytes("Data Buffer")
            Dim reply As PingReply = Nothing
            Try
                pingOptns.DontFragment = True
                ' The timeout is 2000 milliseconds; a host that does not answer in time produces a
                ' reply with a non-success status instead of an exception.
                reply = pingServer.Send(strHostName, 2000, byteArr, pingOptns)
                If reply.Status = IPStatus.Success Then
                    isAccessible = True
                End If
                ' replyStatus receives the numeric IPStatus whenever Send returns. If Send throws,
                ' for example on a name that cannot be resolved, it keeps the caller's value.
                replyStatus = reply.Status
            Catch ex As Exception
                ' The host name is prefixed to the message so failures for different hosts can be
                ' told apart in the log.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, strHostName & Space(3) & Err.Description, CLS_NAME, NameOf(IsHostPinging))
            Finally
                pingServer.Dispose()
                pingServer = Nothing
                pingOptns = Nothing
            End Try
            Return isAccessible
        End Function

        ''' <summary>
        ''' Maps each VM display name (ElementName) to a state word, for the single VM named by
        ''' VMName or for every Msvm_ComputerSystem instance. A connection failure or an exception
        ''' returns whatever was collected so far, which may be an empty dictionary.
        ''' </summary>
        Public Function GetVMState(strComp As String, strUser As String, strPwd As String, strVersion As String, Optional VMName As String = "", Optional lstScheduleVMCollection As List(Of String) = Nothing) As Dictionary(Of String, String)
            Dim isConnectedtoVirtualSystem As Boolean
            Dim msc As Management.ManagementScope = Nothing
            Dim mpvT As ManagementPath = Nothing
            Dim GenState As String
            Dim vmState As New Dictionary(Of String, String)
            Try
                vmState = New Dictionary(Of String, String)
                ' strVersion comes from the caller. A version starting with 6.0 or 6.1 uses the
                ' older namespace; anything else, including an empty string, uses v2.
                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then

                    isConnectedtoVirtualSystem = EstablishVirtualConnection(strComp, strUser, strPwd, msc)
                Else
                    isConnectedtoVirtualSystem = EstablishVirtualV2Connection(strComp, strUser, strPwd, msc)
                End If
                ' When the connection fails, the empty dictionary is returned without running a
                ' query.
                If (isConnectedtoVirtualSystem) Then
                    Dim qry As ObjectQuery
                    If Not String.IsNullOrEmpty(VMName) Then
                        ' VMName is compared for equality with ElementName inside the WQL literal
                        ' exactly as it was given.
                        qry = New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & VMName & "'")
                    Else
                        qry = New ObjectQuery("SELECT * FROM Msvm_ComputerSystem")
                    End If

                    Dim search As New ManagementObjectSearcher(msc, qry)
                    Dim queryCollection As ManagementObjectCollection = search.Get()
                    For Each oManObject As ManagementObject In queryCollection
                        ' Turns EnabledState codes into the words below; an unlisted code gives an
                        ' empty string. Example: a VM that reports 32769 is stored as Saved.
                        Select Case oManObject("EnabledState").ToString
                            Case "2"
                                GenState = "Running"
                            Case "3"
                                GenState = "Turned off"
                            Case "4"
                                GenState = "Shutting Down"
                            Case "32768"
                                GenState = "Paused"
                            Case "32769"
                                GenState = "Saved"
                            Case "32770"
                                GenState = "Starting"
                            Case "32773"
                                GenState = "Saving"
                            Case "32774"
                                GenState = "Stopping"
                            Case "32776"
                                GenState = "Pausing"
                            Case "32777"
                                GenState = "Resuming"
                            Case Else
                                GenState = ""
                        End Select
                        ' Filter rules: no list, or an empty list, keeps every VM. A non-empty
                        ' list keeps only the names it contains, compared case-sensitively by
                        ' List.Contains.
                        If IsNothing(lstScheduleVMCollection) = False Then
                            If lstScheduleVMCollection.Count <> 0 Then
                                If lstScheduleVMCollection.Contains(oManObject("ElementName").ToString()) = True Then
                                    ' Dictionary.Add throws on a repeated ElementName. The
                                    ' exception ends the loop and is logged, and the entries added
                                    ' before it are still returned.
                                    vmState.Add(oManObject("ElementName").ToString(), GenState)
                                End If
                            Else
                                vmState.Add(oManObject("ElementName").ToString(), GenState)
                            End If
                        Else
                            vmState.Add(oManObject("ElementName").ToString(), GenState)
                        End If


                    Next
                End If

            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, strComp & Space(3) & ex.Message, CLS_NAME, NameOf(GetVMState))
            Finally

            End Try
            Return vmState
        End Function

        ''' <summary>
        ''' Connects straight to root\virtualization\v2 without a version check. It returns
        ''' NumberOfNumaNodes of the first VM whose ElementName equals strVMName, ignoring case; 0
        ''' means no match or a failure.
        ''' </summary>
        Public Function GetNumberofNUMAnodes(strHostName As String, strVMName As String, strUser As String, strPwd As String) As UShort
            Dim msc As ManagementScope = Nothing
            Dim mpvT As ManagementPath = Nothing
            Dim cScope As ConnectionOptions
            Dim numaNodes As UShort = 0
            Try
                cScope = New ConnectionOptions
                cScope.Username = strUser
                cScope.Password = strPwd
                ' Only a name equal to Environment.MachineName takes the scope without
                ' credentials. A fully qualified name or IP address of the same machine goes
                ' through the credentialed path.
                If strHostName = Environment.MachineName Then
                    msc = New Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                Else
                    mpvT = New Management.ManagementPath("\\" & strHostName & "\root\virtualization\v2")
                    msc = New Management.ManagementScope(mpvT, cScope)
                End If
                msc.Connect()
                Dim oClass As New ManagementClass("Msvm_ComputerSystem")
                oClass.Scope = msc
                ' GetInstances runs once here for the Count check and again for the loop, so the
                ' instances are enumerated twice.
                Dim objCol As ManagementObjectCollection = oClass.GetInstances()
                If objCol.Count <> 0 Then
                    For Each oObj As ManagementObject In oClass.GetInstances()
                        If String.Equals(oObj("ElementName").ToString, strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                            ' The WMI value is converted to UShort on assignment and returned at
                            ' once, so a later VM with the same name is never examined.
                            numaNodes = oObj("NumberOfNumaNodes")
                            Return numaNodes
                        End If
                    Next
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, strVMName & Space(3) & ex.Message, CLS_NAME, NameOf(GetNumberofNUMAnodes))
            Finally

            End Try
            Return numaNodes
        End Function

        ''' <summary>
        ''' Uses the same lookup as GetNumberofNUMAnodes but writes the raw ReplicationState value
        ''' as text, for example 1 rather than an enum name. The output is left untouched when no VM
        ''' matches or the connection fails.
        ''' </summary>
        Public Sub GetReplicationDetails(strHostName As String, strVMName As String, strUser As String, strPwd As String, ByRef ReplicationState As String)
            Dim msc As ManagementScope = Nothing
            Dim mpvT As ManagementPath = Nothing
            Dim cScope As ConnectionOptions
            Try
                cScope = New ConnectionOptions
                cScope.Username = strUser
                cScope.Password = strPwd
                If strHostName = Environment.MachineName Then
                    msc = New Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                Else
                    mpvT = New Management.ManagementPath("\\" & strHostName & "\root\virtualization\v2")
                    msc = New Management.ManagementScope(mpvT, cScope)
                End If
                msc.Connect()
                Dim oClass As New ManagementClass("Msvm_ComputerSystem")
                oClass.Scope = msc
                Dim objCol As ManagementObjectCollection = oClass.GetInstances()
                If objCol.Count <> 0 Then
                    For Each oObj As ManagementObject In oClass.GetInstances()
                        If String.Equals(oObj("ElementName").ToString, strVMName, StringComparison.InvariantCultureIgnoreCase) Then
                            ' Exit For stops at the first case-insensitive name match.
                            ReplicationState = oObj("ReplicationState").ToString
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, strVMName & Space(3) & ex.Message, CLS_NAME, NameOf(GetReplicationDetails))
            Finally

            End Try
        End Sub


        ''' <summary>
        ''' Fills the ByRef outputs from the VM's Msvm_Processor instances. Each instance overwrites
        ''' the earlier values, so with several virtual processors the last one enumerated wins; the
        ''' outputs keep their incoming values when the host or VM cannot be reached.
        ''' </summary>
        Public Sub GetVMProcessorInfo(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef Role As String, ByRef LoadPercentage As String, ByRef characteristics As String, ByRef ClockSpeed As String, ByRef strExternalBusClockSpeed As String)
            Dim msc As Management.ManagementScope = Nothing
            Dim isConnectedtoVirtualSystem As Boolean
            Dim GUID As String = String.Empty
            Try
                Dim version As String = String.Empty
                ' A separate cimv2 connection is made only to read the OS version. If that read
                ' fails the version is empty, and the v2 namespace is chosen below.
                version = GetWindowsVersion(strComp, strUser, strPwd)

                If version.StartsWith("6.0") Or version.StartsWith("6.1") Then

                    isConnectedtoVirtualSystem = EstablishVirtualConnection(strComp, strUser, strPwd, msc)
                Else
                    isConnectedtoVirtualSystem = EstablishVirtualV2Connection(strComp, strUser, strPwd, msc)
                End If
                If (isConnectedtoVirtualSystem) Then
                    ' mGlob.VirtualMachineGUID resolves the display name to the value that the
                    ' VM's device classes hold in SystemName; an empty result skips the query.
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        ' Processor instances are tied to the VM through SystemName equal to that
                        ' GUID.
                        Dim qry = New ObjectQuery("SELECT * FROM Msvm_Processor Where SystemName='" & GUID & "'")
                        Dim search As New ManagementObjectSearcher(msc, qry)
                        Dim queryCollection As ManagementObjectCollection = search.Get()
                        For Each oManObject As ManagementObject In queryCollection
                            Dim pLoad As UShort
                            Dim addressWidth As UShort
                            Dim clockSpd As UInteger
                            Dim ExternalBusClockSpeed As UInteger
                            ' Role is read without a null check; a missing value raises an
                            ' exception, which ends the method through the Catch.
                            Role = oManObject.GetPropertyValue("Role").ToString()

                            pLoad = oManObject.GetPropertyValue("LoadPercentage")
                            If Not IsNothing(pLoad) Then
                                LoadPercentage = pLoad.ToString()
                            End If
                            addressWidth = oManObject.GetPropertyValue("AddressWidth")
                            If Not IsNothing(addressWidth) Then
                                ' Example: an AddressWidth of 64 becomes 64 bit capable.
                                characteristics = addressWidth.ToString() & " bit capable"
                            End If
                            clockSpd = oManObject.GetPropertyValue("CurrentClockSpeed")
                            If Not IsNothing(clockSpd) Then
                                ' Example: a CurrentClockSpeed of 2400 becomes 2400 megahertz;
                                ' ExternalBusClockSpeed below uses the same suffix.
                                ClockSpeed = clockSpd.ToString() & " megahertz"
                            End If
                            ExternalBusClockSpeed = oManObject.GetPropertyValue("ExternalBusClockSpeed")
                            If Not IsNothing(ExternalBusClockSpeed) Then
                                strExternalBusClockSpeed = ExternalBusClockSpeed.ToString() & " megahertz"
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetVMProcessorInfo))
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Follows the same connection and GUID steps as GetVMProcessorInfo and reports only the
        ''' Status text. With several processors the last one enumerated wins, and Status is
        ''' unchanged when there is none.
        ''' </summary>
        Public Sub GetVMProcessorStatus(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef Status As String)
            Dim msc As Management.ManagementScope = Nothing
            Dim isConnectedtoVirtualSystem As Boolean
            Dim GUID As String = String.Empty
            Dim strVersion As String = String.Empty
            Try
                strVersion = GetWindowsVersion(strComp, strUser, strPwd)

                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then

                    isConnectedtoVirtualSystem = EstablishVirtualConnection(strComp, strUser, strPwd, msc)
                Else
                    isConnectedtoVirtualSystem = EstablishVirtualV2Connection(strComp, strUser, strPwd, msc)
                End If
                If (isConnectedtoVirtualSystem) Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        Dim qry = New ObjectQuery("SELECT * FROM Msvm_Processor Where SystemName='" & GUID & "'")
                        Dim search As New ManagementObjectSearcher(msc, qry)
                        Dim queryCollection As ManagementObjectCollection = search.Get()
                        For Each oManObject As ManagementObject In queryCollection
                            ' The Status of each processor overwrites the one before it.
                            Status = oManObject.GetPropertyValue("Status").ToString()
                        Next
                    End If
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetVMProcessorStatus))
            End Try
        End Sub
        ''' <summary>
        ''' Mirrors GetVMProcessorStatus for Msvm_Memory: Status ends as the Status of the last
        ''' memory instance found for the VM.
        ''' </summary>
        Public Sub GetVMMemoryStatus(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef Status As String)
            Dim msc As Management.ManagementScope = Nothing
            Dim isConnectedtoVirtualSystem As Boolean
            Dim GUID As String = String.Empty
            Dim strVersion As String = String.Empty
            Try
                strVersion = GetWindowsVersion(strComp, strUser, strPwd)
                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                    isConnectedtoVirtualSystem = EstablishVirtualConnection(strComp, strUser, strPwd, msc)
                Else
                    isConnectedtoVirtualSystem = EstablishVirtualV2Connection(strComp, strUser, strPwd, msc)
                End If
                If (isConnectedtoVirtualSystem) Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        Dim qry = New ObjectQuery("SELECT * FROM Msvm_Memory Where SystemName='" & GUID & "'")
                        Dim search As New ManagementObjectSearcher(msc, qry)
                        Dim queryCollection As ManagementObjectCollection = search.Get()
                        For Each oManObject As ManagementObject In queryCollection
                            Status = oManObject.GetPropertyValue("Status").ToString()
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Errors here are logged under the GetVMProcessorInfo name, so memory-status
                ' failures appear in the log with that label.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetVMProcessorInfo))
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Opens the older root\virtualization namespace and returns the scope's IsConnected.
        ''' Failures are logged and give False; msc is ByRef and may already hold a new, unconnected
        ''' scope when False is returned.
        ''' </summary>
        Public Function EstablishVirtualConnection(HostName As String, strUser As String, strPwd As String, ByRef msc As Management.ManagementScope) As Boolean
            Dim success As Boolean = False
            Dim mpvT As ManagementPath = Nothing

            Try
                Dim cScope As ConnectionOptions = New ConnectionOptions
                cScope.Username = strUser
                cScope.Password = strPwd
                ' For the local machine the '.' path is used without ConnectionOptions, so strUser
                ' and strPwd are not applied; every other host gets the credentials.
                If (HostName = Environment.MachineName) Then
                    msc = New Management.ManagementScope("\\.\root\virtualization")
                Else
                    mpvT = New Management.ManagementPath("\\" & HostName & "\root\virtualization")
                    msc = New Management.ManagementScope(mpvT, cScope)
                End If
                ' Connect throws when the host refuses the connection or rejects the credentials;
                ' the Catch logs the error and the method returns False.
                msc.Connect()
                If msc.IsConnected Then
                    success = True
                Else
                    success = False
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(EstablishVirtualConnection))

            End Try
            Return success
        End Function

        ''' <summary>
        ''' Method to Establish Virtual V2 Connection to the Host 
        ''' </summary>
        ''' <param name="HostName">Host Machine Name</param>
        ''' <param name="strUser">User Name to be used for Connection</param>
        ''' <param name="strPwd">Password for the Connection path</param>
        ''' <param name="msc">Returns Managemt Scope for Virtual Machine Namespace</param>
        ''' <returns>Returns True if the Connecten is successful else False</returns>
        ''' <remarks></remarks>
        Public Function EstablishVirtualV2Connection(HostName As String, strUser As String, strPwd As String, ByRef msc As Management.ManagementScope)
            ' Declared without an As clause, so the Boolean comes back boxed as Object; callers
            ' test it directly in If statements and assignments.
            Dim success As Boolean = False
            Dim mpvT As ManagementPath = Nothing

            Try

                Dim cScope As ConnectionOptions = New ConnectionOptions
                cScope.Username = strUser
                cScope.Password = strPwd
                ' Uses the same local and remote split as EstablishVirtualConnection, against
                ' root\virtualization\v2.
                If (HostName = Environment.MachineName) Then
                    msc = New Management.ManagementScope("\\.\root\virtualization\v2")
                Else
                    mpvT = New Management.ManagementPath("\\" & HostName & "\root\virtualization\v2")
                    msc = New Management.ManagementScope(mpvT, cScope)
                End If
                msc.Connect()
                If msc.IsConnected Then
                    success = True
                Else
                    success = False
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(EstablishVirtualV2Connection))

            End Try
            Return success
        End Function

        ''' <summary>
        ''' Get Virtual Machine DNS
        ''' </summary>
        ''' <param name="vmName">Virtual Machine Name</param>
        ''' <param name="strHostName">Host Name</param>
        ''' <param name="strUserName">User Name</param>
        ''' <param name="strPassword">Password</param>
        ''' <returns>Return the Virtual machine DNS as Sting</returns>
        ''' <remarks></remarks>
        Public Function GetVirtualSystemDNS(vmName As String, strHostName As String, strUserName As String, strPassword As String) As String
            ' Reads the guest's fully qualified domain name from the GuestIntrinsicExchangeItems
            ' of the VM's KVP exchange component. It returns an empty string when the host, the VM
            ' or the item cannot be found.
            Dim DNSString As String = String.Empty
            Dim objXml As Object
            Dim DNSData As Object
            Dim DNSList As Object
            Dim GUID As String = String.Empty
            Dim objDNSList As Object
            Dim strQueryCol As Object
            Dim useComponent As Object
            Dim vmSelectQueryRes As Management.ObjectQuery
            Dim vmSearch As Management.ManagementObjectSearcher
            Dim vmFetchCollection As Management.ManagementObjectCollection
            Dim msc As Management.ManagementScope
            Dim objEach As Management.ManagementObject
            Dim blnIsConnected As Boolean
            Dim strVersion As String = String.Empty
            Try
                ' One MSXML DOM is reused for every exchange item. Setting async to False makes
                ' loadXML finish before the XPath queries run.
                objXml = CreateObject("Microsoft.XMLDOM")
                objXml.async = False
                strVersion = GetWindowsVersion(strHostName, strUserName, strPassword)
                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                    blnIsConnected = EstablishVirtualConnection(strHostName, strUserName, strPassword, msc)
                Else
                    blnIsConnected = EstablishVirtualV2Connection(strHostName, strUserName, strPassword, msc)
                End If
                If blnIsConnected = True Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(vmName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        vmSelectQueryRes = New ObjectQuery("SELECT * FROM Msvm_KvpExchangeComponent Where SystemName='" & GUID & "'")
                        vmSearch = New ManagementObjectSearcher(msc, vmSelectQueryRes)
                        vmFetchCollection = vmSearch.Get()
                        For Each objEach In vmFetchCollection
                            ' GuestIntrinsicExchangeItems holds an array of XML strings. Each is
                            ' an INSTANCE element with Name and Data PROPERTY children, and each
                            ' is loaded into the DOM in turn.
                            DNSData = objEach("GuestIntrinsicExchangeItems")
                            For Each DNSList In DNSData
                                useComponent = DNSList
                                objXml.loadXML(useComponent)
                                ' First tests whether this item's Name VALUE is
                                ' FullyQualifiedDomainName; only then is the Data VALUE of the
                                ' same document read.
                                strQueryCol = "/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child:text() = 'FullyQualifiedDomainName']"
                                objDNSList = objXml.selectSingleNode(strQueryCol)
                                If Not objDNSList Is Nothing Then
                                    strQueryCol = "/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child:text()"
                                    objDNSList = objXml.selectSingleNode(strQueryCol)
                                    DNSString = objDNSList.Text
                                    ' Exit For leaves only the inner item loop. A further exchange
                                    ' component in the outer loop would still be read and could
                                    ' overwrite DNSString.
                                    Exit For
                                End If
                            Next
                        Next

                    End If
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetVirtualSystemDNS))
            End Try
            Return DNSString

        End Function

        ''' <summary>
        ''' Method to get Virtual Machine IP Address
        ''' </summary>
        ''' <param name="vmName">Virtual Machine name</param>
        ''' <param name="strHostName">Host Name</param>
        ''' <param name="strUserName">User name</param>
        ''' <param name="strPassword">Password</param>
        ''' <returns>Returns IP Address of the Virtual machine as String</returns>
        ''' <remarks></remarks>
        Public Function GetVMIPAddress(vmName As String, strHostName As String, strUserName As String, strPassword As String) As String
            ' Gathers every NetworkAddressIPv4 and NetworkAddressIPv6 item of the VM's KVP data
            ' into one comma-separated string, with an item's IPv4 text before its IPv6 text. It
            ' returns an empty string when nothing is found or the connection fails.
            Dim IPString As String = String.Empty
            Dim objXml As Object
            Dim IPData As Object
            Dim IPList As Object
            Dim GUID As String = String.Empty
            Dim objIPList As Object
            Dim strQueryCol As Object
            Dim useComponent As Object
            Dim vmSelectQueryRes As Management.ObjectQuery
            Dim vmSearch As Management.ManagementObjectSearcher
            Dim vmFetchCollection As Management.ManagementObjectCollection
            Dim msc As Management.ManagementScope
            Dim objEach As Management.ManagementObject
            Dim blnIsConnected As Boolean
            Dim strVersion As String
            Try
                objXml = CreateObject("Microsoft.XMLDOM")
                objXml.async = False
                strVersion = String.Empty
                strVersion = GetWindowsVersion(strHostName, strUserName, strPassword)
                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then

                    blnIsConnected = EstablishVirtualConnection(strHostName, strUserName, strPassword, msc)
                Else
                    blnIsConnected = EstablishVirtualV2Connection(strHostName, strUserName, strPassword, msc)
                End If
                If blnIsConnected = True Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(vmName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        vmSelectQueryRes = New ObjectQuery("SELECT * FROM Msvm_KvpExchangeComponent Where SystemName='" & GUID & "'")
                        vmSearch = New ManagementObjectSearcher(msc, vmSelectQueryRes)
                        vmFetchCollection = vmSearch.Get()
                        For Each objEach In vmFetchCollection
                            IPData = objEach("GuestIntrinsicExchangeItems")
                            For Each IPList In IPData
                                useComponent = IPList
                                objXml.loadXML(useComponent)
                                strQueryCol = "/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child:text() = 'NetworkAddressIPv4']"
                                objIPList = objXml.selectSingleNode(strQueryCol)
                                If Not objIPList Is Nothing Then
                                    strQueryCol = "/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child:text()"
                                    objIPList = objXml.selectSingleNode(strQueryCol)

                                    ' A separator is added only when text has already been
                                    ' collected and the new text is not blank. Example: after A
                                    ' has been collected, an item B gives A, B. Because And
                                    ' evaluates both sides, objIPList.Text is read even when
                                    ' IPString is empty.
                                    If Not String.IsNullOrWhiteSpace(IPString) And Not String.IsNullOrWhiteSpace(objIPList.Text) = True Then
                                        IPString = IPString & ", "
                                    End If
                                    ' Text equal to this fixed deprecation notice, compared
                                    ' ignoring case, is not appended, so a host that returns the
                                    ' notice instead of addresses adds no address text.
                                    If String.Equals(objIPList.Text, "The following Msvm_KvpExchangeDataItem.Name keys are deprecated: NetworkAddressIPv4, NetworkAddressIPv6, RDPAddressIPv4, and " & _
                                        "RDPAddressIPv6. Please configure guest IP addresses using Msvm_GuestNetworkAdapterConfiguration.", StringComparison.InvariantCultureIgnoreCase) = False Then
                                        IPString = IPString + objIPList.Text
                                    End If

                                End If
                                ' The IPv6 lookup runs on the same loaded item whether or not the
                                ' IPv4 lookup matched.
                                strQueryCol = "/INSTANCE/PROPERTY[@NAME='Name']/VALUE[child:text() = 'NetworkAddressIPv6']"
                                objIPList = objXml.selectSingleNode(strQueryCol)
                                If Not objIPList Is Nothing Then
                                    strQueryCol = "/INSTANCE/PROPERTY[@NAME='Data']/VALUE/child:text()"
                                    objIPList = objXml.selectSingleNode(strQueryCol)
                                    If Not String.IsNullOrWhiteSpace(IPString) And Not String.IsNullOrWhiteSpace(objIPList.Text) = True Then
                                        IPString = IPString & ", "
                                    End If
                                    If String.Equals(objIPList.Text, "The following Msvm_KvpExchangeDataItem.Name keys are deprecated: NetworkAddressIPv4, NetworkAddressIPv6, RDPAddressIPv4, and " & _
                                        "RDPAddressIPv6. Please configure guest IP addresses using Msvm_GuestNetworkAdapterConfiguration.", StringComparison.InvariantCultureIgnoreCase) = False Then
                                        IPString = IPString + objIPList.Text
                                    End If

                                End If

                            Next
                        Next

                    End If
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetVMIPAddress))
            End Try
            Return IPString

        End Function
        ''' <summary>
        ''' Function to obtain the virtual switch type of the corresponding switch name for the corresponding VM.
        ''' </summary>
        ''' <param name="vmName"></param>
        ''' <param name="strHostName"></param>
        ''' <param name="strUsername"></param>
        ''' <param name="strPassword"></param>
        ''' <param name="SwitchName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetVirtualSwitchType(vmName As String, strHostName As String, strUsername As String, strPassword As String, SwitchName As String) As String
            ' Classifies the named switch by counting the internal and external Ethernet ports
            ' attached to it, using the older root\virtualization namespace only. It returns an
            ' empty string when no switch matches, when the counts fall outside the table, or when
            ' WMI fails.
            Dim SwitchType As String = String.Empty
            Dim NumberOfInternalPortsConnectedToSwitch As Integer
            Dim NumberOfExternalPortsConnectedToSwitch As Integer
            Try
                Dim objWMIService, objSwitch, objSwitchPort, objSwitchLanEndpoint, outOfBandPorts As Object
                ' A blank user and password use a winmgmts moniker under the current identity. Any
                ' other combination, including a user name with an empty password, goes through
                ' SWbemLocator.ConnectServer with the given credentials.
                If (String.IsNullOrEmpty(strUsername) And String.IsNullOrEmpty(strPassword)) Then
                    objWMIService = GetObject("winmgmts:\\" & strHostName & "\root\virtualization")
                Else
                    Dim objWMIConnection = CreateObject("WbemScripting.SWbemLocator")
                    objWMIService = objWMIConnection.ConnectServer(strHostName, "root\virtualization", strUsername, strPassword)
                End If
                For Each objSwitch In objWMIService.ExecQuery("Select * From Msvm_VirtualSwitch")
                    ' The name match ignores case. The counters reset for each matching switch, so
                    ' a later match replaces SwitchType.
                    If String.Equals(SwitchName, objSwitch.ElementName, StringComparison.InvariantCultureIgnoreCase) Then
                        NumberOfInternalPortsConnectedToSwitch = 0
                        NumberOfExternalPortsConnectedToSwitch = 0
                        ' Walks from the switch to its switch ports through CIM_HostedAccessPoint,
                        ' then to the LAN endpoints actively connected to each port, then to the
                        ' Ethernet port implementing each endpoint; only that port's class is
                        ' counted.
                        For Each objSwitchPort In objSwitch.Associators_("CIM_HostedAccessPoint", "CIM_SwitchPort")
                            For Each objSwitchLanEndpoint In objSwitchPort.Associators_("Msvm_ActiveConnection", "Msvm_SwitchLANEndpoint")
                                ' ItemIndex(0) takes the first associated Ethernet port. An
                                ' endpoint with none raises an error that ends the method through
                                ' the Catch.
                                outOfBandPorts = objSwitchLanEndpoint.Associators_("CIM_DeviceSAPImplementation", "CIM_EthernetPort").ItemIndex(0)
                                If outOfBandPorts.Path_.Class = "Msvm_InternalEthernetPort" Then
                                    NumberOfInternalPortsConnectedToSwitch = NumberOfInternalPortsConnectedToSwitch + 1
                                End If
                                If outOfBandPorts.Path_.Class = "Msvm_ExternalEthernetPort" Then
                                    NumberOfExternalPortsConnectedToSwitch = NumberOfExternalPortsConnectedToSwitch + 1
                                End If
                            Next
                        Next
                        ' The table maps 0 internal and 0 external to Virtual Machine, 0 and 1 to
                        ' External, 1 and 0 to Internal, and 1 and 1 to External; any count above
                        ' 1 gives an empty string. Example: a switch with one external and one
                        ' internal port reports External.
                        Select Case NumberOfInternalPortsConnectedToSwitch
                            Case 0
                                Select Case NumberOfExternalPortsConnectedToSwitch
                                    Case 0
                                        SwitchType = "Virtual Machine"
                                    Case 1
                                        SwitchType = "External"
                                    Case Else
                                        SwitchType = ""

                                End Select
                            Case 1
                                Select Case NumberOfExternalPortsConnectedToSwitch
                                    Case 0
                                        SwitchType = "Internal"
                                    Case 1
                                        SwitchType = "External"
                                    Case Else
                                        SwitchType = ""

                                End Select
                            Case Else
                                SwitchType = ""

                        End Select

                    End If
                Next
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, CLS_NAME, NameOf(GetVirtualSwitchType))
            End Try
            Return SwitchType
        End Function
        ''' <summary>
        ''' Method to get the Name of a Virtual Machine's computer system
        ''' </summary>
        ''' <param name="strVMName">Virtual Machine Name</param>
        ''' <param name="msc">Management scope</param>
        ''' <returns>Returns the Name property of the Virtual Machine's computer system</returns>
        Public Function VirtualMachineSnapshotEoot(strVMName As String, msc As Management.ManagementScope) As String
            ' Uses the scope exactly as passed, so the caller chooses the namespace. When several
            ' instances share the display name, the last one enumerated supplies the result, and
            ' no match leaves it empty; failures are logged under the label VirtualMachineGUID.
            Dim SnapShotName As String = String.Empty
            Dim vmSelectQueryRes As Management.ObjectQuery
            Dim vmSearch As Management.ManagementObjectSearcher
            Dim vmFetchCollection As Management.ManagementObjectCollection
            Try
                vmSelectQueryRes = New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strVMName & "'")
                vmSearch = New ManagementObjectSearcher(msc, vmSelectQueryRes)
                vmFetchCollection = vmSearch.Get()
                For Each objEach As ManagementObject In vmFetchCollection
                    SnapShotName = objEach.GetPropertyValue("Name").ToString
                Next
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "VirtualMachineGUID")
            End Try
            Return SnapShotName
        End Function

        ''' <summary>
        ''' Fills five integration-service outputs, one WMI class each, with the text for that
        ''' component's EnabledState. A component with no instance for the VM yields an empty
        ''' string; a connection or GUID failure leaves all five outputs unchanged.
        ''' </summary>
        Public Sub GetVMIntegerationServices(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef strOSShutDown As String, ByRef TimeSynchronization As String, ByRef DataExchange As String, ByRef Heartbeat As String, ByRef Backup As String)

            Dim msc As Management.ManagementScope = Nothing
            Dim isConnectedtoVirtualSystem As Boolean
            Dim GUID As String = String.Empty
            Dim osShutDownServiceStatus As String = String.Empty
            Try

                Dim strVersion As String = String.Empty
                strVersion = GetWindowsVersion(strComp, strUser, strPwd)

                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then

                    isConnectedtoVirtualSystem = EstablishVirtualConnection(strComp, strUser, strPwd, msc)
                Else
                    isConnectedtoVirtualSystem = EstablishVirtualV2Connection(strComp, strUser, strPwd, msc)
                End If

                If (isConnectedtoVirtualSystem) Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        ' Each call runs its own query on the shared scope. An exception inside
                        ' one call is logged there and does not stop the calls after it.
                        strOSShutDown = GetIntegerationSeriviceState(msc, "Msvm_ShutdownComponent", GUID)
                        TimeSynchronization = GetIntegerationSeriviceState(msc, "Msvm_TimeSyncComponent", GUID)
                        DataExchange = GetIntegerationSeriviceState(msc, "Msvm_KvpExchangeComponent", GUID)
                        Heartbeat = GetIntegerationSeriviceState(msc, "Msvm_HeartbeatComponent", GUID)
                        Backup = GetIntegerationSeriviceState(msc, "Msvm_VssComponent ", GUID)
                    End If
                End If
            Catch ex As Exception
                ' Logged under the GetVMProcessorInfo label.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, CLS_NAME, NameOf(GetVMProcessorInfo))
            Finally
                msc = Nothing
                GUID = Nothing
                osShutDownServiceStatus = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Builds SELECT * FROM &lt;class&gt; Where SystemName='&lt;GUID&gt;', so ManagementClass
        ''' must name a WMI class that has a SystemName property. The EnabledState of the last
        ''' instance decides the text, and no instance gives an empty string.
        ''' </summary>
        Public Function GetIntegerationSeriviceState(msc As ManagementScope, ManagementClass As String, GUID As String) As String
            Dim Status As String = String.Empty
            Try
                Dim qry = New ObjectQuery("SELECT * FROM " & ManagementClass & " Where SystemName='" & GUID & "'")
                Dim search As New ManagementObjectSearcher(msc, qry)
                Dim queryCollection As ManagementObjectCollection = search.Get()
                For Each oManObject As ManagementObject In queryCollection
                    ' The late-bound EnabledState value is converted implicitly to the UShort
                    ' parameter of the mapping function.
                    Status = GetIntegerationSeriviceStatus(oManObject.GetPropertyValue("EnabledState"))
                Next
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetIntegerationSeriviceState))
            End Try
            Return Status
        End Function


        ''' <summary>
        ''' Maps 0 through 10 to the named states and every other UShort value to Reserved. The two
        ''' Reserved ranges together cover 11 to 65535, so the result is never empty. Example: 6
        ''' gives Enabled but Offline, and 32768 gives Reserved.
        ''' </summary>
        Public Function GetIntegerationSeriviceStatus(State As UShort) As String
            Dim IntegerationStatus As String = String.Empty
            If State = 0 Then
                IntegerationStatus = "Unknown"
            ElseIf State = 1 Then
                IntegerationStatus = "Other"
            ElseIf State = 2 Then
                IntegerationStatus = "Enabled"
            ElseIf State = 3 Then
                IntegerationStatus = "Disabled"
            ElseIf State = 4 Then
                IntegerationStatus = "Shutting Down"
            ElseIf State = 5 Then
                IntegerationStatus = "Not Applicable"
            ElseIf State = 6 Then
                IntegerationStatus = "Enabled but Offline"
            ElseIf State = 7 Then
                IntegerationStatus = "In Test"
            ElseIf State = 8 Then
                IntegerationStatus = "Deferred"
            ElseIf State = 9 Then
                IntegerationStatus = "Quiesce"
            ElseIf State = 10 Then
                IntegerationStatus = "Starting"
            ElseIf State >= 11 And State <= 32767 Then
                IntegerationStatus = "Reserved"
            ElseIf State >= 32768 And State <= 65535 Then
                IntegerationStatus = "Reserved"
            End If
            Return IntegerationStatus
        End Function

        ' Converts a WMI DateTime value into a Date.
        Public Function WMIDateToString(ByVal dtmDate As Object) As Date
            ' A null, empty or blank input and a string that ManagementDateTimeConverter cannot
            ' parse both return the same fixed fallback date, so callers cannot tell them apart;
            ' only the parse failure is logged.
            Dim WMIDate As Date
            Try
                ' dtmDate is an Object; String.IsNullOrWhiteSpace receives it through an implicit
                ' conversion to String.
                If Not String.IsNullOrWhiteSpace(dtmDate) Then
                    WMIDate = ManagementDateTimeConverter.ToDateTime(dtmDate)
                    Return WMIDate
                Else
                    Return #1/1/1601#
                End If
            Catch ex As Exception
                WMIDate = #1/1/1601#
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(WMIDateToString))
                Return WMIDate
            End Try

        End Function

        ''' <summary>
        ''' Function to get Current Users of the Virtual Machine
        ''' </summary>
        ''' <param name="strVmName">Virtual Machine name</param>
        ''' <param name="mstrUserName">User Name as String</param>
        ''' <param name="mstrPassword">Password as String</param>
        ''' <returns>Returns a Dictionary of Users object</returns>
        ''' <remarks></remarks>
        Public Function GetCurrentUsers(strVmName As String, mstrUserName As String, mstrPassword As String) As Dictionary(Of String, LoggedOnUsersDetails)
            ' Returns the logged-on users of the machine named strVmName, keyed by session start
            ' time as text. Each logon session of the selected types offers the owner of every
            ' related explorer.exe process as Domain\User.
            Dim usersData As New Dictionary(Of String, LoggedOnUsersDetails)
            Dim SessionDetails As LoggedOnUsersDetails = Nothing
            Dim SysScope As Management.ManagementScope = Nothing
            Dim objQuery As Management.ObjectQuery = Nothing
            Dim objSearch As Management.ManagementObjectSearcher = Nothing
            Dim objCollection As Management.ManagementObjectCollection = Nothing
            Dim objSysCollection As Management.ManagementObjectCollection = Nothing
            Dim userObj As Management.ManagementBaseObject = Nothing
            Dim dtSessionStartDate As Date
            Dim strLogonId As String = Nothing
            Dim processQuery As Object
            Try
                SysScope = Nothing
                SysScope = New Management.ManagementScope("\\" & strVmName & "\root\cimv2")

                ' Credentials are set only when both are non-empty and the target is not this
                ' machine, with names compared ignoring case; otherwise the current identity is
                ' used.
                If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False _
                    And strVmName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then

                    SysScope.Options.Username = mstrUserName
                    SysScope.Options.Password = mstrPassword
                End If
                ' Connect throws when the connection is refused or access is denied; the Catch
                ' turns that into an empty result.
                SysScope.Connect()
                If SysScope.IsConnected Then
                    ' Only sessions whose LogonType is 2 or 10 are read, and only four columns are
                    ' requested from Win32_LogonSession.
                    objQuery = New Management.ObjectQuery("Select LogonType, LogonId, StartTime, AuthenticationPackage " & _
                                                                "from Win32_LogonSession Where (LogonType = 2 OR LogonType = 10)")
                    objSearch = New Management.ManagementObjectSearcher(SysScope, objQuery)

                    objCollection = objSearch.Get()
                    If objCollection.Count > 0 Then
                        For Each oUsrManObject As ManagementObject In objCollection
                            ' StartTime is a WMI datetime string; it is converted to a Date whose
                            ' text form becomes the dictionary key.
                            strLogonId = oUsrManObject.GetPropertyValue("LogonId")
                            dtSessionStartDate = ManagementDateTimeConverter.ToDateTime(oUsrManObject.GetPropertyValue("StartTime"))
                            ' GetRelated returns the Win32_Process instances associated with this
                            ' logon session.
                            objSysCollection = oUsrManObject.GetRelated("Win32_Process")
                            If objSysCollection.Count > 0 Then
                                ' The projection comes before the filter, so GetOwner is invoked
                                ' on every related process, and only the rows whose name is
                                ' explorer.exe are kept.
                                processQuery = From oProcess As ManagementObject In objSysCollection _
                                               Select processName = oProcess.Properties("Name").Value, userNameObj = oProcess.InvokeMethod("GetOwner", Nothing, Nothing) _
                                               Where processName = "explorer.exe"
                                For Each user As Object In processQuery
                                    SessionDetails = New LoggedOnUsersDetails
                                    SessionDetails.sessionStartTime = dtSessionStartDate
                                    userObj = user.userNameObj
                                    ' The Domain and User values from GetOwner are joined with a
                                    ' backslash.
                                    SessionDetails.userName = userObj.GetPropertyValue("Domain") & "\" & userObj.GetPropertyValue("User")
                                    ' The key is the session start time, so a second explorer.exe
                                    ' owner in the same session, or another session with the same
                                    ' start-time text, is dropped and the first entry is kept.
                                    If Not usersData.ContainsKey(dtSessionStartDate.ToString) Then
                                        usersData.Add(dtSessionStartDate.ToString, SessionDetails)
                                    End If
                                    userObj = Nothing
                                    SessionDetails = Nothing

                                Next
                                processQuery = Nothing
                            End If

                        Next
                    End If
                End If

            Catch exp As Exception
                ' Any failure, including a refused connection, is logged, and the users collected
                ' so far are returned.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetCurrentUsers))

            End Try
            Return usersData
        End Function


        ''' <summary>
        ''' Get the Replication Health of the VM
        ''' </summary>
        ''' <param name="strComp">Hostname</param>
        ''' <param name="strVMName">Virtual machine name</param>
        ''' <param name="strUser">Username</param>
        ''' <param name="strPwd">Password</param>
        ''' <param name="repHealth">Replication Health Status</param>
        ''' <remarks></remarks>
        Public Sub GetReplicationHealth(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef repHealth As String)
            ' Always uses the v2 namespace. The GUID lookup only confirms that the VM exists; the
            ' health query itself matches ElementName. Health values print as enum names, for
            ' example 2 as Warning, and a value outside the enum prints as its number.
            Dim GUID As String = String.Empty
            Dim msc As Management.ManagementScope = Nothing
            Dim vmSelectQuery As Management.ObjectQuery
            Dim vmSearch As Management.ManagementObjectSearcher
            Dim vmFetchCollection As Management.ManagementObjectCollection
            Try
                ' The scope from EstablishVirtualV2Connection is reused for both the GUID lookup
                ' and the query.
                If EstablishVirtualV2Connection(strComp, strUser, strPwd, msc) Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        vmSelectQuery = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strVMName & "'")
                        vmSearch = New Management.ManagementObjectSearcher(msc, vmSelectQuery)
                        vmFetchCollection = vmSearch.Get()

                        For Each oVmManObject As ManagementObject In vmFetchCollection
                            ' The cast to the enum makes ToString return the member name instead
                            ' of the number.
                            Dim healthValue = CType(oVmManObject.GetPropertyValue("ReplicationHealth"), ReplicationHealth)
                            repHealth = healthValue.ToString()
                        Next

                    End If
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetReplicationHealth))
            End Try
        End Sub


        ''' <summary>
        ''' Get Replication info such as Health Status,Replication Mode, Replication State, Last Replication Time of a VM
        ''' </summary>
        ''' <param name="strComp">Hostname</param>
        ''' <param name="strVMName">Virtual Machine Name</param>
        ''' <param name="strUser">User Name</param>
        ''' <param name="strPwd">Password</param>
        ''' <param name="repState">Replication State</param>
        ''' <param name="repHealth">Replication Health</param>
        ''' <param name="repMode">Replication Mode</param>
        ''' <param name="LastRepTime">Last Replication Time</param>
        ''' <remarks></remarks>
        Public Sub GetReplicationInfo(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef repState As String, ByRef repHealth As String, ByRef repMode As String, ByRef LastRepTime As String)
            ' Reads state, health and mode through the enums below, plus the last replication
            ' time, from every Msvm_ComputerSystem row with the VM's display name; the last row
            ' enumerated wins. Example: a ReplicationMode of 1 gives Primary.
            Dim GUID As String = String.Empty
            Dim msc As Management.ManagementScope = Nothing
            Dim vmSelectQuery As Management.ObjectQuery
            Dim vmSearch As Management.ManagementObjectSearcher
            Dim vmFetchCollection As Management.ManagementObjectCollection
            Try
                If EstablishVirtualV2Connection(strComp, strUser, strPwd, msc) Then
                    GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                    If Not String.IsNullOrEmpty(GUID) Then
                        vmSelectQuery = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strVMName & "'")
                        vmSearch = New Management.ManagementObjectSearcher(msc, vmSelectQuery)
                        vmFetchCollection = vmSearch.Get()

                        For Each oVmManObject As ManagementObject In vmFetchCollection
                            Dim stateValue = CType(oVmManObject.GetPropertyValue("ReplicationState"), ReplicationState)
                            repState = stateValue.ToString()

                            Dim healthValue = CType(oVmManObject.GetPropertyValue("ReplicationHealth"), ReplicationHealth)
                            repHealth = healthValue.ToString()

                            Dim modeValue = CType(oVmManObject.GetPropertyValue("ReplicationMode"), ReplicationMode)
                            repMode = modeValue.ToString()

                            ' A blank time gives an empty string. Otherwise WMIDateToString
                            ' returns a Date, which is converted implicitly to text in the current
                            ' culture's format.
                            If Not String.IsNullOrWhiteSpace(oVmManObject.GetPropertyValue("LastReplicationTime")) Then
                                LastRepTime = WMIDateToString(oVmManObject.GetPropertyValue("LastReplicationTime"))
                            Else
                                LastRepTime = ""
                            End If

                        Next

                    End If
                End If

            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetReplicationInfo))
            End Try
        End Sub
        ''' <summary>
        ''' Get Primary and Replica Server name of the replicated virtual machine
        ''' </summary>
        ''' <param name="strComp">Host name</param>
        ''' <param name="strVMName">Virtual Machine Name</param>
        ''' <param name="strUser">User Name</param>
        ''' <param name="strPwd">Password</param>
        ''' <param name="PrimaryServer">Primary Server Name</param>
        ''' <param name="ReplicaServer">Replica Server Name</param>
        ''' <remarks></remarks>
        Public Sub GetReplicationSettings(strComp As String, strVMName As String, strUser As String, strPwd As String, ByRef PrimaryServer As String, ByRef ReplicaServer As String)
            ' Unlike the other replication readers, this one does not resolve a GUID. It matches
            ' Msvm_ReplicationSettingData on ElementName and copies PrimaryHostSystem and
            ' RecoveryHostSystem from the last matching row; both outputs stay unchanged when
            ' nothing matches.
            Dim msc As Management.ManagementScope = Nothing
            Dim repSettingsSelectQuery As Management.ObjectQuery
            Dim repSettingsSearch As Management.ManagementObjectSearcher
            Dim repSettingsFetchCollection As Management.ManagementObjectCollection
            Try
                If EstablishVirtualV2Connection(strComp, strUser, strPwd, msc) Then

                    ' Only the VM's display name links the settings row to the VM.
                    repSettingsSelectQuery = New Management.ObjectQuery("SELECT * FROM Msvm_ReplicationSettingData Where ElementName='" & strVMName & "'")
                    repSettingsSearch = New Management.ManagementObjectSearcher(msc, repSettingsSelectQuery)
                    repSettingsFetchCollection = repSettingsSearch.Get()

                    For Each oVmManObject As ManagementObject In repSettingsFetchCollection
                        PrimaryServer = CStr(oVmManObject.GetPropertyValue("PrimaryHostSystem"))
                        ReplicaServer = CStr(oVmManObject.GetPropertyValue("RecoveryHostSystem"))
                    Next
                End If

            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetReplicationSettings))
            End Try
        End Sub

        ''' <summary>
        ''' Gets the Windows Version
        ''' </summary>
        ''' <param name="strHostName">Host Nmae</param>
        ''' <param name="strUserName">User Name</param>
        ''' <param name="strPassword">Password</param>
        ''' <returns>Returns Windows version</returns>
        Public Function GetWindowsVersion(strHostName As String, strUserName As String, strPassword As String) As String
            ' Returns Win32_OperatingSystem.Version, the text that callers test to choose a
            ' Hyper-V namespace, or an empty string on any failure. Caption is read as well but is
            ' kept only in a local variable.
            Dim strWindowsVersion As String = String.Empty
            Dim strOperatingSystem As String = String.Empty
            Dim objWMIService, Result, objItem, varErrorInfo As Object
            Try
                ' On a failed connect, varErrorInfo comes back as a two-element array holding the HRESULT
                ' and then the description. It is logged only in that case.
                If WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) = True Then
                    ' A Nothing result jumps to Cleanup at the end of the Try block, so the
                    ' Finally block still runs.
                    Result = objWMIService.ExecQuery("SELECT * FROM Win32_OperatingSystem")

                    If Result Is Nothing Then
                        GoTo Cleanup
                    Else
                        If Result.Count > 0 Then
                            ' With several instances, the Version of the last one is returned.
                            ' Each pass starts from vbNullString, so a failed read does not keep
                            ' an earlier value.
                            For Each objItem In Result
                                strWindowsVersion = vbNullString
                                Err.Clear()
                                ' A DBNull Version leaves the string empty for this pass.
                                If Not IsDBNull(objItem.Version) Then strWindowsVersion = objItem.Version
                                If Err.Number Then Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "GetOSInfo-Version")

                                strOperatingSystem = vbNullString
                                Err.Clear()
                                If Not IsDBNull(objItem.Caption) Then strOperatingSystem = objItem.Caption
                                If Err.Number Then Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "GetOSInfo-Operating System")
                            Next
                        Else
                            ' An empty result set is logged with -1 as the error number.
                            Hyper_V_Suite_Common.mGlob.WriteToLog(-1, "No Operating System information available or WMI returned an error.", CLS_NAME, NameOf(GetWindowsVersion))
                        End If
                    End If
                Else
                    If Not IsNothing(varErrorInfo) Then
                        Hyper_V_Suite_Common.mGlob.WriteToLog(CInt(varErrorInfo(0)), varErrorInfo(1) & vbTab & "Connect to computer", CLS_NAME, NameOf(GetWindowsVersion))
                    End If
                End If
' The Cleanup label sits at the end of the Try block. The Catch block is empty, so exceptions
' there return the empty string without a log entry.
Cleanup:
            Catch ex As Exception

            Finally
                objWMIService = Nothing
                varErrorInfo = Nothing
                Result = Nothing
            End Try
            Return strWindowsVersion
        End Function


        ''' <summary>
        ''' Binds objBindedObjectReference to a WMI namespace through the scripting locator, and
        ''' returns False with varErrorInfo filled when the bind raises an error. Because of On
        ''' Error Resume Next nothing throws, so Err is inspected after each step.
        ''' </summary>
        Public Function WMIOpenObjectEx(ByVal strHostName As String, _
                                        ByVal strWMINameSpace As String, _
                                        ByVal strUserName As String, _
                                        ByVal strPassword As String, _
                                        ByRef objBindedObjectReference As Object, _
                                        ByRef varErrorInfo As Object) As Boolean


            On Error Resume Next

            '---------------------------------------------------------------------
            ' 1st step - Bind to the namespace to get WMI service object
            ' which will be used later to get WMI object

            Dim lngHResult As Integer
            Dim strErrorDescription As String

            WMIOpenObjectEx = True
            Dim blnResult As Boolean = True

            Dim objSWBEMLocator As Object
            objSWBEMLocator = CreateObject("WbemScripting.SWbemLocator")

            ' When the locator cannot be created, the bind is skipped, blnResult stays True, and
            ' the reference is left as the caller passed it.
            If Not (objSWBEMLocator Is Nothing) Then
                ' Clearing Err first means any error seen below comes from ConnectServer, not from
                ' the locator creation.
                Err.Clear()

                ' Credentials are passed only when both the user name and the password are
                ' non-empty.
                If Not String.IsNullOrEmpty(strUserName) And Not String.IsNullOrEmpty(strPassword) Then
                    objBindedObjectReference = objSWBEMLocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
                Else
                    objBindedObjectReference = objSWBEMLocator.ConnectServer(strHostName, strWMINameSpace)
                End If

                ' On this specific error code the bind is retried with the host omitted and blank
                ' credentials, which targets the local machine. The retry's own error, if any,
                ' then decides the result.
                If Err.Number = &H80041064 Then
                    Err.Clear()
                    objBindedObjectReference = objSWBEMLocator.ConnectServer(, strWMINameSpace, "", "")
                End If

                ' varErrorInfo is built only on failure. Element 0 is the Err number, and
                ' element 1 is the Err description. GetWindowsVersion reads both.
                If Err.Number Then
                    lngHResult = Err.Number
                    strErrorDescription = Err.Description

                    varErrorInfo = New Object(1) {}
                    varErrorInfo(0) = lngHResult
                    varErrorInfo(1) = strErrorDescription

                    blnResult = False
                End If

                ' The impersonation level is set on any returned service object, including one
                ' obtained on the retry path.
                If objBindedObjectReference IsNot Nothing Then
                    objBindedObjectReference.Security_.ImpersonationLevel = 3
                End If
            End If
            Return blnResult
        End Function
        ''' <summary>
        ''' will check whether the specified computer name is hosting the vm as a separate vm or added as other host under VM management service.
        ''' </summary>
        ''' <param name="strComputerName"></param>
        ''' <param name="strUserName"></param>
        ''' <param name="strPassword"></param>
        ''' <param name="strDomainName"></param>
        ''' <returns></returns>
        Public Function IsHostingComputerSystem(strComputerName As String, strUserName As String, strPassword As String, Optional strDomainName As String = "") As Boolean
            ' Returns True when the machine's own Hyper-V namespace holds an Msvm_ComputerSystem
            ' named after the machine with Caption Hosting Computer System. Any failure returns
            ' False without logging.
            Dim IsHostingComp As Boolean = False
            Dim mpvT As Management.ManagementPath = Nothing
            Dim msc As Management.ManagementScope = Nothing
            Try
                ' When neither credential is given but a domain is, the local user and password
                ' variables are passed to ADConnectionManager.GetUserNamePasswordForDomain for
                ' that domain.
                If String.IsNullOrWhiteSpace(strUserName) And String.IsNullOrWhiteSpace(strPassword) Then
                    If Not String.IsNullOrWhiteSpace(strDomainName) Then
                        Hyper_V_Suite_Common.ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
                    End If
                End If
                Dim cScope As Management.ConnectionOptions = New Management.ConnectionOptions
                cScope.Username = strUserName
                cScope.Password = strPassword


                Dim vmSelectQueryRes As Management.ObjectQuery
                Dim vmSearch As Management.ManagementObjectSearcher
                Dim vmFetchCollection As Management.ManagementObjectCollection
                Dim strVersion As String
                ' The version picks the namespace as elsewhere, and an unreadable version selects
                ' v2. Unlike the Establish helpers, the local path here uses the machine name
                ' instead of the '.' path.
                strVersion = GetWindowsVersion(strComputerName, strUserName, strPassword)
                If strComputerName = Environment.MachineName Then
                    If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                        msc = New Management.ManagementScope("\\" & strComputerName & "\root\virtualization")
                    Else
                        msc = New Management.ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                    End If
                Else

                    '====================== get scope for given computer====================
                    If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                        mpvT = New Management.ManagementPath("\\" & strComputerName & "\root\virtualization")
                        msc = New Management.ManagementScope(mpvT, cScope)
                    Else
                        mpvT = New Management.ManagementPath("\\" & strComputerName & "\root\virtualization\v2")
                        msc = New Management.ManagementScope(mpvT, cScope)
                    End If
                End If
                '=======================================================================
                msc.Connect()
                ' The computer's own name is used as the display name to search for.
                vmSelectQueryRes = New Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & strComputerName & "'")
                vmSearch = New Management.ManagementObjectSearcher(msc, vmSelectQueryRes)
                vmFetchCollection = vmSearch.Get()
                For Each objEach As Management.ManagementObject In vmFetchCollection
                    ' The first instance with this caption returns True immediately.
                    If objEach("Caption") = "Hosting Computer System" Then
                        Return True
                    End If
                Next
            Catch ex As Exception
                IsHostingComp = False

            End Try
            Return IsHostingComp
        End Function


        ''' <summary>
        ''' To Get VM Hard disk info regarding entity such as Format, Type
        ''' </summary>
        ''' <param name="strVMName">Virtual Machine Name</param>
        ''' <param name="msc">Management Scope</param>
        ''' <param name="strHardDiskName">Hard disk name</param>
        ''' <param name="Format">Format of Hard disk</param>
        ''' <param name="strType">Type of Hard disk</param>
        ''' <param name="Location">Location of Hard disk</param>
        ''' <param name="Size">Size of Hard disk</param>
        ''' <remarks></remarks>
        Public Sub GetVMHardDiskInfo(strVMName As String, msc As Management.ManagementScope, ByRef strHardDiskName As String, ByRef Format As String, ByRef strType As String, ByRef Location As String, ByRef Size As Long, ByRef ParentPath As String)
            ' Reads the VM's Msvm_VirtualHardDiskInfo rows in the caller's scope. Each row
            ' overwrites Format, Size, strType and ParentPath, so the last row wins, and Format is
            ' set to VHD for every row.
            Dim GUID As String = String.Empty
            Dim vmSelectQueryRes As Management.ObjectQuery
            Dim vmSearch As Management.ManagementObjectSearcher
            Dim vmFetchCollection As Management.ManagementObjectCollection
            Try
                GUID = Hyper_V_Suite_Common.mGlob.VirtualMachineGUID(strVMName, msc)
                If Not String.IsNullOrEmpty(GUID) Then
                    vmSelectQueryRes = New Management.ObjectQuery("SELECT * FROM Msvm_VirtualHardDiskInfo Where SystemName='" & GUID & "'")
                    vmSearch = New Management.ManagementObjectSearcher(msc, vmSelectQueryRes)
                    vmFetchCollection = vmSearch.Get()


                    For Each objEach As Management.ManagementObject In vmFetchCollection
                        Format = "VHD"
                        ' FileSize is turned into text and then converted to Long on assignment; a
                        ' value that is not numeric throws and is logged.
                        Size = objEach.GetPropertyValue("FileSize").ToString
                        ' Type values 2, 3 and 4 print as Fixed, Dynamic and Differencing; any
                        ' other value prints as its number.
                        Dim hardDiskInfoType = CType(objEach.GetPropertyValue("Type"), HardDiskType)
                        strType = hardDiskInfoType.ToString()
                        ParentPath = objEach.GetPropertyValue("ParentPath")

                    Next
                End If
            Catch ex As Exception
                ' Logged under the GetVMProcessorInfo label.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetVMProcessorInfo))
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Function to Move Content to Monitor Database
        ''' </summary>
        ''' <param name="DBName">Temporary Database</param>
        ''' <param name="TableName">Table Name to be transfered</param>
        ''' <returns>Returns Value Copying Table Content</returns>
        ''' <remarks></remarks>
        Public Function MoveContentToMonitorDB(ByVal DBName As String, ByVal TableName As String)
            ' Declared without a return type and never assigned a result, so the caller always
            ' receives Nothing; success or failure shows only in the log.
            Dim ds As DataTable = Nothing
            Dim Connection As Object = Nothing
            Dim query As String = String.Empty
            Dim ConnectionString As String
            Dim DBPath As String = String.Empty
            Try

                ' For backend 0 the target is the HyperVMonitor database resolved by
                ' mGlob.CurrentPath; for any other backend DBPath stays empty.
                DBPath = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMonitor"), "")
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath
                    ' A Jet statement that copies every row of the same-named table from another
                    ' database, with DBName as the database qualifier. Example: TableName
                    ' tblStatus with DBName X gives insert into tblStatus select * from
                    ' X.[tblStatus]. With no column list, columns are matched by position.
                    query = "insert into " + TableName + " select * from " + DBName + ".[" + TableName + "]"
                    ' Using closes the OleDb connection even when ExecuteNonQuery throws.
                    Using OleConn As New OleDb.OleDbConnection(ConnectionString)
                        OleConn.Open()
                        Dim OleCmd As New OleDb.OleDbCommand
                        OleCmd.Connection = OleConn
                        OleCmd.CommandText = query
                        OleCmd.ExecuteNonQuery()
                    End Using
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    ' The SQL branch opens its connection through mGlob.OpenSQLConnection and runs
                    ' the command through a data adapter into a DataTable that is released in
                    ' Finally.
                    Hyper_V_Suite_Common.mGlob.OpenSQLConnection(Connection, DBPath)
                    Dim cmd As New SqlClient.SqlCommand(query, Connection)
                    Dim da As New SqlClient.SqlDataAdapter(cmd)
                    ds = New DataTable
                    da.Fill(ds)

                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(MoveContentToMonitorDB))
            Finally
                ds = Nothing
                Connection = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Turns one file-system access rule into four texts: the account name, the readable
        ''' rights, the inherited flag as True or False, and the access type as Allow or Deny. If
        ''' the rule's identity is not a SecurityIdentifier, DirectCast throws; the error is logged
        ''' and the outputs keep their earlier values.
        ''' </summary>
        Public Sub GetPathPermissions(strSystemName As String, objR As System.Security.AccessControl.FileSystemAccessRule, ByRef permission As String, ByRef accesstype As String, ByRef username As String, ByRef IsInherited As String)
            Dim sid As System.Security.Principal.SecurityIdentifier
            Try
                sid = DirectCast(objR.IdentityReference, System.Security.Principal.SecurityIdentifier)
                ' strSystemName names the machine that resolves the SID. An unresolved SID comes
                ' back as Unknown Account and gets the SID text appended in parentheses.
                TranslateAccountSid(sid, strSystemName, username, " ")
                If username = "Unknown Account" Then username = "Unknown Account(" & sid.ToString & ")"
                ' The rule's FileSystemRights pass through the expansion and categorising chain
                ' below.
                permission = GetRights(objR.FileSystemRights).ToString
                IsInherited = objR.IsInherited.ToString

                accesstype = objR.AccessControlType.ToString


            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetPathPermissions))
            End Try
        End Sub


        ''' <summary>
        ''' Produces either one category name, such as Modify, or a comma-separated list of
        ''' individual rights. The decode step sets blnIsTypeGeneric to True when no category
        ''' matched and puts the '#'-terminated list in strSpecialRights.
        ''' </summary>
        Public Function GetRights(objright As System.Security.AccessControl.FileSystemRights) As String
            Dim strGenericRights As String
            Dim strSpecialRights As String
            Dim arySpecialRights() As String
            Dim vSpecialRights As String
            Dim blnIsTypeGeneric As Boolean
            strGenericRights = ""
            strSpecialRights = ""

            Try
                strGenericRights = DecodeAccessMaskEffectiveRightsSearch(objright, blnIsTypeGeneric, strSpecialRights)
                Dim sbrights As New StringBuilder
                ' A False flag means a category name came back, and it is kept as the result.
                If blnIsTypeGeneric = False Then
                    If (Not String.IsNullOrEmpty(sbrights.ToString)) Then
                        sbrights.Append(strGenericRights).Append(" ").Append(vbNewLine)
                    Else
                        sbrights.Append(strGenericRights).Append(" ").Append(vbNewLine)
                    End If
                Else
                    strGenericRights = ""
                    ' Example: Read Attributes#Delete# splits into Read Attributes, Delete and a
                    ' trailing empty item, which gives Read Attributes,Delete,, before the trim
                    ' below.
                    arySpecialRights = Split(strSpecialRights, "#")
                    For Each vSpecialRights In arySpecialRights
                        strGenericRights = strGenericRights + vSpecialRights + ","
                    Next
                End If
                ' TrimEnd removes every trailing comma, so the example ends as Read
                ' Attributes,Delete.
                strGenericRights = strGenericRights.TrimEnd(","c)
                Return strGenericRights
            Catch ex As Exception
                ' On an exception the function ends without a Return, so the caller receives
                ' Nothing.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "GetPermissionRights")
            End Try
        End Function


        ''' <summary>
        ''' Interprets the effective Rights from the Access mask
        '''Returns the Access rights
        '''Details are added only if any Allow access is specified for the trustee
        ''' </summary>
        ''' <param name="objectAccessMask">Filesystem Right object</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Private Function InterpretAccesMaskEffectiveRightsSearch(ByVal objectAccessMask As System.Security.AccessControl.FileSystemRights) As String

            ' Lists the specific rights present in the mask as labels, each followed by '#', in a
            ' fixed order that GetBasicCategory relies on for its exact string matches. A mask
            ' holding every FullControl bit gives only Full Control#.
            Dim strResult As String = String.Empty
            Dim sbFileEffectiveRights As New StringBuilder
            Dim strHashSeparate As String = "#"

            Try
                ' FullControl is tested as all of its bits together. A mask missing any one of
                ' them, such as Synchronize, falls through to the per-right list.
                If ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.FullControl) = System.Security.AccessControl.FileSystemRights.FullControl))) Then
                    sbFileEffectiveRights.Append("Full Control").Append(strHashSeparate)

                Else
                    ' ExecuteFile shares its bit with Traverse, hence the combined label. ReadData
                    ' and ListDirectory, WriteData and CreateFiles, and AppendData and
                    ' CreateDirectories are likewise single bits.
                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ExecuteFile) = System.Security.AccessControl.FileSystemRights.ExecuteFile))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ExecuteFile) = System.Security.AccessControl.FileSystemRights.ExecuteFile)))) Then
                        sbFileEffectiveRights.Append("Traverse Folder / Execute File").Append(strHashSeparate)

                    End If

                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadData) = System.Security.AccessControl.FileSystemRights.ReadData))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadData) = System.Security.AccessControl.FileSystemRights.ReadData)))) Then
                        sbFileEffectiveRights.Append("List Folder / Read Data").Append(strHashSeparate)

                    End If
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadAttributes) = System.Security.AccessControl.FileSystemRights.ReadAttributes)) Then
                        sbFileEffectiveRights.Append("Read Attributes").Append(strHashSeparate)

                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadExtendedAttributes) = System.Security.AccessControl.FileSystemRights.ReadExtendedAttributes)) Then
                        sbFileEffectiveRights.Append("Read Extended Attributes").Append(strHashSeparate)

                    End If

                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteData) = System.Security.AccessControl.FileSystemRights.WriteData))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteData) = System.Security.AccessControl.FileSystemRights.WriteData)))) Then
                        sbFileEffectiveRights.Append("Create Files / Write Data").Append(strHashSeparate)

                    End If

                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.AppendData) = System.Security.AccessControl.FileSystemRights.AppendData))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.AppendData) = System.Security.AccessControl.FileSystemRights.AppendData)))) Then
                        sbFileEffectiveRights.Append("Create Folders / Append Data").Append(strHashSeparate)

                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteAttributes) = System.Security.AccessControl.FileSystemRights.WriteAttributes)) Then
                        sbFileEffectiveRights.Append("Write Attributes").Append(strHashSeparate)

                    End If
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteExtendedAttributes) = System.Security.AccessControl.FileSystemRights.WriteExtendedAttributes)) Then
                        sbFileEffectiveRights.Append("Write Extended Attributes").Append(strHashSeparate)

                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles) = System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles)) Then
                        sbFileEffectiveRights.Append("Delete Subfolders and Files").Append(strHashSeparate)

                    End If
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.Delete) = System.Security.AccessControl.FileSystemRights.Delete)) Then
                        sbFileEffectiveRights.Append("Delete").Append(strHashSeparate)

                    End If
                    ' Synchronize has no label, so two masks that differ only in that bit produce
                    ' the same text.
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadPermissions) = System.Security.AccessControl.FileSystemRights.ReadPermissions)) Then
                        sbFileEffectiveRights.Append("Read Permissions").Append(strHashSeparate)

                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ChangePermissions) = System.Security.AccessControl.FileSystemRights.ChangePermissions)) Then
                        sbFileEffectiveRights.Append("Change Permissions").Append(strHashSeparate)

                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.TakeOwnership) = System.Security.AccessControl.FileSystemRights.TakeOwnership)) Then
                        sbFileEffectiveRights.Append("Take Ownership").Append(strHashSeparate)

                    End If

                End If

                ' An empty list means the mask holds only generic bits or only unlabelled ones.
                ' Generic bits are expanded to specific rights and listed by
                ' InterpretAccesMaskEffectiveRightsOnlyBasic. Example: GENERIC_READ alone lists as
                ' List Folder / Read Data#Read Attributes#Read Extended Attributes#Read
                ' Permissions#, which GetBasicCategory names Read.
                If (String.IsNullOrEmpty(sbFileEffectiveRights.ToString) = True) Then
                    Dim GrantedRights As System.Security.AccessControl.FileSystemRights = MapGenericRightsToFileSystemRights(objectAccessMask)
                    sbFileEffectiveRights.Append(InterpretAccesMaskEffectiveRightsOnlyBasic(GrantedRights))
                End If
                strResult = sbFileEffectiveRights.ToString

            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "InterpretAccesMaskEffectiveRightsSearch")
            End Try
            Return strResult
        End Function


        ''' <summary>
        ''' Interprets the effective Rights from the Access mask.
        ''' Details are added only if any Allow access is specified for the trustee
        ''' </summary>
        ''' <param name="objectAccessMask">Filesystem Rights</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Private Function InterpretAccesMaskEffectiveRightsOnlyBasic(ByVal objectAccessMask As System.Security.AccessControl.FileSystemRights) As String

            ' Uses the same labels, order and '#' terminators as
            ' InterpretAccesMaskEffectiveRightsSearch but has no generic-bit fallback, so it
            ' cannot recurse. It receives the output of MapGenericRightsToFileSystemRights.
            Dim sbFileEffectiveRights As New StringBuilder()
            Dim strHashSeparate As String = "#"

            Try

                ' GENERIC_ALL is mapped to FullControl beforehand, so it yields Full Control#
                ' here.
                If ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.FullControl) = System.Security.AccessControl.FileSystemRights.FullControl))) Then
                    sbFileEffectiveRights.Append("Full Control").Append(strHashSeparate)
                Else
                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ExecuteFile) = System.Security.AccessControl.FileSystemRights.ExecuteFile))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ExecuteFile) = System.Security.AccessControl.FileSystemRights.ExecuteFile)))) Then
                        sbFileEffectiveRights.Append("Traverse Folder / Execute File").Append(strHashSeparate)
                    End If

                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadData) = System.Security.AccessControl.FileSystemRights.ReadData))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadData) = System.Security.AccessControl.FileSystemRights.ReadData)))) Then
                        sbFileEffectiveRights.Append("List Folder / Read Data").Append(strHashSeparate)
                    End If
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadAttributes) = System.Security.AccessControl.FileSystemRights.ReadAttributes)) Then
                        sbFileEffectiveRights.Append("Read Attributes").Append(strHashSeparate)
                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadExtendedAttributes) = System.Security.AccessControl.FileSystemRights.ReadExtendedAttributes)) Then
                        sbFileEffectiveRights.Append("Read Extended Attributes").Append(strHashSeparate)
                    End If

                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteData) = System.Security.AccessControl.FileSystemRights.WriteData))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteData) = System.Security.AccessControl.FileSystemRights.WriteData)))) Then
                        sbFileEffectiveRights.Append("Create Files / Write Data").Append(strHashSeparate)
                    End If

                    If (((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.AppendData) = System.Security.AccessControl.FileSystemRights.AppendData))) AndAlso ((CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.AppendData) = System.Security.AccessControl.FileSystemRights.AppendData)))) Then
                        sbFileEffectiveRights.Append("Create Folders / Append Data").Append(strHashSeparate)
                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteAttributes) = System.Security.AccessControl.FileSystemRights.WriteAttributes)) Then
                        sbFileEffectiveRights.Append("Write Attributes").Append(strHashSeparate)
                    End If
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.WriteExtendedAttributes) = System.Security.AccessControl.FileSystemRights.WriteExtendedAttributes)) Then
                        sbFileEffectiveRights.Append("Write Extended Attributes").Append(strHashSeparate)
                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles) = System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles)) Then
                        sbFileEffectiveRights.Append("Delete Subfolders and Files").Append(strHashSeparate)
                    End If
                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.Delete) = System.Security.AccessControl.FileSystemRights.Delete)) Then
                        sbFileEffectiveRights.Append("Delete").Append(strHashSeparate)
                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ReadPermissions) = System.Security.AccessControl.FileSystemRights.ReadPermissions)) Then
                        sbFileEffectiveRights.Append("Read Permissions").Append(strHashSeparate)
                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.ChangePermissions) = System.Security.AccessControl.FileSystemRights.ChangePermissions)) Then
                        sbFileEffectiveRights.Append("Change Permissions").Append(strHashSeparate)
                    End If

                    If (CBool((objectAccessMask And System.Security.AccessControl.FileSystemRights.TakeOwnership) = System.Security.AccessControl.FileSystemRights.TakeOwnership)) Then
                        sbFileEffectiveRights.Append("Take Ownership").Append(strHashSeparate)
                    End If

                End If
            Catch ex As Exception
                ' Logged under the label TranslateAccessmask.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "TranslateAccessmask")
            End Try
            Return sbFileEffectiveRights.ToString
        End Function


        ''' <summary>
        ''' Maps the Generic Rights to the File system Rights
        ''' </summary>
        ''' <param name="OriginalRights"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function MapGenericRightsToFileSystemRights(ByVal OriginalRights As System.Security.AccessControl.FileSystemRights) As System.Security.AccessControl.FileSystemRights
            ' Starts from zero and ORs in the specific rights for each generic bit present.
            ' Specific bits already in OriginalRights are not carried into the result, so a mask
            ' with no generic bits returns 0.
            Dim Result As System.Security.AccessControl.FileSystemRights = 0

            ' Map generic rights to folder/file permissions.
            If ((OriginalRights And CType(AccessMask.GENERIC_EXECUTE, System.Security.AccessControl.FileSystemRights)) <> 0) Then
                ' GENERIC_EXECUTE adds ExecuteFile, ReadAttributes, ReadPermissions and
                ' Synchronize.
                Result = (Result Or (System.Security.AccessControl.FileSystemRights.ExecuteFile Or System.Security.AccessControl.FileSystemRights.ReadAttributes Or System.Security.AccessControl.FileSystemRights.ReadPermissions Or System.Security.AccessControl.FileSystemRights.Synchronize))
            End If

            If ((OriginalRights And CType(AccessMask.GENERIC_READ, System.Security.AccessControl.FileSystemRights)) <> 0) Then
                Result = (Result Or (System.Security.AccessControl.FileSystemRights.ReadData Or System.Security.AccessControl.FileSystemRights.ReadExtendedAttributes Or System.Security.AccessControl.FileSystemRights.ReadAttributes Or System.Security.AccessControl.FileSystemRights.ReadPermissions Or System.Security.AccessControl.FileSystemRights.Synchronize))
            End If

            ' Example: GENERIC_WRITE alone lists as Create Files / Write Data#Create Folders /
            ' Append Data#Write Attributes#Write Extended Attributes#Read Permissions#. That
            ' matches none of GetBasicCategory's strings, so it is reported as individual rights.
            If ((OriginalRights And CType(AccessMask.GENERIC_WRITE, System.Security.AccessControl.FileSystemRights)) <> 0) Then
                Result = (Result Or (System.Security.AccessControl.FileSystemRights.WriteData Or System.Security.AccessControl.FileSystemRights.AppendData Or System.Security.AccessControl.FileSystemRights.WriteExtendedAttributes Or System.Security.AccessControl.FileSystemRights.WriteAttributes Or System.Security.AccessControl.FileSystemRights.ReadPermissions Or System.Security.AccessControl.FileSystemRights.Synchronize))
            End If

            ' GENERIC_ALL sets FullControl, which on its own makes the listing Full Control#.
            If ((OriginalRights And CType(AccessMask.GENERIC_ALL, System.Security.AccessControl.FileSystemRights)) <> 0) Then
                Result = (Result Or System.Security.AccessControl.FileSystemRights.FullControl)
            End If

            ' Return final mapping.
            Return Result
        End Function


        ''' <summary>
        ''' Interprets the effective Rights from the Access mask.
        ''' Return the effective rights types,effective rights as string
        ''' </summary>
        ''' <param name="objectAccessMask">Filesystem Rights</param>
        ''' <param name="blnIsTypeGeneric">Check Whether it is Generic Type</param>
        ''' <param name="strSpecialPermissions">Special permissions if available else Empty string</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Private Function DecodeAccessMaskEffectiveRightsSearch(ByVal objectAccessMask As System.Security.AccessControl.FileSystemRights, ByRef blnIsTypeGeneric As Boolean, ByRef strSpecialPermissions As String) As String
            ' Builds the rights list and asks GetBasicCategory for a category name. When none
            ' fits, the '#'-terminated list is returned instead, and the flag passed back is True.
            Dim strReturnstr As String = String.Empty
            Dim strEffectiveRights As String = String.Empty
            Try
                strEffectiveRights = String.Empty

                ' strEffectiveRights is emptied on the line above, so this branch always runs.
                If (String.IsNullOrEmpty(strEffectiveRights) = True) Then

                    strEffectiveRights = InterpretAccesMaskEffectiveRightsSearch(objectAccessMask)
                    strEffectiveRights = GetBasicCategory(strEffectiveRights, blnIsTypeGeneric, strSpecialPermissions)
                    If blnIsTypeGeneric = True Then
                        strEffectiveRights = String.Empty
                        strEffectiveRights = strSpecialPermissions

                    End If

                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, "InterpretAccessMaskBasicRightsForDefaultreports")

            End Try
            Return strEffectiveRights

        End Function


        ''' <summary>
        ''' Returns the special permission if the effective Right is not among Generic permissions
        ''' </summary>
        ''' <param name="strAceRight"></param>
        ''' <param name="blnIsSpecial"></param>
        ''' <param name="SpecialPermissions"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBasicCategory(ByVal strAceRight As String, ByRef blnIsSpecial As Boolean, ByRef SpecialPermissions As String) As String
            ' Maps an exact '#'-terminated rights list to a standard permission name. Any other
            ' list sets blnIsSpecial to True and copies the input into SpecialPermissions, which
            ' is otherwise left as received. The candidate strings all differ, so at most one
            ' check matches.
            Dim strgeneric As String = String.Empty
            Try
                blnIsSpecial = False
                ' Some checks ignore case and two use Ordinal. Lists built from the fixed labels
                ' match the same way under either mode.
                If (String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase)) Then
                    strgeneric = "Read"

                End If

                If (String.Equals(strAceRight, "Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#", StringComparison.InvariantCultureIgnoreCase) = True) Then
                    strgeneric = "Write"

                End If

                If (String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#", StringComparison.Ordinal) = True) Then
                    strgeneric = "Read and Write"

                End If
                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) = True) Then
                    strgeneric = "Read,Write and Execute"

                End If
                ' Also accepts the literal Read and ExecuteM#; ModifyM# below works the same way
                ' for Modify.
                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) = True) Or String.Equals(strAceRight, "Read and ExecuteM#", StringComparison.InvariantCultureIgnoreCase) Then
                    strgeneric = "Read and Execute (List Folder Contents)"

                End If

                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) = True) Or String.Equals(strAceRight, "ModifyM#", StringComparison.InvariantCultureIgnoreCase) Then
                    strgeneric = "Modify"

                End If
                ' Reached only for a mask holding all thirteen labelled rights but not every
                ' FullControl bit. A complete mask gives Full Control#, which matches nothing here
                ' and is returned as the special value Full Control.
                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete Subfolders and Files#Delete#Read Permissions#Change Permissions#Take Ownership#", StringComparison.Ordinal) = True) Then
                    strgeneric = "Full Control"
                End If

                ' An empty strgeneric means no candidate matched.
                If String.IsNullOrEmpty(strgeneric) Then
                    blnIsSpecial = True
                    SpecialPermissions = strAceRight

                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetBasicCategory))
            End Try
            Return strgeneric
        End Function


        ''' <summary>
        ''' Performs the same matching as GetBasicCategory without the M# alternates, but returns
        ''' the name followed by '#'; Read and Write comes back as Read#Write#. No match returns an
        ''' empty string, with blnIsSpecial set to True and the input copied into
        ''' SpecialPermissions.
        ''' </summary>
        Public Function GetBasicCategorySpecial(ByVal strAceRight As String, ByRef blnIsSpecial As Boolean, ByRef SpecialPermissions As String) As String
            Dim strgeneric As String = String.Empty
            Dim sbGeneric As New StringBuilder
            Dim strHash As String = "#"
            Try
                blnIsSpecial = False
                If (String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase)) Then
                    strgeneric = "Read"
                    sbGeneric.Append(strgeneric).Append(strHash)
                End If

                If (String.Equals(strAceRight, "Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#", StringComparison.InvariantCultureIgnoreCase) = True) Then
                    strgeneric = "Write"
                    sbGeneric.Append(strgeneric).Append(strHash)
                End If

                If (String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#", StringComparison.Ordinal) = True) Then
                    strgeneric = "Read and Write"
                    sbGeneric.Append("Read").Append(strHash).Append("Write").Append(strHash)
                End If
                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) = True) Then
                    strgeneric = "Read,Write and Execute"
                    sbGeneric.Append(strgeneric).Append(strHash)
                End If

                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) = True) Then
                    strgeneric = "Read and Execute (List Folder Contents)"
                    sbGeneric.Append(strgeneric).Append(strHash)

                End If

                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) = True) Then
                    strgeneric = "Modify"
                    sbGeneric.Append(strgeneric).Append(strHash)
                End If
                If (String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete Subfolders and Files#Delete#Read Permissions#Change Permissions#Take Ownership#", StringComparison.Ordinal) = True) Then
                    strgeneric = "Full Control"
                    sbGeneric.Append(strgeneric).Append(strHash)
                End If
                If String.IsNullOrEmpty(sbGeneric.ToString) Then
                    blnIsSpecial = True
                    SpecialPermissions = strAceRight

                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLS_NAME, NameOf(GetBasicCategorySpecial))
            End Try
            Return sbGeneric.ToString
        End Function

        ''' <summary>
        ''' Translates a Security Identifier into an account name
        ''' </summary>
        ''' <param name="sid">Security Identifier</param>
        ''' <param name="systemname">System Name</param>
        ''' <param name="username">User name</param>
        ''' <param name="Type">Type</param>
        ''' <returns>Account name</returns>
        ''' <remarks></remarks>
        Public Function TranslateAccountSid(ByVal sid As System.Security.Principal.SecurityIdentifier, ByVal systemname As String, ByRef username As String, ByRef Type As String) As String

            ' Resolves the SID on systemname with two LookupAccountSid calls. It returns
            ' Domain\name, only the name when the domain part is empty, or Unknown Account when
            ' both parts are empty; the same text is written to username.
            Dim cchName As Integer
            Dim referencedDomainName As String = ""
            Dim lngReturn As Long = 0

            ' A fixed 101-byte buffer receives the SID's binary form, which GetBinaryForm writes
            ' from offset 0.
            Dim rSid(100) As Byte
            'number of chars in Name & ReferencedDomainName
            cchName = 0
            Dim lprivilege As String = String.Empty
            Dim referencedDName As String = String.Empty
            Dim cchReferencedDomainName As Integer = 0
            Dim peUse As Long
            Try
                ' username is emptied first, so an exception returns an empty string rather than
                ' Unknown Account.
                username = String.Empty
                ' Get binary form of SID
                sid.GetBinaryForm(rSid, 0)

                ' First run to get buffer lengths
                lngReturn = Hyper_V_Suite_Common.mGlob.LookupAccountSid(systemname, rSid, lprivilege, cchName, referencedDName, cchReferencedDomainName, peUse)

                ' The buffers are sized from the lengths the first call left in cchName and
                ' cchReferencedDomainName, plus one character each, and filled with spaces for the
                ' second call to overwrite.
                lprivilege = StrDup(cchName + 1, " ")
                referencedDName = StrDup(cchReferencedDomainName + 1, " ")

                ' Second run to get data
                lngReturn = Hyper_V_Suite_Common.mGlob.LookupAccountSid(systemname, rSid, lprivilege, cchName, referencedDName, cchReferencedDomainName, peUse)

                ' Only the first cch characters of each buffer are kept. Example: domain BUILTIN
                ' and name Administrators give BUILTIN\Administrators, while an empty domain gives
                ' \name, which the next line turns into name.
                referencedDomainName = referencedDName.Substring(0, cchReferencedDomainName) & "\" & lprivilege.Substring(0, cchName)
                ' Replace removes every backslash, not only the leading one, and Trim strips the
                ' spaces. When both parts are empty, the text \ becomes empty and the result is
                ' Unknown Account.
                If referencedDomainName.StartsWith("\") Then referencedDomainName = Trim(referencedDomainName.Replace("\", ""))
                If String.IsNullOrEmpty(referencedDomainName) Then
                    username = "Unknown Account"

                Else
                    username = referencedDomainName

                End If
            Catch ex As Exception
                referencedDomainName = ""
            Finally
                lprivilege = Nothing
                referencedDName = Nothing

            End Try
            ' Returns the value just written to username, so callers can use either the result or
            ' the ByRef output.
            Return username

        End Function



        ''' <summary>
        ''' Generic access rights of the Access mask.
        ''' Source(http://technet.microsoft.com/en-us/library/cc227334.aspx)
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum AccessMask As Integer
            ' Generic rights 
            GENERIC_READ = &H80000000       ' Maps to FILE_GENERIC_READ 
            ''' <summary>
            ''' Each generic right is a single high bit. GENERIC_READ on the line above occupies the
            ''' sign bit of the Integer, so it is negative as written, which does not affect the
            ''' bitwise And tests that use it.
            ''' </summary>
            GENERIC_WRITE = &H40000000       ' Maps to FILE_GENERIC_WRITE 
            GENERIC_EXECUTE = &H20000000       ' Maps to FILE_GENERIC_EXECUTE 
            GENERIC_ALL = &H10000000      ' Maps to FILE_GENERIC_ALL
        End Enum

        ''' <summary>
        ''' Windows defines several collections of specific and standard rights to bundle operations as frequently requested groups. 
        ''' FILE_GENERIC_EXECUTE 
        ''' The FILE_GENERIC_EXECUTE collection of rights are designed to be used on files or folders that need to be executed to function correctly.
        ''' FILE_GENERIC_READ 
        ''' The FILE_GENERIC_READ collection of rights are designed to be used on files or folders that need to be read but not modified.
        ''' FILE_GENERIC_WRITE
        ''' The FILE_GENERIC_WRITE collection of rights are designed to be used on files or folders that need only to be written to.
        ''' FILE_GENERIC_ALL 
        ''' The FILE_GENERIC_ALL collection of rights contain all rights applicable to a file and represents the maximum rights that can be granted on a file or folder.
        ''' Source(http://technet.microsoft.com/en-us/library/cc227334.aspx)
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum FILE_GENERIC As Integer
            FILE_GENERIC_EXECUTE = &H1200A0
            FILE_GENERIC_READ = &H120089
            FILE_GENERIC_WRITE = &H120116
            FILE_GENERIC_ALL = &H1F01FF
        End Enum

        ''' <summary>
        ''' ReplicationHealth values from WMI are cast to this enum and printed with ToString, so
        ''' each number must equal the one WMI reports for that condition; the member names are the
        ''' words that appear in reports.
        ''' </summary>
        Public Enum ReplicationHealth
            NotApplicable = 0
            Ok = 1
            Warning = 2
            Critical = 3
        End Enum

        ''' <summary>
        ''' GetReplicationInfo casts and prints ReplicationState through this enum, while
        ''' GetReplicationDetails prints the raw number.
        ''' </summary>
        Public Enum ReplicationState
            Disabled = 0
            Ready = 1
            WaitingForIrCompletion = 2
            Replicating = 3
            PrimarySyncedReplicationComplete = 4
            RecoveryRecovered = 5
            RecoveryCommitted = 6
            Suspended = 7
            Critical = 8
            WaitingForStartResynchronize = 9
            Resynchronizing = 10
            ResynchronizeSuspended = 11
            RecoveryInProgress = 12
            FailbackInProgress = 13
            FailbackComplete = 14

        End Enum

        ''' <summary>
        ''' Used for ReplicationMode in GetReplicationInfo; for example 3 prints as Replica.
        ''' </summary>
        Public Enum ReplicationMode
            None = 0
            Primary = 1
            Recovery = 2
            Replica = 3
            ExtendedReplica = 4
        End Enum

        ''' <summary>
        ''' Starts at 2, so a disk Type of 0 or 1 would print as its number.
        ''' </summary>
        Public Enum HardDiskType
            Fixed = &H2
            Dynamic = &H3
            Differencing = &H4
        End Enum

    End Module
End Namespace
