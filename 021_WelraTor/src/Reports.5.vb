' Clears and then refills the stored results of the built-in groups report. It picks the database
' backend and makes sure the database or its tables exist. On a forced run that names domains or
' servers, it first deletes their old rows from every table in Tables, along with their status
' rows. It then passes the report ID, both selection lists and the database name to a new
' IxtaVik.BuiltinGroup, whose CollectData does the collecting.
Imports ARKWECommon.mGlob
Imports ARKWECommon
Imports Utilities

Partial Public Class Reports

	''' <summary>
	''' The selection lists are passed to CollectData unchanged, so Nothing or empty lists still
	''' reach the collector.
	''' </summary>
	Public Sub CollectBuiltinGroupsReport(ByVal strReportId As String, ByRef winhandle As Integer, ByVal blnAdminGroupOnly As Boolean, ByVal blnForced As Boolean, Optional ByRef listSelectedDomainDetails As List(Of Object) = Nothing, Optional ByRef listSelectedServerDetails As List(Of Object) = Nothing)
        Dim sb As System.Text.StringBuilder = Nothing
        Dim strCondition As String = Nothing
        Dim strProductTableName As String = Nothing
        Dim bltCollectData As IxtaVik.BuiltinGroup = Nothing

        Try
            With _dataHandler
                ' Jet uses the handler's own database name and CheckDb, while any other backend
                ' uses the SQL database name and checks its tables; strProductTableName then names
                ' the database for every delete and for the collector.
                If ADConnectionManager.BackEndDatabase = BackEndDBType.Jet Then
                    strProductTableName = .DbName
                    .CheckDb()
                Else
                    strProductTableName = ADConnectionManager.GetSQLDBName()
                    .CheckSQLDBTables()
                End If
                ' Old rows are deleted only on forced runs, and only for a non-empty list.
                If blnForced Then
                    If Not listSelectedDomainDetails Is Nothing Then
                        If listSelectedDomainDetails.Count > 0 Then
                            sb = New System.Text.StringBuilder
                            For Each ldItem As Object In listSelectedDomainDetails
                                ' Each name is quoted and followed by ", ", so two domains build
                                ' Quotes(A), Quotes(B), plus a trailing separator that the next
                                ' line trims; the list holds at least one item here, so the trim
                                ' is always within range.
                                sb.Append(DatabaseHelpers.Quotes(ldItem.DomainName)) : sb.Append(", ")
                            Next
                            sb.Remove(sb.Length - 2, 2) : strCondition = String.Format("DomainName in ({0})", sb.ToString) : DomainCondition = sb.ToString : sb = Nothing
                            ' Inside this loop the status rows for the same sources whose
                            ' ReportName starts with the report ID are also deleted, so that
                            ' delete runs once per table.
                            For Each tbl As String In Tables
                                If ADConnectionManager.BackEndDatabase = BackEndDBType.Jet Then
                                    DatabaseHelpers.Zap(tbl, strProductTableName, strCondition)
                                    DatabaseHelpers.Zap("tblStatus", strProductTableName, "Src in (" & DomainCondition & ") And ReportName Like " & DatabaseHelpers.Quotes(strReportId & "%"))
                                Else
                                    DatabaseHelpers.ZapSQLTable(tbl, strProductTableName, strCondition)
                                    ' The SQL status table name is the tables prefix plus the
                                    ' table timestamp plus tblStatus, in brackets, where Jet uses
                                    ' plain tblStatus.
                                    DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & .Gstr_TableTimeStamp & "tblStatus]", strProductTableName, "Src in (" & DomainCondition & ") And ReportName Like " & DatabaseHelpers.Quotes(strReportId & "%"))
                                End If
                            Next
                            strCondition = ""
                        End If
                    End If
                    If Not listSelectedServerDetails Is Nothing Then
                        If listSelectedServerDetails.Count > 0 Then
                            sb = New System.Text.StringBuilder
                            For Each lsItem As Object In listSelectedServerDetails
                                sb.Append(DatabaseHelpers.Quotes(lsItem.ServerName)) : sb.Append(", ")
                            Next
                            ' Built the same way as the domain list, but matched against the [Host
                            ' Name] column and kept in ServerCondition.
                            sb.Remove(sb.Length - 2, 2) : strCondition = String.Format("[Host Name] in ({0})", sb.ToString) : ServerCondition = sb.ToString : sb = Nothing
                            For Each tbl As String In Tables
                                If ADConnectionManager.BackEndDatabase = BackEndDBType.Jet Then
                                    DatabaseHelpers.Zap(tbl, strProductTableName, strCondition)
                                    DatabaseHelpers.Zap("tblStatus", strProductTableName, "Src in (" & ServerCondition & ") And ReportName Like " & DatabaseHelpers.Quotes(strReportId & "%"))
                                Else
                                    DatabaseHelpers.ZapSQLTable(tbl, strProductTableName, strCondition)
                                    DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & .Gstr_TableTimeStamp & "tblStatus]", strProductTableName, "Src in (" & ServerCondition & ") And ReportName Like " & DatabaseHelpers.Quotes(strReportId & "%"))
                                End If
                            Next
                            strCondition = ""
                        End If
                    End If
                End If

                bltCollectData = New IxtaVik.BuiltinGroup()
                ' A handle of zero or less marks the run as non-interactive.
                If winhandle > 0 Then
                    bltCollectData.IsInteractive = "Y"
                Else
                    bltCollectData.IsInteractive = "N"
                End If

                ' The collector gets the same timestamp that names the SQL status table above.
                bltCollectData.TableTimeStamp = .Gstr_TableTimeStamp
                bltCollectData.IsAdminGroupOnly = blnAdminGroupOnly
                bltCollectData.CollectData(strReportId, listSelectedDomainDetails, listSelectedServerDetails, strProductTableName)

                bltCollectData = Nothing
            End With
        Catch ex As Exception
            ' Any failure is logged and then rethrown, so the caller learns that the run
            ' failed.
            WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "CollectBuiltinGroupsReport")
            Throw
        End Try
    End Sub
End Class
