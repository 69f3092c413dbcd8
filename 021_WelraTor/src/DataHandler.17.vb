' Rebuilds one application's schedule table by expanding schedule rows into per-domain and
' per-server rows. It first calls ZapSQLTable on the app's server and domain tables and deletes
' "Single" schedules. Each "All" row becomes one "Selected" row per domain, and then the "All" row
' is removed. A second pass walks the remaining rows: it swaps Src Name and STab, moves
' domain-only reports under their domain, or fans a domain row out into one row per server. Three
' UPDATE statements then normalise Option, RLevel and Src Name. objConn holds the schedules,
' domConnection the domains, and a server connection is opened for each fanned-out row; any
' exception closes them and is rethrown.
#Region "Imports"

Imports System
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32


Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports System.Data.SqlClient
Imports IxtaVik.DataTran
Imports Utilities.DatabaseHelpers

#End Region
Partial Public Class DataHandler

#Region "Internal Method"

    Private Sub RebuildSchedules(ByRef strConnection As String, ByVal strAppID As String)
        Dim objConn As Object = Nothing
        Dim domConnection As Object = Nothing
        Dim srvConnection As Object = Nothing
        Dim rstServ As Object = Nothing
        Dim rstResult As Object = Nothing
        Dim strFileName As String
        Dim strTaskName As String
        Dim strTableName As String

        Try

            ' If the schedules connection cannot be opened, the method returns without raising an
            ' error.
            If OpenDBConnectionEx(objConn, strConnection) = False Then
                Exit Sub
            End If

            ' objConn is closed before returning so a failed domain connection does not leave it
            ' open.
            If OpenDBConnectionEx(domConnection, SingleSQLDbName("DomainList")) = False Then
                objConn.Close()
                Exit Sub
            End If

            ZapSQLTable("[" + GetSQLTablesname() & strAppID & "tblServers]", SingleSQLDbName("ServerList"), "")
            ZapSQLTable("[" + GetSQLTablesname() & strAppID & "tblDomains]", SingleSQLDbName("ServerList"), "")

            If objConn.State Then
                ' "Single" rows are removed and are not recreated anywhere in this method.
                objConn.execute("Delete from [" & GetSQLTablesname() & strAppID & "tblSchedules] where [Option] = " & Quotes("Single"))

                Dim rst As Object

                ' CursorLocation 3 is ADO's adUseClient. The same recordset object is reused for
                ' each domain query below.
                rst = CreateObject("ADODB.Recordset")
                rst.CursorLocation = 3

                ' This reads the "All" rows with a client-side cursor, so the rows inserted into
                ' the same table during the loop are not added to this recordset.
                OpenRecordsetExWithLocation(objConn, rstResult, "Select * from [" & GetSQLTablesname() & strAppID & "tblSchedules] where [Option] = " & Quotes("All"), CursorLocationEnum.adUseClient)

                If rstResult.State Then

                    If Not rstResult.EOF Then

                        ' Domains are loaded only when there is at least one "All" row and the
                        ' domain table has no rows. The database name used for the check depends
                        ' on whether BackEndDatabase is 0.
                        If HasData("Select * from [" & GetSQLTablesname() & strAppID & "tblDomains]", IIf(BackEndDatabase = 0, DbName("DomainList"), SingleSQLDbName("DomainList"))) = False Then
                            LoadDomains(True)
                        End If

                    End If

                    Do While Not rstResult.EOF

                        Dim strDominValue As String = Nothing
                        Dim strDomainName As String = Nothing

                        strFileName = rstResult("Src Name").Value
                        strTaskName = rstResult("TaskName").Value

                        ' The domain table is queried again for every "All" row.
                        OpenRecordsetEx(domConnection, rst, "Select * from [" & GetSQLTablesname() & strAppID & "tblDomains]")

                        If rst.State Then
                            Do While Not rst.EOF
                                ' For example, an "All" row for task T and file F, with domains A
                                ' and B, yields (T, F, A, Selected) and (T, F, B, Selected), with
                                ' RLevel holding the domain name.
                                objConn.execute("Insert into [" & GetSQLTablesname() & strAppID & "tblSchedules] " & "([TaskName],[Src Name],[RLevel],[Option]) Values (" & Quotes(strTaskName) & "," & Quotes(strFileName) & "," & Quotes(rst("DomainName").Value) & "," & Quotes("Selected") & ")")
                                rst.MoveNext()
                            Loop
                            rst.Close()
                        End If

                        ' The "All" row is deleted even when no domain rows were found, so such a
                        ' schedule disappears.
                        objConn.execute("Delete from [" & GetSQLTablesname() & strAppID & "tblSchedules] where [TaskName] = " & Quotes(strTaskName) & " And [Src Name] = " & Quotes(strFileName) & " And [Option] = " & Quotes("All"))

                        rstResult.MoveNext()

                    Loop

                    rstResult.Close()

                End If
                ' Only objConn and the per-row server connection are needed from here on.
                domConnection.Close()

                'Now Expand
                OpenRecordsetExWithLocation(objConn, rstResult, "Select * from [" & GetSQLTablesname() & strAppID & "tblSchedules] where [Option] <> " & Quotes("All"), CursorLocationEnum.adUseClient)

                ' In SQL, "[Option] <> 'All'" is not true for a NULL Option, so rows with a null
                ' Option are left out of this pass.
                If rstResult.State Then

                    Do While Not rstResult.EOF

                        Dim strDominValue As String = Nothing
                        Dim strDomainName As String = Nothing

                        strFileName = rstResult("Src Name").Value
                        strTaskName = rstResult("TaskName").Value
                        ' A null STab becomes an empty string, and RLevel is read only when STab
                        ' is empty.
                        strTableName = Nvl(rstResult("STab").Value, "")

                        strDomainName = Nvl(strTableName, "")

                        If ISEmpty(strDomainName) Then
                            strDominValue = rstResult("RLevel").Value
                        End If

                        If ISEmpty(strDomainName) = False Then
                            ' Swaps the two columns: Src Name F with STab X becomes Src Name X
                            ' with STab F.
                            objConn.execute("Update [" & GetSQLTablesname() & strAppID & "tblSchedules] Set [Src Name] = " & Quotes(strDomainName) & ", [STab] = " & Quotes(strFileName) & " Where [TaskName] = " & Quotes(strTaskName) & " And [Src Name] = " & Quotes(strFileName) & "And [STab] = " & Quotes(strDomainName), , adExecuteNoRecords)
                        Else
                            Dim bIsDomainReport As Boolean = False
                            Dim objReports As New Reports

                            ' For a domain-only report, the domain taken from RLevel becomes Src
                            ' Name, and the report file name moves to STab.
                            bIsDomainReport = objReports.IsOnlyDomainReport(strFileName)

                            If bIsDomainReport Then
                                objConn.execute("Update [" & GetSQLTablesname() & strAppID & "tblSchedules] Set [Src Name] = " & Quotes(strDominValue) & ", [STab] = " & Quotes(strFileName) & " Where [TaskName] = " & Quotes(strTaskName) & " And [Src Name] = " & Quotes(strFileName) & " And [RLevel] = " & Quotes(strDominValue), , adExecuteNoRecords)
                            Else


                                Dim strServCriteria As String = "Select * from [" & GetSQLTablesname() & strAppID & "tblServers] where DomainName=" & Quotes(strDominValue)
                                Dim strServUsing As String = IIf(BackEndDatabase = 0, DbName("ServerList"), SQLDbName("ServerList"))

                                ' Servers for the domain are loaded only when the server table has
                                ' no rows for it.
                                If HasData(strServCriteria, strServUsing) = False Then
                                    Call LoadDomainServers(strDominValue)
                                End If

                                ' A new server connection is opened for each row that fans out. On
                                ' failure, rstResult and objConn are closed and the method returns
                                ' quietly.
                                If OpenDBConnectionEx(srvConnection, SingleSQLDbName("ServerList")) = False Then
                                    rstResult.Close()
                                    objConn.Close()
                                    Exit Sub
                                End If

                                If srvConnection.State Then
                                    OpenRecordsetEx(srvConnection, rstServ, "Select * from [" & GetSQLTablesname() & strAppID & "tblServers] where DomainName= " & Quotes(strDominValue))

                                    If rstServ.State Then
                                        Do While Not rstServ.EOF
                                            ' Domain CORP with host SRV1 gives Src Name
                                            ' "DCORP\SRV1", RLevel "Reports" and STab set to the
                                            ' file name.
                                            objConn.execute("Insert into [" & GetSQLTablesname() & strAppID & "tblSchedules] " & "([TaskName],[Src Name],[RLevel],[STab],[Option]) Values (" _
                                            & Quotes(strTaskName) & "," & Quotes("D" & rstServ("DomainName").Value & "\" & rstServ("Host Name").Value) _
                                            & "," & Quotes("Reports") & "," & Quotes(strFileName) & "," & Quotes("Selected") & ")")
                                            rstServ.MoveNext()
                                        Loop
                                        rstServ.Close()
                                    End If


                                    ' The original domain row is deleted after the fan-out, even
                                    ' if the domain had no servers.
                                    objConn.execute("Delete from [" & GetSQLTablesname() & strAppID & "tblSchedules] where [TaskName] = " & Quotes(strTaskName) & " And [Src Name] = " & Quotes(strFileName) & " And [RLevel] = " & Quotes(strDominValue))
                                    srvConnection.Close()

                                End If
                            End If
                        End If

                        rstResult.MoveNext()

                    Loop

                    rstResult.Close()

                End If

                ' Every row with a non-null Option ends as "Selected" with RLevel "Reports",
                ' whatever the passes above wrote into those columns.
                objConn.execute("Update [" & GetSQLTablesname() & strAppID & "tblSchedules] set [Option] = " & Quotes("Selected") & " where [Option] is not null", , adExecuteNoRecords)
                objConn.execute("Update [" & GetSQLTablesname() & strAppID & "tblSchedules] Set [Rlevel] = " & Quotes("Reports") & " Where [Option] is not null", , adExecuteNoRecords)
                ' Rows with a null Option were skipped by both passes. Here they get a "D" prefix
                ' on Src Name unless RLevel is "Domains".
                objConn.execute("Update [" & GetSQLTablesname() & strAppID & "tblSchedules] Set [Src Name] = 'D' + [Src Name] Where [Option] is null and [RLevel] <> 'Domains'", , adExecuteNoRecords)

                objConn.Close()
            End If

        Catch ex As Exception

            ' Every recordset and connection is closed on failure, including ones that may never
            ' have been opened.
            CloseRecordsetEx(rstResult)
            CloseRecordsetEx(rstServ)
            CloseDBConnectionEx(srvConnection)
            CloseDBConnectionEx(domConnection)
            CloseDBConnectionEx(objConn)

            rstResult = Nothing
            rstServ = Nothing
            objConn = Nothing
            srvConnection = Nothing

            ' A bare Throw rethrows the same exception and keeps its original stack trace.
            Throw
        End Try

    End Sub

#End Region
End Class
