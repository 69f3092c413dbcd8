' Copies scheduled report settings into the table named by TableName in two passes over one
' connection. The first pass copies every row of DBTables that has both a File Name and a Report
' Title, field by field. The second pass adds one row per distinct TaskName and STab pair from the
' schedules table whose Option is null, using fixed export defaults. The printer remembered from
' the first pass is reused in the second. Failures are logged, and the recordsets and connection
' are closed afterwards.
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager
Imports Utilities
Partial Public Class DataHandler

    Private Sub MoveScheduledReportsToNewTable(ByRef connstring As String, ByRef DBTables As String, ByRef TableName As String, ByVal temp As String)
        Dim FCon = Nothing
        Dim RSTab = Nothing
        Dim RS = Nothing
        ' Starts empty and takes the first non-null Printer seen in the first pass; the second
        ' pass writes it into every row it adds, so the passes must stay in this order.
        Dim sPrinter As String = ""

        Try
            If Not OpenDBConnectionEx(FCon, connstring) Then Exit Sub

            If FCon.State Then
                'Create TaskName Report Name List
                OpenRecordsetEx(FCon, RS, "Select * from " & DBTables & " where [File Name] is not null and [Report Title] is not null")

                If RS.State Then
                    'Open temp table
                    OpenRecordsetEx(FCon, RSTab, "Select * from " & TableName & " where 1=2")
                    ' The target recordset is opened with a condition no row can meet, so it
                    ' starts empty and is used only to append rows.
                    If RSTab.State Then
                        While (Not RS.EOF)
                            RSTab.AddNew()
                            RSTab("TaskName") = RS("TaskName").value
                            ' Src Name is the only field stored under a different column name; all
                            ' other fields keep their names.
                            RSTab("Report Name") = RS("Src Name").value
                            RSTab("Export") = RS("Export").value
                            RSTab("Export Path") = RS("Export Path").value
                            RSTab("Export Format") = RS("Export Format").value
                            RSTab("Print") = RS("Print").value
                            RSTab("Printer") = RS("Printer").value
                            RSTab("File Name") = RS("File Name").value
                            RSTab("Report Title") = RS("Report Title").value
                            RSTab("Email") = RS("Email").value
                            RSTab("Email Format") = RS("Email Format").value
                            RSTab("To Address") = RS("To Address").value
                            RSTab("From Address") = RS("From Address").value
                            RSTab("Mail Subject") = RS("Mail Subject").value
                            RSTab("Mail Body") = RS("Mail Body").value
                            RSTab("SMTP Server") = RS("SMTP Server").value
                            RSTab("Is Zip") = RS("Is Zip").value
                            RSTab("Display Name") = RS("Display Name").value


                            RSTab.Update()


                            ' Once sPrinter holds a value this check skips, so the first non-null
                            ' Printer in recordset order wins.
                            If DatabaseHelpers.ISEmpty(sPrinter) AndAlso Not IsDBNull(RS("Printer").value) Then
                                sPrinter = RS("Printer").value
                            End If

                            RS.MoveNext()
                        End While
                        RSTab.Close()
                    End If

                    RS.Close()
                End If
                'Copy to temp table
                OpenRecordsetEx(FCon, RS, "Select [TaskName], [STab] from [" & GetSQLTablesName() & temp & "tblSchedules] where [Option] is null group by [STab], [TaskName] order by [TaskName]")

                ' Grouping by STab and TaskName gives one row per distinct pair, ordered by
                ' TaskName.
                If RS.State Then
                    'Open temp table
                    OpenRecordsetEx(FCon, RSTab, "Select * from " & TableName & " where 1=2")
                    If RSTab.State Then

                        While Not RS.EOF
                            RSTab.AddNew()
                            RSTab("TaskName") = RS("TaskName").Value
                            RSTab("Report Name") = RS("STab").Value
                            RSTab("Export") = "Y"
                            RSTab("Export Path") = CurrentPath("Export", True)
                            RSTab("Export Format") = "HTML"
                            RSTab("Print") = "N"
                            ' If no copied row had a Printer, this writes the empty string
                            ' sPrinter started with.
                            RSTab("Printer") = sPrinter
                            RSTab.Update()
                            RS.MoveNext()
                        End While
                        RSTab.Close()

                    End If
                    RS.Close()
                End If
                FCon.Close()
            End If
            ' Leaving here on success still runs the Finally block, which closes everything again.
            Exit Sub
        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller gets no sign that the copy
            ' failed.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MoveScheduledReportsToNewTableSQL")
        Finally
            CloseRecordsetEx(RS)
            CloseRecordsetEx(RSTab)
            CloseDBConnectionEx(FCon)
        End Try
    End Sub
End Class
