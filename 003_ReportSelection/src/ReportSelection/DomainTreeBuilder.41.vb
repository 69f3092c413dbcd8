' Copies scheduled-report export, print and mail settings from the database opened through
' asAccessPath into the same-named table in the database opened through asAccessSql. The table
' name comes from ADConnectionManager.GetSQLTablesName() plus a fixed suffix and is used on both
' sides. Target rows are deleted first, then each source row is inserted again as literal values,
' so the delete must stay ahead of the inserts or rows would be duplicated. Errors are logged and
' sent to a shared cleanup block that closes whatever was opened.
Imports System.Security.Principal
Imports OleDb
Imports System.IO
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Reflection
Imports PelveRa.DirectoryServices.AD
Imports PelveRa.DirectoryServices
Imports ARKWECommon

Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports PelveRa.Reporting
Imports System.Drawing.Printing

Namespace ReportSelection
Partial Module DomainTreeBuilder

   ''' <summary>
   ''' The ByRef arguments are only read here. AsAccessType decides which side is filtered by task
   ''' name, abIsdefaultPrinter decides whether File Name and Report Title are copied, and an empty
   ''' asTaskName leaves the TaskName column out of each insert.
   ''' </summary>
   Private Sub MoveExportInfoOfReportsForTaskSQL(ByRef AsAccessType As String, ByRef asAccessPath As String, ByRef asAccessSql As String, ByRef abIsdefaultPrinter As Boolean, ByVal asSQLServer As String, ByVal asSQLServerDB As String, Optional ByRef asTaskName As String = "")
        ' Any runtime error jumps to ErrHdlr1, which logs it and resumes at the cleanup block.
        On Error GoTo ErrHdlr1
        Dim dbCon As Object = Nothing
        Dim Rs1 As Object = Nothing
        Dim dbCon1 As Object = Nothing
        Dim strQuery1, strCon, strQuery As String
        Dim strTableName As String = String.Empty
        strQuery1 = String.Empty
        strCon = String.Empty
        strQuery = String.Empty
        Dim bIsDBOpened As Boolean = False
        Dim bIsdbCon1 As Boolean = False
        Dim IsOk As Boolean = False
        ' Both connections are tried before either result is checked, so one may open while the
        ' other fails. The cleanup block closes any connection that is not Nothing.
        bIsDBOpened = OpenDBConnectionEx(dbCon, asAccessPath)
        bIsdbCon1 = OpenDBConnectionEx(dbCon1, asAccessSql)
        If bIsDBOpened = True Then
            If bIsdbCon1 = True Then
                ' With "Temp", only source rows for this task are read, but the whole target table
                ' is emptied. Any other value reads every source row and deletes only the target
                ' rows for this task.
                If AsAccessType = "Temp" Then
                    strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports]"
                    strQuery1 = strTableName
                    strQuery = "Select * from " & strTableName & " Where [TaskName] = " & Quotes(asTaskName)
                    dbCon1.Execute("Delete from " & strQuery1, , adExecuteNoRecords)
                Else
                    strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports]"
                    strQuery1 = strTableName
                    strQuery = "Select * from " & strTableName
                    dbCon1.Execute("Delete from " & strQuery1 & " Where [TaskName] =" & Quotes(asTaskName), , adExecuteNoRecords)
                End If
                ' If the recordset cannot be opened, nothing is inserted, but the delete above has
                ' already run.
                IsOk = OpenRecordsetEx(dbCon, Rs1, strQuery)
                If IsOk = True Then
                    While Not Rs1.EOF
                        ' When abIsdefaultPrinter is True, the inserts name neither File Name nor
                        ' Report Title, so those target columns are not set by this code.
                        If abIsdefaultPrinter = True Then
                            ' For example, asTaskName "Nightly" with abIsdefaultPrinter False
                            ' takes the 18-column insert, while an empty name with True takes the
                            ' 15-column one.
                            If ISEmpty(asTaskName) = False Then
                                dbCon1.Execute("Insert into " & strQuery1 & "([TaskName],[Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name] ) values(" & Quotes(asTaskName) & "," & Quotes(Rs1("Report Name").value) & "," & Quotes(Rs1("Export").value) & "," & Quotes(Rs1("Export Path").value) & "," & Quotes(Rs1("Export Format").value) & "," & Quotes(Rs1("Print").value) & "," & Quotes(Rs1("Printer").value) & "," & Quotes(Rs1("Email").value) & "," & Quotes(Rs1("Email Format").value) & "," & Quotes(Rs1("To Address").value) & "," & Quotes(Rs1("From Address").value) & "," & Quotes(Rs1("Mail Subject").value) & "," & Quotes(Rs1("Mail Body").value) & "," & Quotes(Rs1("SMTP Server").value) & "," & Quotes(Rs1("Is Zip").value) & "," & Quotes(Rs1("Display Name").value) & ")")
                            Else
                                dbCon1.Execute("Insert into " & strQuery1 & "([Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name] ) values(" & Quotes(Rs1("Report Name").value) & "," & Quotes(Rs1("Export").value) & "," & Quotes(Rs1("Export Path").value) & "," & Quotes(Rs1("Export Format").value) & "," & Quotes(Rs1("Print").value) & "," & Quotes(Rs1("Printer").value) & "," & Quotes(Rs1("Email").value) & "," & Quotes(Rs1("Email Format").value) & "," & Quotes(Rs1("To Address").value) & "," & Quotes(Rs1("From Address").value) & "," & Quotes(Rs1("Mail Subject").value) & "," & Quotes(Rs1("Mail Body").value) & "," & Quotes(Rs1("SMTP Server").value) & "," & Quotes(Rs1("Is Zip").value) & "," & Quotes(Rs1("Display Name").value) & ")")
                            End If
                        Else
                            If ISEmpty(asTaskName) = False Then
                                dbCon1.Execute("Insert into " & strQuery1 & "([TaskName],[Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[File Name],[Report Title],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name]) values(" & Quotes(asTaskName) & "," & Quotes(Rs1("Report Name").value) & "," & Quotes(Rs1("Export").value) & "," & Quotes(Rs1("Export Path").value) & "," & Quotes(Rs1("Export Format").value) & "," & Quotes(Rs1("Print").value) & "," & Quotes(Rs1("Printer").value) & "," & Quotes(Rs1("File Name").value) & "," & Quotes(Rs1("Report Title").value) & "," & Quotes(Rs1("Email").value) & "," & Quotes(Rs1("Email Format").value) & "," & Quotes(Rs1("To Address").value) & "," & Quotes(Rs1("From Address").value) & "," & Quotes(Rs1("Mail Subject").value) & "," & Quotes(Rs1("Mail Body").value) & "," & Quotes(Rs1("SMTP Server").value) & "," & Quotes(Rs1("Is Zip").value) & "," & Quotes(Rs1("Display Name").value) & ")")
                            Else
                                dbCon1.Execute("Insert into " & strQuery1 & "([Report Name],[Export],[Export Path],[Export Format],[Print],[Printer],[File Name],[Report Title],[Email],[Email Format],[To Address],[From Address],[Mail Subject],[Mail Body],[SMTP Server],[Is Zip],[Display Name]) values(" & Quotes(Rs1("Report Name").value) & "," & Quotes(Rs1("Export").value) & "," & Quotes(Rs1("Export Path").value) & "," & Quotes(Rs1("Export Format").value) & "," & Quotes(Rs1("Print").value) & "," & Quotes(Rs1("Printer").value) & "," & Quotes(Rs1("File Name").value) & "," & Quotes(Rs1("Report Title").value) & "," & Quotes(Rs1("Email").value) & "," & Quotes(Rs1("Email Format").value) & "," & Quotes(Rs1("To Address").value) & "," & Quotes(Rs1("From Address").value) & "," & Quotes(Rs1("Mail Subject").value) & "," & Quotes(Rs1("Mail Body").value) & "," & Quotes(Rs1("SMTP Server").value) & "," & Quotes(Rs1("Is Zip").value) & "," & Quotes(Rs1("Display Name").value) & ")")
                            End If
                        End If
                        ' Moving the cursor forward is what lets the loop reach EOF; without it
                        ' the loop would never end.
                        Rs1.MoveNext()
                    End While
                    Call CloseRecordsetEx(Rs1)
                End If
                ' dbCon is closed here only when both connections opened, while dbCon1 is closed
                ' whenever the first one opened.
                Call CloseDBConnectionEx(dbCon)
            End If
            Call CloseDBConnectionEx(dbCon1)
        End If
' This block is reached both after normal completion and after an error through Resume. It closes
' each of the three objects that is not Nothing.
errhandler:
        If Rs1 Is Nothing = False Then
            Call CloseRecordsetEx(Rs1)
        End If
        If dbCon Is Nothing = False Then
            Call CloseDBConnectionEx(dbCon)
        End If
        If dbCon1 Is Nothing = False Then
            Call CloseDBConnectionEx(dbCon1)
        End If
        Exit Sub
ErrHdlr1:
        ' WriteToLog receives Err.Number, Err.Description, "mGlob" and the method name.
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveExportInfoOfReportsForTaskSQL")
        ' Resume clears the error and continues into cleanup, which then exits, so the error is
        ' not raised to the caller.
        Resume errhandler
    End Sub

End Module
End Namespace
