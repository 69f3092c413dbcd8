' Copies the current report's criteria rows for the active task from the source database into the
' reports database's tblReportConfig table. Each method opens both connections, through Jet OLE DB
' for an MSAccess back end or OpenDBConnectionEx otherwise. It then reads the rows that match
' _taskName and the current "Report Name" of _recordset, inserts one config row per source row,
' and closes everything. SaveCriteria1Config stores Criteria1 under Name, while
' SaveCriteria2Config stores a Detail value whose form depends on the report number.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports WelraTor
Imports NorbeVo
Partial Friend Class ReportExportForm
	Inherits Form

	Private Sub SaveCriteria1Config(Optional ByRef criteria1 As String = Nothing)
		Dim sourceConnection, reportsConnection, rs As Object
		sourceConnection = Nothing
		reportsConnection = Nothing
		rs = Nothing
		If BackEndDatabase = Database.MSAccess Then
			sourceConnection = CreateObject("ADODB.Connection")
			reportsConnection = CreateObject("ADODB.Connection")
			rs = CreateObject("ADODB.Recordset")
			sourceConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CurrentPath("ARKInfo.src", True))
			reportsConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
		Else
			' The reports connection is opened only when the source connection succeeds.
			If OpenDBConnectionEx(sourceConnection, ADConnectionManager.GetSQLDBName) Then
				OpenDBConnectionEx(reportsConnection, _dataHandler.SingleSQLDbName("Reports"))
			End If
		End If
		' A nonzero ADO State means the connection is open, so nothing is read or inserted
		' otherwise.
		If sourceConnection.State Then
			If BackEndDatabase = Database.MSAccess Then
				' Cursor type 0 and lock type 1 are ADO's forward-only, read-only settings, which
				' are enough for one pass.
				rs.Open("Select * from tblCriteria1 where TaskName = " & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), sourceConnection, 0, 1)
			Else
				OpenRecordsetEx(sourceConnection, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblCriteria1] where TaskName = " & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value))
			End If
			If rs.State Then
				Do While Not rs.EOF
					' For Report18, criteria1 ends holding the last row's Criteria1 value; for
					' other reports the caller's value is left as it was.
					If _recordset("Report Name").value = "Report18" Then
						criteria1 = rs("Criteria1").value
					End If
					' The target table name joins the SQL tables prefix, the data handler's
					' timestamp and tblReportConfig.
					reportsConnection.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Name) values (" & Quotes(_taskName) & "," & Quotes(rs("ReportID").value) & "," & Quotes(rs("Criteria1").value) & ")")
					rs.MoveNext()
				Loop
				rs.Close()
			End If
			sourceConnection.Close()
		End If
		' The reports connection is closed here even when the source connection never opened.
		CloseConnection(reportsConnection)
		sourceConnection = Nothing
		rs = Nothing
		reportsConnection = Nothing
	End Sub
	Private Sub SaveCriteria2Config()
		Dim reportNumber As Short
		Dim sourceConnection, reportsConnection, rs As Object
		Dim detail As String = String.Empty
		sourceConnection = Nothing
		reportsConnection = Nothing
		rs = Nothing
		If BackEndDatabase = Database.MSAccess Then
			sourceConnection = CreateObject("ADODB.Connection")
			reportsConnection = CreateObject("ADODB.Connection")
			rs = CreateObject("ADODB.Recordset")
			sourceConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CurrentPath("ARKInfo.src", True))
			reportsConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
		Else
			If OpenDBConnectionEx(sourceConnection, ADConnectionManager.GetSQLDBName) Then
				OpenDBConnectionEx(reportsConnection, _dataHandler.SingleSQLDbName("Reports"))
			End If
		End If
		If sourceConnection.State Then
			' The number comes from stripping "Report" from the name, so "Report150" gives 150.
			reportNumber = Replace(_recordset("Report Name").value, "Report", "", 1, -1)
			If BackEndDatabase = Database.MSAccess Then
				rs.Open("Select * from tblCriteria2 where TaskName = " & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), sourceConnection, 0, 1)
			Else
				OpenRecordsetEx(sourceConnection, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblCriteria2] where TaskName = " & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value))
			End If
			If rs.State Then
				Do While Not rs.EOF
					' Numbers of exactly 100, or of 300 and above, reuse the previous row's
					' detail, or the empty string on the first row.
					If reportNumber < 100 Then
						detail = rs("Criteria2").value
					ElseIf reportNumber > 100 And reportNumber < 300 Then
						' "..abc" gives "abc"; "a\b\c" gives "b\c"; text without a backslash is
						' kept whole, because InStr returns 0.
						If Strings.Left(rs("Criteria2").value, 2) = ".." Then
							detail = Mid(rs("Criteria2").value, 3)
						Else
							detail = Mid(rs("Criteria2").value, InStr(rs("Criteria2").value, "\") + 1)
						End If
					End If
					reportsConnection.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] (TaskName,ReportID,Detail) values (" & Quotes(_taskName) & "," & Quotes(rs("ReportID").value) & "," & Quotes(detail) & ")")
					rs.MoveNext()
				Loop
				rs.Close()
			End If
			sourceConnection.Close()
		End If
		CloseConnection(reportsConnection)
		sourceConnection = Nothing
		rs = Nothing
		reportsConnection = Nothing
	End Sub
End Class
