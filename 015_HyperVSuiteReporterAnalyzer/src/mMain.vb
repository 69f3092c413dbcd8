Option Strict Off
Option Explicit On

Imports Hyper_V_Suite_Common

''' <summary>
''' The analyzer's globals and report helpers, as the monitor analyzer's modGlob and the report
''' engine's DatabaseHelpers hold them: the application path and current resource behind
''' DataHandler.GStr_Path and GStr_Resource, the filter and custom view saved for a report tab in
''' HyperVInfo.src (tblFilter, tblCustomView), and the collection status of a report read from its
''' database (tblStatus, tblError).
''' </summary>
Partial Public Module mMain

    Public GStr_AppPath As String
    Public GStr_ResourceName As String

    ''' <summary>
    ''' Creates an empty Access database. ADOX raises an error when the file already exists, so
    ''' False means the file was there or could not be made.
    ''' </summary>
    Public Function CreateMDB(ByRef AStr_Path As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lobj_Cat As Object
        CreateMDB = True
        lobj_Cat = CreateObject("ADOX.Catalog")
        lobj_Cat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_Path)
        lobj_Cat = Nothing
        Exit Function
ErrorHandler:
        CreateMDB = False
    End Function

    ''' <summary>
    ''' Joins the Conditions of every tblFilter row saved for the current resource and tab (and the
    ''' domain and host when set), in Sno order, and wraps the result in parentheses. Each stored
    ''' row carries its own leading And/Or. No filter gives "".
    ''' </summary>
    Public Function GetFilter(ByRef AObj_DataHandler As DataHandler) As String
        On Error GoTo ErrorHandler
        Dim lobj_Conn As Object = Nothing, lobj_RS As Object = Nothing
        Dim lstr_SQLQuery As String
        Dim lstr_FilterCondition As String = ""
        Dim lstr_InfoTable As String = String.Empty
        Dim lstValues As New List(Of String)

        With AObj_DataHandler
            If ADConnectionManager.BackEndDatabase = 0 Then
                lobj_Conn = CreateObject("ADODB.Connection")
                lobj_RS = CreateObject("ADODB.Recordset")
                lobj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .DbName("Filter"))
            Else
                OpenDBConnectionEx(lobj_Conn, ADConnectionManager.GetSQLDBName())
                lstr_InfoTable = ADConnectionManager.GetSQLTablesName & "Info"
            End If

            If lobj_Conn.State Then
                lstr_SQLQuery = "Select * from [" & lstr_InfoTable & "tblFilter] Where " & TabCondition(AObj_DataHandler, lstValues) & " Order By Sno"
                lobj_RS = OpenRecordsetWithValues(lobj_Conn, lstr_SQLQuery, lstValues)
                If lobj_RS.State Then
                    Do Until lobj_RS.EOF
                        lstr_FilterCondition = lstr_FilterCondition & lobj_RS("Conditions").Value
                        lobj_RS.MoveNext()
                    Loop
                    lobj_RS.Close()
                End If
                lobj_Conn.Close()
            End If
            lobj_Conn = Nothing : lobj_RS = Nothing
        End With

