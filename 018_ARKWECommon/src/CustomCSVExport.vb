' Builds a CSV report file in stages. StartReportProcessing creates or overwrites InputFileName
' with a title and timestamp line, then one quoted name/value line per ReportHeaders entry, with a
' blank line before and after the headers. AppendRecordSet, AppendDataFromGridView and
' AppendDataFromDatatable each reopen the file in append mode; they share IsReportInitialized, so
' only the first of them to run writes a column-name row. They also share DataAvailable, which
' EndReportProcessing reads to decide whether to append a "No data is available" line. While
' IsEval is True, EvalCounter and EvalLimiter cap the data rows at ten in total across every
' append call on the same object. Exceptions are caught and passed to WriteToLog rather than
' rethrown.
Imports Microsoft.Win32
Imports System.Windows.Forms

Public Class CustomCSVExport

    ''' <summary>
    ''' Passed as the third argument of every WriteToLog call in this class.
    ''' </summary>
    Dim dn As String = "ExportToCSV"
    Public Property ReportName As String
    Public Property InputFileName As String
    ''' <summary>
    ''' StartReportProcessing writes each entry as a "name","value" line.
    ''' </summary>
    Public Property ReportHeaders As New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Defaults to True, so the ten-row cap applies unless a caller sets this to False.
    ''' </summary>
    Public Property IsEval As Boolean = True

    ''' <summary>
    ''' Set once an append method starts a data row and never cleared; EndReportProcessing reads it.
    ''' </summary>
    Private Property DataAvailable As Boolean
    ''' <summary>
    ''' Shared by all three append methods, so a column-name row is written at most once per
    ''' instance, from whichever source arrives first.
    ''' </summary>
    Private Property IsReportInitialized As Boolean
    Private Property IsRecordSetAdded As Boolean

    ''' <summary>
    ''' Each method opens its own writer and closes it before returning, so no stream stays open
    ''' between calls.
    ''' </summary>
    Private Property csvWriter As IO.StreamWriter
    ''' <summary>
    ''' Never reset, so the count carries across append calls; once EvalLimiter turns True it stays
    ''' True.
    ''' </summary>
    Private Property EvalCounter As Long = 0
    Private Property EvalLimiter As Boolean = False
    Public Function AddReportHeader(HeaderName As String, HeaderValue As String) As Boolean
        Try
            ' Keys are stored as given, so Dictionary.Add throws on a repeated header name.
            ' The exception is logged and the first value is kept.
            ReportHeaders.Add(HeaderName, HeaderValue)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, dn, "AddReportHeader")
        End Try
    End Function
    ''' <summary>
    ''' Doubles embedded single quotes, so O'Brien becomes 'O''Brien'.
    ''' </summary>
    Public Function Quotes(data As Object) As String
        Return "'" & Replace(data.ToString, "'", "''") & "'"
    End Function
    ''' <summary>
    ''' Doubles embedded double quotes, so 5" disk becomes "5"" disk". A Nothing argument throws on
    ''' ToString.
    ''' </summary>
    Public Function DblQuotes(data As Object) As String
        Return """" & Replace(data.ToString, """", """""") & """"
    End Function

    Public Function AppendRecordSet(ByRef objRecordset As ADOR.Recordset) As Boolean
        Dim iMyCounter As Long
        Dim objField As ADOR.Field
        Dim SBuilder As New Text.StringBuilder
        Try
            ' Opening with append True adds to the file created by StartReportProcessing; if that
            ' file does not exist, StreamWriter creates it.
            csvWriter = New IO.StreamWriter(InputFileName, True)
            With csvWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sBuilder3 As New Text.StringBuilder

                    ' Every later data row is written under this first header row, whatever
                    ' columns a later recordset has.
                    For Each objField In objRecordset.Fields
                        sBuilder3.Append(DblQuotes(objField.Name) & ",")
                    Next

                    ' Drops the trailing comma; with zero fields the builder stays empty and a
                    ' blank line is written.
                    If sBuilder3.ToString.EndsWith(",") Then
                        sBuilder3.Remove(sBuilder3.Length - 1, 1)
                    End If
                    csvWriter.WriteLine(sBuilder3.ToString)
                End If

                ' Also stops at once if an earlier call already reached the evaluation cap.
                While Not objRecordset.EOF AndAlso Not EvalLimiter

                    'Set the datavailable value

                    If Not DataAvailable Then
                        DataAvailable = True
                    End If

                    For Each objField In objRecordset.Fields
                        If objRecordset.Fields.Count >= 1 Then

                            If objRecordset.Fields(objField.Name).Value.ToString.Contains(vbCrLf) Then
                                Dim sData As String

                                sData = String.Empty
                                ' Only CRLF pairs are flattened, so "a" CRLF "b" becomes "a b" and
                                ' the row stays on one line.
                                sData = objRecordset.Fields(objField.Name).Value.ToString.Replace(vbCrLf, " ")

                                SBuilder.Append(DblQuotes(sData) & ",")
                            Else
                                SBuilder.Append(DblQuotes(objRecordset.Fields(objField.Name).Value.ToString) & ",")

                            End If
                        End If
                    Next

                    If SBuilder.ToString.EndsWith(",") Then
                        SBuilder.Remove(SBuilder.Length - 1, 1)
                    End If

                    .WriteLine(SBuilder.ToString)

                    ' The limit is checked after writing, so the row that brings the count to 10
                    ' is still written. Exit While then skips MoveNext, which leaves the recordset
                    ' on that row.
                    If IsEval Then
                        EvalCounter += 1
                        If EvalCounter >= 10 Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If

                    iMyCounter += 1
                    objRecordset.MoveNext()
                    ' Clears the builder so the next row does not inherit this row's text.
                    SBuilder.Length = 0
                End While
            End With
            csvWriter.Flush()
            csvWriter.Close()

        Catch ex As Exception
            ' A failure part-way through leaves the rows already written in the file; the writer
            ' is closed so later calls can reopen the file.
            WriteToLog(Err.Number, Err.Description, dn, "AppendRecordSet")
            If csvWriter IsNot Nothing Then csvWriter.Close()
        End Try
    End Function

    Public Function EndReportProcessing() As Boolean
        Try
            ' Opened even when data exists; in that case nothing is added and the file is only
            ' flushed and closed.
            csvWriter = New IO.StreamWriter(InputFileName, True)
            With csvWriter
                If Not DataAvailable Then
                    .WriteLine("No data is available")

                End If
            End With
            csvWriter.Flush()
            csvWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, dn, "EndReportProcessing")
        End Try
    End Function

    Public Function StartReportProcessing() As Boolean
        Try
            ' Append False truncates any existing file, so this call must come before any append
            ' method.
            csvWriter = New IO.StreamWriter(InputFileName, False)
            With csvWriter
                ' Date.Now is turned into text by DblQuotes through ToString, so the timestamp
                ' follows the current culture's format.
                .WriteLine(DblQuotes("Admin Report Kit for Windows Enterprise v9.0") & "," & DblQuotes(Date.Now))

                .WriteLine()

                For Each sKey As String In ReportHeaders.Keys

                    Dim sValue = String.Empty
                    ' The key comes from the dictionary's own enumeration, so the lookup always
                    ' succeeds.
                    ReportHeaders.TryGetValue(sKey, sValue)

                    .WriteLine(DblQuotes(sKey) & "," & DblQuotes(sValue))
                Next

                .WriteLine()
            End With
            ' Close flushes buffered text before releasing the file.
            csvWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, dn, "StartReportProcessing")

        End Try
    End Function

    Public Function AppendDataFromGridView(ByRef grd As DataGridView) As Boolean
        Dim iMyCounter As Long
        Dim objField As DataGridViewColumn
        Dim objRow As DataGridViewRow
        Dim SBuilder As New Text.StringBuilder

        Try
            csvWriter = New IO.StreamWriter(InputFileName, True)
            With csvWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sBuilder3 As New Text.StringBuilder

                    For Each objField In grd.Columns
                        sBuilder3.Append(DblQuotes(objField.HeaderText) & ",")
                    Next

                    If sBuilder3.ToString.EndsWith(",") Then
                        sBuilder3.Remove(sBuilder3.Length - 1, 1)
                    End If
                    csvWriter.WriteLine(sBuilder3.ToString)
                End If

                ' Once EvalLimiter is True, the loop still visits the remaining rows but writes
                ' nothing.
                For Each objRow In grd.Rows
                    If Not EvalLimiter Then
                        'Set the datavailable value

                        If Not DataAvailable Then
                            DataAvailable = True
                        End If


                        For srvColumnCount As Integer = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then

                                ' Convert.ToString turns a Nothing cell into an empty string; the
                                ' Replace branch below only runs when the text contains CRLF, so
                                ' the value there is not Nothing.
                                If Convert.ToString(objRow.Cells(srvColumnCount).Value).Contains(vbCrLf) Then
                                    Dim sData As String

                                    sData = String.Empty
                                    sData = objRow.Cells(srvColumnCount).Value.ToString.Replace(vbCrLf, " ")

                                    SBuilder.Append(DblQuotes(sData) & ",")
                                Else
                                    SBuilder.Append(DblQuotes(Convert.ToString(objRow.Cells(srvColumnCount).Value)) & ",")

                                End If
                            End If
                        Next

                        If SBuilder.ToString.EndsWith(",") Then
                            SBuilder.Remove(SBuilder.Length - 1, 1)
                        End If

                        .WriteLine(SBuilder.ToString)

                        If IsEval Then
                            EvalCounter += 1
                            If EvalCounter >= 10 Then
                                EvalLimiter = True
                                ' Leaves the remaining grid rows unvisited once the tenth
                                ' evaluation row is written.
                                Exit For
                            End If
                        End If

                        iMyCounter += 1
                        SBuilder.Length = 0
                    End If
                Next
            End With
            csvWriter.Flush()
            csvWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, dn, "AppendDataFromGridView")
            ' Closing here releases the file for later calls; rows already written stay in the
            ' file.
            If csvWriter IsNot Nothing Then csvWriter.Close()

        End Try
    End Function
    ''' <summary>
    ''' Mirrors AppendDataFromGridView but reads DataTable columns and rows; it adds to the same
    ''' header flag and evaluation count.
    ''' </summary>
    Public Function AppendDataFromDatatable(ByRef grd As DataTable) As Boolean
        Dim iMyCounter As Long
        Dim objField As DataColumn
        Dim objRow As DataRow
        Dim SBuilder As New Text.StringBuilder

        Try
            csvWriter = New IO.StreamWriter(InputFileName, True)
            With csvWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sBuilder3 As New Text.StringBuilder

                    For Each objField In grd.Columns
                        sBuilder3.Append(DblQuotes(objField.ColumnName) & ",")
                    Next

                    If sBuilder3.ToString.EndsWith(",") Then
                        sBuilder3.Remove(sBuilder3.Length - 1, 1)
                    End If
                    csvWriter.WriteLine(sBuilder3.ToString)
                End If

                For Each objRow In grd.Rows
                    If Not EvalLimiter Then
                        'Set the datavailable value

                        If Not DataAvailable Then
                            DataAvailable = True
                        End If


                        For srvColumnCount As Integer = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then

                                ' A DBNull value's ToString gives an empty string, so null columns
                                ' come out as "".
                                If objRow(srvColumnCount).ToString.Contains(vbCrLf) Then
                                    Dim sData As String

                                    sData = String.Empty
                                    sData = objRow(srvColumnCount).ToString.Replace(vbCrLf, " ")

                                    SBuilder.Append(DblQuotes(sData) & ",")
                                Else
                                    SBuilder.Append(DblQuotes(objRow(srvColumnCount).ToString) & ",")

                                End If
                            End If
                        Next

                        If SBuilder.ToString.EndsWith(",") Then
                            SBuilder.Remove(SBuilder.Length - 1, 1)
                        End If

                        .WriteLine(SBuilder.ToString)

                        If IsEval Then
                            EvalCounter += 1
                            If EvalCounter >= 10 Then
                                EvalLimiter = True
                                ' Shares EvalCounter with the other append methods; for example,
                                ' after 7 rows from a recordset only 3 rows from this table are
                                ' written.
                                Exit For
                            End If
                        End If

                        iMyCounter += 1
                        SBuilder.Length = 0
                    End If
                Next
            End With
            csvWriter.Flush()
            csvWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, dn, "AppendDataFromDatatable")
            ' As in the other append methods, the file is closed on failure so later calls can
            ' still open it.
            If csvWriter IsNot Nothing Then csvWriter.Close()

        End Try
    End Function
End Class
