' Reads saved report settings and report status rows from either an Access (MDB) file through ADO
' or a SQL back end. Each step picks its path from ADConnectionManager.BackEndDatabase. Each
' method opens a connection, runs one query, copies column values into ByRef arguments, and then
' closes the recordset and connection with the helpers for that back end. GetReportCollectionDate
' builds a status query for a resource label and passes it to GetReportStatusWithTableName, which
' fills a status word and a date text. MakeForcedRefresh takes a report date string and asks the
' user whether to collect the report again. Most methods catch errors and write them to the log,
' while GetStartupWizardSetting returns False instead.
Imports System.Collections.ObjectModel
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SELLETOCommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Constants"

#End Region

#Region "CPowerSearch-Save Searched Results-Account Enumeration"

    ''' <summary>
    ''' Get the Saved Search Account Enumeration Details 
    ''' </summary>
    ''' <param name="strTaskName"></param>
    ''' <param name="strTabName"></param>
    ''' <param name="dctSelectedDC"></param>
    ''' <param name="iDCoptionSelected"></param>
    ''' <param name="dctSelectedWK"></param>
    ''' <remarks></remarks>
    Public Sub GetSavedSearchAccountEnumerationDetails(ByVal strTaskName As String, ByVal strTabName As String, _
                                                       ByRef dctSelectedDC As Dictionary(Of String, String), _
                                                       ByRef iDCoptionSelected As Integer, _
                                                       ByRef dctSelectedWK As Dictionary(Of String, String))
        Dim blnConnectionOpen As Boolean
        Dim objConn As Object = Nothing
        Dim objRSADType As Object = Nothing
        blnConnectionOpen = False
        Dim blnRecordSetOpen As Boolean = False

        Try

            ' On MDB a new ADO connection is opened on the file path from DbName. On SQL, objConn
            ' goes to OpenDBConnectionEx with the single SQL database name, and its Boolean result
            ' decides whether anything is read.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                blnConnectionOpen = mGlob.OpenConnection(objConn, GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnConnectionOpen = OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If

            If blnConnectionOpen Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRSADType = CreateObject("ADODB.Recordset")
                    ' Uses a forward-only, client-side cursor. The task name is wrapped by Quotes
                    ' inside the WHERE clause, so every saved row for that task is read.
                    blnRecordSetOpen = mGlob.OpenRecordSet(objRSADType, "Select * from [tblAccountEnumerationInfo] where [TaskName]=" & Quotes(strTaskName), objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' On SQL the table name is composed from the shared table prefix, the
                    ' power-search resource prefix and tblAccountEnumerationInfo, all inside one
                    ' pair of brackets.
                    blnRecordSetOpen = mGlob.OpenRecordsetEx(objConn, objRSADType, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblAccountEnumerationInfo] where [TaskName]=" & Quotes(strTaskName))
                End If

                If blnRecordSetOpen Then
                    ' Rows are read only when no VB error number is pending at this point.
                    If Err.Number = 0 Then
                        ' Each row can add one domain controller entry and one workstation entry,
                        ' keyed by server name and mapping to its domain name.
                        Do While Not objRSADType.Eof
                            '*************1. Get Domain Selected Details  
                            If Not String.IsNullOrEmpty(objRSADType("DCServerName").Value.ToString()) And Not dctSelectedDC.ContainsKey(objRSADType("DCServerName").Value.ToString()) Then
                                dctSelectedDC.Add(objRSADType("DCServerName").Value.ToString(), objRSADType("DCDomainName").Value.ToString())
                            End If

                            ' This is overwritten on every row, so the caller gets the value from
                            ' the last row read. The text is converted to Integer implicitly, and
                            ' a non-numeric value raises an error that ends the loop and is
                            ' logged.
                            iDCoptionSelected = objRSADType("DCOption").Value.ToString()

                            '*************2. Get WorkStation Selected Details  
                            If Not String.IsNullOrEmpty(objRSADType("WkServerName").Value.ToString()) And Not dctSelectedWK.ContainsKey(objRSADType("WkServerName").Value.ToString()) Then
                                dctSelectedWK.Add(objRSADType("WkServerName").Value.ToString(), objRSADType("WkDomainName").Value.ToString())
                            End If

                            objRSADType.Movenext()
                        Loop
                    End If

                    ' The recordset and connection are released with the helper for the active
                    ' back end. The connection is closed even when the recordset did not open.
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(objRSADType, True)
                    Else
                        CloseRecordsetEx(objRSADType)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If
        Catch ex As Exception
            ' A failure part way through leaves the dictionaries holding the entries added before
            ' it.
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "GetSavedSearchSearchAccountDetails")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the Report Status with Table Name
    ''' </summary>
    ''' <param name="strQuery">Refers to the Select Query</param>
    ''' <param name="Astr_DbName">Refers to the Database Name</param>
    ''' <param name="ReportGeneratedDate">Refers to the Report Generated DateTime</param>
    ''' <param name="ReportStatus">Returns the Report Status</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReportStatusWithTableName(ByRef strQuery As String, ByVal Astr_DbName As String, ByRef ReportGeneratedDate As String, ByRef ReportStatus As String) As String

        Dim lngErr As Integer
        Dim intErr As Short
        Dim objConnection As Object = Nothing
        Dim objRSADType As Object = Nothing
        Dim ConnectionStatus As String = String.Empty

        intErr = 0
        Dim strErrDesc As String = String.Empty

        Try
            ' MDB opens the Jet 4.0 provider directly with Astr_DbName as the file path. SQL hands
            ' the name to OpenDBConnectionEx and ignores its result, relying on the State check
            ' below instead.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConnection = CreateObject("ADODB.Connection")
                objRSADType = CreateObject("ADODB.Recordset")
                objConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
            Else
                OpenDBConnectionEx(objConnection, Astr_DbName)
            End If

            ' State is used as a Boolean, so any nonzero ADO state lets the query run.
            If objConnection.State Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' A read-only, forward-only cursor is used because only the first row is
                    ' examined.
                    objRSADType.Open(strQuery, objConnection, CursorType.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    mGlob.OpenRecordsetEx(objConnection, objRSADType, strQuery)
                End If

                If objRSADType.State Then
                    ' No matching row means the report was never collected, and both outputs get
                    ' fixed texts.
                    If objRSADType.EOF Then
                        ReportStatus = "NotCollected"
                        ReportGeneratedDate = "Not Collected"
                    Else
                        ' Status code C maps to Canceled and D maps to Done, each taking the row's
                        ' ReportDate as text. Any other code leaves both ByRef outputs as the
                        ' caller passed them.
                        If objRSADType("ReportStatus").Value = "C" Then
                            ReportStatus = "Canceled"
                            ReportGeneratedDate = objRSADType("ReportDate").Value.ToString()
                        ElseIf objRSADType("ReportStatus").Value = "D" Then
                            ReportStatus = "Done"
                            ReportGeneratedDate = objRSADType("ReportDate").Value.ToString()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' The error is logged, and logged again when its number differs from -2147467259.
            ' ReportStatus becomes Error, while ReportGeneratedDate keeps whatever value it held
            ' before the failure.
            lngErr = Err.Number
            strErrDesc = Err.Description
            mGlob.WriteToLog(lngErr, strErrDesc, "modGlob", "GetReportStatusWithTableName")
            If lngErr <> -2147467259 Then
                mGlob.WriteToLog(lngErr, strErrDesc, "modGlob", "GetReportStatusWithTableName")
            End If
            ReportStatus = "Error"
        Finally
            ' Cleanup runs after success and failure alike. The wait cursor is set, and each ADO
            ' object is closed only if it exists and reports a nonzero state, then released.
            Cursor.Current = Cursors.WaitCursor

            If Not objRSADType Is Nothing AndAlso objRSADType.State Then
                objRSADType.Close()
            End If

            If Not objConnection Is Nothing AndAlso objConnection.State Then
                objConnection.Close()
            End If
            objConnection = Nothing
            objRSADType = Nothing

        End Try

        ' The returned string is the same value written to the ReportStatus argument.
        Return ReportStatus

    End Function

    ''' <summary>
    ''' Return the Report Status and Report Collection Date
    ''' </summary>
    ''' <param name="strResource">Refers to the Report Label</param>
    ''' <param name="ReportGenerated">Refers to the Report Collection Date</param>
    ''' <param name="Status">Refers to the Report Status</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReportCollectionDate(ByVal strResource As String, ByRef ReportGenerated As String, ByRef Status As String) As Boolean

        Dim strConnStr As String = String.Empty

        Try

            ' Three labels are recognised. Any other label builds no query and leaves
            ' ReportGenerated and Status unchanged.
            If strResource = "Resources-Folders" Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Folder and file status rows are keyed by the local host name with two
                    ' leading backslashes, plus the report name. The SQL form reads
                    ' ResourcetblStatus under the shared table prefix.
                    strConnStr = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                Else
                    strConnStr = "Select ReportStatus,ReportDate from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Folders")
                End If

                ' IIf evaluates both DbName and SingleSQLDbName before choosing, then passes the
                ' database name that matches the back end. The status and date come back through
                ' the ByRef arguments.
                GetReportStatusWithTableName(strConnStr, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, Status)
            ElseIf strResource = "Resources-Files" Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    strConnStr = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                Else
                    strConnStr = "Select ReportStatus,ReportDate from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & "ResourcetblStatus] Where Src=" & Quotes("\\" & GObj_DataHandler.GStr_Host) & " And ReportName = " & Quotes("Files")
                End If

                GetReportStatusWithTableName(strConnStr, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Resources"), GObj_DataHandler.SingleSQLDbName("Resources")), ReportGenerated, Status)
            ElseIf strResource = "Domains-Shares" Then
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Share status is keyed by the current domain name rather than the host, and
                    ' is read from the Domains database (StandardDomtblStatus on SQL).
                    strConnStr = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes("Shares")
                Else
                    strConnStr = "Select ReportStatus,ReportDate from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & "StandardDomtblStatus] Where Src=" & Quotes(GObj_DataHandler.GStr_Domain) & " And ReportName = " & Quotes("Shares")
                End If

                GetReportStatusWithTableName(strConnStr, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, GObj_DataHandler.DbName("Domains"), GObj_DataHandler.SingleSQLDbName("Domains")), ReportGenerated, Status)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "GetReportCollectionDate")
        End Try

    End Function

    ''' <summary>
    ''' Check the previous report is collected, if collected we ask the user if user wants to collect report again or not
    ''' </summary>
    ''' <param name="ReportGeneratedDate"></param>
    ''' <param name="ShowDialog"></param>
    ''' <param name="blnForced"></param>
    ''' <remarks></remarks>
    Public Sub MakeForcedRefresh(ByVal ReportGeneratedDate As String, ByRef ShowDialog As Boolean, ByRef blnForced As Boolean)
        Dim result As System.Windows.Forms.DialogResult = New System.Windows.Forms.DialogResult()
        Dim StrReportDateTime As String = String.Empty

        Try
            ' The prompt appears only in interactive mode (GStr_Interactive equal to Y) and only
            ' when a non-empty date is supplied. Otherwise both flags keep their incoming values.
            If GObj_DataHandler.GStr_Interactive = "Y" Then
                If (ReportGeneratedDate IsNot Nothing) AndAlso (ReportGeneratedDate <> String.Empty) Then
                    ' CDate parses the stored text, which is then reformatted as day, abbreviated
                    ' month, four-digit year and 12-hour time with AM/PM. Text that CDate cannot
                    ' parse raises an error that is logged, and no prompt is shown.
                    StrReportDateTime = CDate(ReportGeneratedDate).ToString("dd MMM, yyyy, hh:mm:ss tt")
                    result = MessageBox.Show("The report has been collected on " & StrReportDateTime & ". Do you want to refresh the report?", "SELLETO", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    ' Only a Yes answer sets the two flags. A No answer leaves them exactly as the
                    ' caller passed them.
                    If result = System.Windows.Forms.DialogResult.Yes Then

                        ShowDialog = True
                        blnForced = True

                    End If
                End If

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "MakeForcedRefresh")
        End Try

    End Sub


    ''' <summary>
    ''' Returns True once at least one row of tblCustomPropertySettings in the Filter database has
    ''' been read; an empty table or any error gives False. The value of a row whose Property Name
    ''' is Startup is copied to strShowActionPane, and if several such rows exist the last one read
    ''' wins.
    ''' </summary>
    Public Function GetStartupWizardSetting(Optional ByRef strShowActionPane As String = "", Optional ByRef strAutoHideMode As String = "") As Boolean
        Dim blnConnectionOpen As Boolean
        Dim objConn As Object = Nothing
        Dim objRSADType As Object = Nothing
        Dim blnRecordSetOpen As Boolean = False
        blnConnectionOpen = False

        Try

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                objRSADType = CreateObject("ADODB.Recordset")
                blnConnectionOpen = mGlob.OpenConnection(objConn, GObj_DataHandler.DbName("Filter"))
            Else
                blnConnectionOpen = OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Filter"))
            End If

            If blnConnectionOpen Then

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' The MDB path opens a dynamic, pessimistic, client-side cursor over the whole
                    ' settings table. The SQL path builds the bracketed table name from the shared
                    ' prefix and the Filter resource prefix.
                    blnRecordSetOpen = mGlob.OpenRecordSet(objRSADType, "Select * from tblCustomPropertySettings", objConn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnRecordSetOpen = mGlob.OpenRecordsetEx(objConn, objRSADType, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings]")
                End If

                If blnRecordSetOpen Then
                    Do While Not objRSADType.EOF
                        ' Only the Startup property is matched, and every other property name is
                        ' passed over.
                        Select Case objRSADType("Property Name").Value
                            Case "Startup"
                                strShowActionPane = objRSADType("Property Value").Value
                        End Select
                        objRSADType.MoveNext()
                        ' This is assigned inside the loop, so the result stays False when the
                        ' table has no rows.
                        GetStartupWizardSetting = True
                    Loop

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(objRSADType, True)
                    Else
                        CloseRecordsetEx(objRSADType)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If
        Catch ex As Exception
            GetStartupWizardSetting = False
        Finally
            ' The close helpers also run here so that the recordset and connection are released
            ' when an error skipped the closing steps in the Try block.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseRecordset(objRSADType, True)
            Else
                CloseRecordsetEx(objRSADType)
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Function

End Module
End Namespace