Cleanup:
        If Len(lstr_FilterCondition) <> 0 Then lstr_FilterCondition = "(" & lstr_FilterCondition & ")"
        GetFilter = lstr_FilterCondition
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(lobj_RS)
            CloseConnection(lobj_Conn)
        Else
            CloseRecordsetEx(lobj_RS)
            CloseDBConnectionEx(lobj_Conn)
        End If
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "mMain", "GetFilter")
        Resume Cleanup
    End Function

    ''' <summary>
    ''' The field list (SFields) of the first tblCustomView row saved for the current resource and
    ''' tab (and the domain and host when set), or "" when the tab shows its default columns.
    ''' </summary>
    Public Function GetCustom(ByRef AObj_DataHandler As DataHandler) As String
        On Error GoTo ErrorHandler
        Dim lobj_Conn As Object = Nothing, lobj_RS As Object = Nothing
        Dim lstr_SQLQuery As String
        Dim lstr_Fields As String = ""
        Dim lstr_InfoTable As String = String.Empty
        Dim lstValues As New List(Of String)

        With AObj_DataHandler
            If ADConnectionManager.BackEndDatabase = 0 Then
                lobj_Conn = CreateObject("ADODB.Connection")
                lobj_RS = CreateObject("ADODB.Recordset")
                lobj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .DbName("CustomView"))
            Else
                OpenDBConnectionEx(lobj_Conn, ADConnectionManager.GetSQLDBName())
                lstr_InfoTable = ADConnectionManager.GetSQLTablesName & "Info"
            End If

            If lobj_Conn.State Then
                lstr_SQLQuery = "Select SFields from [" & lstr_InfoTable & "tblCustomView] Where " & TabCondition(AObj_DataHandler, lstValues)
                lobj_RS = OpenRecordsetWithValues(lobj_Conn, lstr_SQLQuery, lstValues)
                If lobj_RS.State Then
                    If Not lobj_RS.EOF Then lstr_Fields = lobj_RS("SFields").Value
                    lobj_RS.Close()
                End If
                lobj_Conn.Close()
            End If
            lobj_Conn = Nothing : lobj_RS = Nothing
        End With

