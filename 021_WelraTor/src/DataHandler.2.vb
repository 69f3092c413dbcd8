' Copies report task settings from a source table in a Jet database into a target table, then
' appends one export row for each schedule task and tab grouping found in tblSchedules. Both
' passes share one late-bound ADO connection and the same two recordset objects. The first pass
' remembers a printer name so that the second pass can reuse it. The Finally block releases the
' recordsets and the connection even when a step throws.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class DataHandler

#Region "Private Routine"
    Private Sub ProcessReportTasks(ByRef databasePath As String, ByRef sourceTable As String, ByRef targetTable As String)
        ' Declared as Object so that ADO members are resolved at run time, which Option Strict Off
        ' allows.
        Dim Conn, rs, rs2 As Object
        rs = Nothing
        rs2 = Nothing
        Dim tPrinter As String = ""

        Conn = CreateObject("ADODB.Connection")
        Try
        Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & databasePath)
        If Conn.State Then
            'obj Rs
            rs = CreateObject("ADODB.Recordset")
            ' Cursor type 0 is forward-only and lock type 1 is read-only. Rows that lack a file
            ' name or a report title are skipped.
            rs.Open("Select * from " & sourceTable & " where [File Name] is not null and [Report Title] is not null", Conn, 0, 1)
            If rs.State Then
                rs2 = CreateObject("ADODB.Recordset")
                ' The condition 1=2 matches no rows, so this opens an empty, updatable (lock type
                ' 2) recordset that is used only to add new rows.
                rs2.Open("Select * from " & targetTable & " where 1=2", Conn, 0, 2)
                If rs2.State Then
                    While Not rs.EOF
                        rs2.AddNew()
                        rs2("TaskName") = rs("TaskName").value
                        rs2("Report Name") = rs("Src Name").value
                        rs2("Export") = rs("Export").value
                        rs2("Export Path") = rs("Export Path").value
                        rs2("Export Format") = rs("Export Format").value
                        rs2("Print") = rs("Print").value
                        rs2("Printer") = rs("Printer").value
                        rs2("File Name") = rs("File Name").value
                        rs2("Report Title") = rs("Report Title").value
                        rs2("Email") = rs("Email").value
                        rs2("Email Format") = rs("Email Format").value
                        rs2("To Address") = rs("To Address").value
                        rs2("From Address") = rs("From Address").value
                        rs2("Mail Subject") = rs("Mail Subject").value
                        rs2("Mail Body") = rs("Mail Body").value
                        rs2("SMTP Server") = rs("SMTP Server").value
                        rs2("Is Zip") = rs("Is Zip").value
                        rs2("Display Name") = rs("Display Name").value
                        rs2.Update()
                        ' Keeps the first non-null printer value. Once tPrinter holds it, the
                        ' check fails on later rows, so those rows cannot replace it.
                        If Utilities.DatabaseHelpers.ISEmpty(tPrinter) AndAlso Not IsDBNull(rs("Printer").value) Then tPrinter = rs("Printer").value
                        rs.MoveNext()
                    End While
                    rs2.Close()
                End If
                rs.Close()
            End If
            ' Grouping yields one row per distinct STab and TaskName pair. Only schedules whose
            ' Option is null are included.
            rs.Open("Select [TaskName], [STab] from tblSchedules where [Option] is null group by [STab], [TaskName] order by [TaskName]", Conn, 0, 1)
            If rs.State Then
                rs2.Open("Select * from " & targetTable & " where 1=2", Conn, 0, 2)
                If rs2.State Then
                    While Not rs.EOF
                        rs2.AddNew()
                        rs2("TaskName") = rs("TaskName").Value
                        rs2("Report Name") = rs("STab").Value
                        rs2("Export") = "Y"
                        ' Schedule rows get fixed settings: HTML export into the Export path, no
                        ' printing, and the printer captured earlier, or "" if none was found.
                        rs2("Export Path") = SELLETOCommon.mGlob.CurrentPath("Export", True)
                        rs2("Export Format") = "HTML"
                        rs2("Print") = "N"
                        rs2("Printer") = tPrinter
                        rs2.Update()
                        rs.MoveNext()
                    End While
                    rs2.Close()
                End If
                rs.Close()
            End If
            Conn.Close()
        End If
        Finally
            ' Recordsets are closed before the connection they depend on.
            Utilities.DatabaseHelpers.CloseRecordset(rs2)
            Utilities.DatabaseHelpers.CloseRecordset(rs)
            Utilities.DatabaseHelpers.CloseConnection(Conn)
        End Try
    End Sub
#End Region

End Class