Cleanup:
        GetCustom = lstr_Fields
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(lobj_RS)
            CloseConnection(lobj_Conn)
        Else
            CloseRecordsetEx(lobj_RS)
            CloseDBConnectionEx(lobj_Conn)
        End If
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "mMain", "GetCustom")
        Resume Cleanup
    End Function

    ''' <summary>
    ''' The status of a collection: "NotCollected" (no tblStatus row for AStr_Key, and StatusOf when
    ''' given), "Canceled" (C), "Done" (D), or "Error". Rows in tblError are listed when
    ''' ABShowMessage is set (a window runs the collection) and then deleted. On SQL Server the
    ''' tables carry GetSQLTablesName &amp; TimeStamp &amp; strResname in front.
    ''' </summary>
    Public Function GetReportStatus(ByRef AStr_Key As String, ByVal StatusOf As String, ByVal Astr_DbName As String, ByVal ABShowMessage As Boolean,
                                    ByVal strResname As String, ByRef ReportGeneratedDate As String, ByVal TimeStamp As String) As String
        On Error GoTo ErrorHandler
        Dim Cn_SQL As Object = Nothing, Rs_SQL As Object = Nothing
        Dim StrStatusInfo As String = String.Empty
        Dim strErrTable As String, strStatusTable As String
        Dim strErrors As String

        If ADConnectionManager.BackEndDatabase = 0 Then
            Cn_SQL = CreateObject("ADODB.Connection")
            Rs_SQL = CreateObject("ADODB.Recordset")
            Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
            strErrTable = "tblError"
            strStatusTable = "tblStatus"
        Else
            OpenDBConnectionEx(Cn_SQL, Astr_DbName)
            strErrTable = "[" & ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblError]"
            strStatusTable = "[" & ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblStatus]"
        End If

        If Cn_SQL.State Then
            If HasData("Select * from " & strErrTable & " order by Src", Astr_DbName) Then
                If ABShowMessage Then
                    strErrors = "Unable to collect the following information:" & vbCrLf
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Rs_SQL.Open("Select * from " & strErrTable & " order by Src", Cn_SQL, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                    Else
                        OpenRecordsetEx(Cn_SQL, Rs_SQL, "Select * from " & strErrTable & " order by Src")
                    End If
                    Do Until Rs_SQL.EOF
                        strErrors = strErrors & vbCrLf & Rs_SQL("Src").Value & " - " & Rs_SQL("ErrorItemName").Value & ": " & Rs_SQL("ErrorMessage").Value
                        Rs_SQL.MoveNext()
                    Loop
                    Rs_SQL.Close()
                    MsgBox(strErrors, MsgBoxStyle.Exclamation, GStr_MsgCap)
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Zap(strErrTable, Astr_DbName)
                Else
                    ZapSQLTable(strErrTable, Astr_DbName)
                End If
                StrStatusInfo = "Error"
            End If

            ' The status row replaces "Error" when it reads C or D, and no row at all gives
            ' "NotCollected".
            Dim lstValues As New List(Of String) From {AStr_Key}
            If StatusOf <> "" Then lstValues.Add(StatusOf)
            Rs_SQL = OpenRecordsetWithValues(Cn_SQL, "Select ReportStatus,ReportDate from " & strStatusTable & " Where Src=?" & IIf(StatusOf = "", "", " And ReportName=?"), lstValues)
            If Rs_SQL.State Then
                If Rs_SQL.EOF Then
                    StrStatusInfo = "NotCollected"
                    ReportGeneratedDate = "Not Collected"
                ElseIf Rs_SQL("ReportStatus").Value = "C" Then
                    StrStatusInfo = "Canceled"
                    ReportGeneratedDate = Rs_SQL("ReportDate").Value.ToString
                ElseIf Rs_SQL("ReportStatus").Value = "D" Then
                    StrStatusInfo = "Done"
                    ReportGeneratedDate = Rs_SQL("ReportDate").Value.ToString
                End If
            End If
        End If

Cleanup:
        If Not Rs_SQL Is Nothing Then
            If Rs_SQL.State Then Rs_SQL.Close()
        End If
        If Not Cn_SQL Is Nothing Then
            If Cn_SQL.State Then Cn_SQL.Close()
        End If
        GetReportStatus = StrStatusInfo
        Exit Function
ErrorHandler:
        If ABShowMessage And Err.Number <> -2147467259 Then MsgBox(Err.Description, MsgBoxStyle.Exclamation, GStr_MsgCap)
        WriteToLog(Err.Number, Err.Description, "mMain", "GetReportStatus")
        StrStatusInfo = "Error"
        Resume Cleanup
    End Function

    ' The rows of tblFilter / tblCustomView saved for the current resource and tab, and the domain
    ' and host when set: the condition, with its values added to lstValues in order.
    Private Function TabCondition(ByVal AObj_DataHandler As DataHandler, ByVal lstValues As List(Of String)) As String
        With AObj_DataHandler
            TabCondition = "RLevel=? And STab=?"
            lstValues.Add(.GStr_Resource) : lstValues.Add(.GStr_Tab)
            If Len(.GStr_Domain) <> 0 Then TabCondition &= " And DomainName=?" : lstValues.Add(.GStr_Domain)
            If Len(.GStr_Host) <> 0 Then TabCondition &= " And [Host Name]=?" : lstValues.Add(.GStr_Host)
        End With
    End Function

End Module

Namespace DBGlobals
    ''' <summary>
    ''' The SQL Server database that holds the report tables when SQL Server is the back end.
    ''' </summary>
    Friend NotInheritable Class SQLManager

        Public Shared Function CheckSQLExistence(ByVal SQLDBName As String) As Boolean
            Return CheckSQLdbExistence(SQLDBName)
        End Function

        ''' <summary>Creates the database on the SQL Server of the connection settings.</summary>
        Public Shared Function CreateSQLDatabase(ByVal SQLDBName As String) As Boolean
            Dim lobj_SQLConnection As Object = Nothing
            CreateSQLDatabase = False
            Try
                If ADConnectionManager.BackEndDatabase <> 0 Then
                    If OpenDBConnectionEx(lobj_SQLConnection, "Master") Then
                        lobj_SQLConnection.Execute("Create database [" & Replace(SQLDBName, "]", "]]") & "]", , adExecuteNoRecords)
                        CreateSQLDatabase = True
                    End If
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "SQLManager", "CreateSQLDatabase")
            Finally
                CloseDBConnectionEx(lobj_SQLConnection)
            End Try
        End Function

    End Class
End Namespace
