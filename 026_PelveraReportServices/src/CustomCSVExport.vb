' Builds a CSV report in the file named by InputFileName, in stages. StartReportProcessing creates
' or overwrites the file with a title line and the ReportHeaders pairs. Each Append method then
' reopens the file in append mode and adds a column header row (first call only) followed by data
' rows taken from a data reader, a DataGridView or a DataTable. EndReportProcessing appends a
' no-data notice and optional legend text. Every call opens its own StreamWriter in CSVWriter and
' closes it before returning, while IsReportInitialized, DataAvailable, EvalLimiter and the
' outside EvalCounter carry state from one call to the next.
Imports Pelvera.ReportServices.mGlob
Imports System.IO
Imports OleDb
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Windows.Forms


''' <summary>
''' This class is used to create custom csv report in a very easy way
''' </summary>
Public Class CustomCSVExport
    ''' <summary>
    ''' Source label passed to WriteToLog in every catch block of this class, together with the name
    ''' of the failing method.
    ''' </summary>
    Dim mProcName As String = "Pelvera.ReportServices - CustomCSVExport"
    ''' <summary>
    ''' Name of the Report
    ''' </summary>
    Public Property ReportName As String
    ''' <summary>
    ''' Name of the product
    ''' </summary>
    Public Property Productname As String
    ''' <summary>
    ''' Version of the product
    ''' </summary>
    Public Property ProductVersion As String
    ''' <summary>
    ''' Name of the CSV file to be created. File should not be in Use.
    ''' </summary>
    Public Property InputFileName As String
    ''' <summary>
    '''Report headers to be added, Key is the header name, Value is Header value
    ''' </summary>
    Public Property ReportHeaders As New Dictionary(Of String, String)
    ''' <summary>
    ''' Property to decide if this is evaluation version of the distribution or not, if this is set to true then
    ''' the number of records is limited to EVAL_RECORD_COUNT
    ''' </summary>
    Public Property IsEval As Boolean = True
    ''' <summary>
    ''' used to identify data is available or not
    ''' </summary>
    Private Property DataAvailable As Boolean
    ''' <summary>
    ''' used to identify whether report is initialized or not, used to avoid multiple initialisation
    ''' </summary>
    Private Property IsReportInitialized As Boolean
    ''' <summary>
    ''' used to identify whether a record set is added or not
    ''' </summary>
    Private Property IsRecordSetAdded As Boolean
    ''' <summary>
    ''' StreamWriter object to write csv data, used to avoid the multiple stream writer call
    ''' </summary>
    Private Property CSVWriter As StreamWriter
    ''' <summary>
    ''' variable used to stop the report generation, control will come out of the loop if this is set to true
    ''' </summary>
    Private Property EvalLimiter As Boolean = False


    ''' <summary>
    ''' AddReportHeader
    ''' Add Header for the report
    ''' </summary>
    ''' <param name="HeaderName">Name of the Item to be added as header</param>
    ''' <param name="HeaderValue">Value for the HEader</param>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        ' Dictionary.Add throws when the key already exists, so adding the same header name twice
        ' is logged through WriteToLog and the first value is kept rather than raising to the
        ' caller; a Nothing name or value also fails inside DblQuotes and ends up here.
        Try
            ' Both key and value are stored already wrapped in double quotes:
            ' AddReportHeader("Server", "DB1") stores the key "Server" and the value "DB1" with
            ' their quote marks included. StartReportProcessing writes them through HeaderQuotes,
            ' which adds nothing, so the quotes reach the file as stored.
            ReportHeaders.Add(DblQuotes(HeaderName), DblQuotes(HeaderValue))
        Catch ex As Exception
            ' Err.Number and Err.Description are VB's legacy error object, which holds the details
            ' of the exception just caught.
            WriteToLog(Err.Number, Err.Description, mProcName, "AddReportHeader")
        End Try
    End Sub

    ''' <summary>
    ''' Function to add quotes to the start and last of an item while inserting to database
    ''' </summary>
    ''' <param name="data">item to be quoted.</param>
    ''' <returns>string - quoted contents</returns>
    ''' <remarks>Mostly used internally</remarks>
    Public Function Quotes(ByVal data As Object) As String
        ' Wraps the text in single quotes and doubles every embedded single quote, so O'Neil
        ' becomes 'O''Neil', the usual form of a SQL string literal; a Nothing argument throws on
        ' ToString.
        Return "'" & Replace(data.ToString, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Function used to add double quotes to the string passed.
    ''' </summary>
    ''' <param name="data">Item to be Quoted</param>
    ''' <returns>String with Start and End double quotes</returns>
    Public Function DblQuotes(ByVal data As Object) As String
        ' Adds the enclosing quotes only and does not escape quotes inside the text; the Append
        ' methods double embedded quotes before calling this, so the result is a valid CSV field.
        ' A Nothing argument throws on ToString.
        Return Chr(34) & data.ToString & Chr(34)
    End Function

    ''' <summary>
    ''' Returns the value's text unchanged, since it concatenates empty strings on both sides.
    ''' StartReportProcessing uses it for the title line and header pairs, so those cells get no
    ''' added quoting; a DateTime becomes text in the current culture's format.
    ''' </summary>
    Public Function HeaderQuotes(ByVal data As Object) As String
        Return "" & data.ToString & ""
    End Function

    ''' <summary>
    ''' Function which adds datareader to the current csv file
    ''' </summary>
    ''' <param name="dataReader">datarader to be added</param>
    Public Sub AppendDatareaderforSQL(ByVal dataReader As SqlDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing)
        ' Writes the rows of the SqlDataReader in the order of Headers, looking each column up by
        ' name, so every entry of Headers must be a column of the reader or Item throws and the
        ' rest of the call is logged and abandoned. The file is opened for append, so
        ' StartReportProcessing must run first to create or reset it; otherwise rows go after
        ' whatever the file already holds. The caller keeps the reader, which is not closed here.
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Dim HighlightComments As String
        ' These three flags go to the IsListContaning helpers with each cell and later to
        ' GetHighlightcomments; they are set to False once per call here, not once per row.
        Dim IsItemasToBeHiglihted As Boolean
        Dim IshighlightedPermissions As Boolean
        Dim IsSelectedAccounts As Boolean
        ' IsHighlightedColumn marks the current row as matched by one of the highlight lists, and
        ' IsHighlightedComments makes sure only the first cell written for such a row gets a
        ' marker prefix.
        Dim IsHighlightedColumn As Boolean = False
        Dim IsHighlightedComments As Boolean = False
        IshighlightedPermissions = False
        IsSelectedAccounts = False
        IsItemasToBeHiglihted = False
        HighlightComments = String.Empty

        Try
            ' Append mode creates the file when it is absent and otherwise writes at its end;
            ' keeping the writer in CSVWriter lets the catch block close it when something fails
            ' midway.
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                ' Only the first Append call on this instance writes a column header row; later
                ' calls add rows under that same header, so every data set appended to one report
                ' should use the same Headers.
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each strHeader As String In Headers
                        SBheaders.Append(DblQuotes(strHeader)).Append(",")
                    Next
                    ' The extra Highlight Comments column title is added only when highlighting is
                    ' on and ItemstoHiglight is not Nothing.
                    If IsHighlightNeeded AndAlso Not ItemstoHiglight Is Nothing Then
                        SBheaders.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If

                    ' Drops the comma left after the last title; with an empty Headers list and no
                    ' extra column the builder stays empty and a blank line is written.
                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                ' Reads forward only, until Read returns False or the record cap exits the loop.
                While dataReader.Read
                    ' DataAvailable lets EndReportProcessing write its no-data line only when no
                    ' Append call on the instance read any row.
                    If Not DataAvailable Then DataAvailable = True
                    For Each strHeader As String In Headers
                        IsHighlightedColumn = False
                        IsHighlightedComments = False
                        ' First pass over the row: each cell's text is tested against the item,
                        ' permission and account lists. VB's Or evaluates all three calls even
                        ' after one has matched, so every helper sees the value. The loop stops at
                        ' the first matching column, and a row with no match ends the loop with
                        ' IsHighlightedColumn False.
                        If IsHighlightNeeded AndAlso (IsListContaningItem(dataReader.Item(strHeader).ToString, ItemstoHiglight, strHeader, IsItemasToBeHiglihted) Or
                                IsListContaningPermissioons(dataReader.Item(strHeader).ToString, PermissionstoHighlight, strHeader, IshighlightedPermissions) Or
                                IsListContaningselectedAccounts(dataReader.Item(strHeader).ToString, AccounttoHighlight, strHeader, IsSelectedAccounts)) Then
                            IsHighlightedColumn = True
                            Exit For
                        End If
                    Next
                    ' Second pass builds the CSV line in Headers order, one quoted field per
                    ' header.
                    For Each strHeader As String In Headers
                        If Headers.Count >= 1 Then

                            Dim contents As String = String.Empty
                            ' A CR LF pair inside a value is replaced by a space so that one
                            ' record never spans several lines; a lone CR or LF is left as it is.
                            If dataReader.Item(strHeader).ToString.Contains(vbCrLf) Then
                                contents = dataReader.Item(strHeader).ToString.Replace(vbCrLf, " ")
                                ' CSV quote escaping: splitting on the double quote and rejoining
                                ' with two of them turns say "hi" into say ""hi"", which DblQuotes
                                ' then wraps as a single field.
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                ' Only the first cell written for a matched row is marked.
                                ' "***Highlighted " is put in front of the text unless
                                ' IsItemasToBeHiglihted is True, in which case the whole cell
                                ' becomes "***ERROR ".
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        If Not IsItemasToBeHiglihted Then
                                            contents = "***Highlighted " & contents
                                        Else
                                            contents = "***ERROR "
                                        End If
                                        IsHighlightedComments = True
                                    End If
                                End If
                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            Else
                                contents = dataReader.Item(strHeader).ToString
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                ' In the single-line branch the first cell of a matched row gets
                                ' "***SELECTED " whichever list caused the match; for example a
                                ' row whose first cell is Alice is written as "***SELECTED Alice".
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        contents = "***SELECTED " & contents
                                        IsHighlightedComments = True
                                    End If
                                End If

                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            End If
                        End If
                    Next

                    ' GetHighlightcomments turns the three flags into the text of the extra
                    ' comments cell. An empty or Nothing result adds no cell, so that row has one
                    ' field fewer than a highlighted row that has comments.
                    If IsHighlightedColumn Then
                        HighlightComments = GetHighlightcomments(IsItemasToBeHiglihted, IshighlightedPermissions, IsSelectedAccounts)
                        If Not String.IsNullOrEmpty(HighlightComments) Then
                            sBuilder.Append(DblQuotes(HighlightComments)).Append(",")
                        End If
                    End If

                    ' Strip the trailing comma, write the finished line, then apply the record cap
                    ' before counting the line.
                    If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                    .WriteLine(sBuilder.ToString)
                    ' The cap counts rows after they are written. With EVAL_RECORD_COUNT = 50, the
                    ' 50th row is written, EvalCounter reaches 50 and the loop stops; -1 sets no
                    ' cap. EvalCounter is never reset in this class, so the count runs across
                    ' every Append call.
                    If IsEval Then
                        EvalCounter += 1
                        If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    Else
                        ' When IsEval is False the cap still applies, but only for the two
                        ' LicenseType strings tested here and only when EVAL_RECORD_COUNT is not
                        ' -1; any other license type writes every row the reader returns.
                        If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                            If EVAL_RECORD_COUNT <> -1 Then
                                EvalCounter += 1
                                If EvalCounter >= EVAL_RECORD_COUNT Then
                                    EvalLimiter = True
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                    lLineCount += 1
                    ' Setting Length to 0 empties the builder but keeps its buffer for the next
                    ' row; when the cap exits the loop this reset is skipped, and the builder is
                    ' not used again after that.
                    sBuilder.Length = 0
                End While
            End With
            ' On success the writer is flushed and closed. On an exception the catch block logs it
            ' and closes the writer, so the rows already written stay in the file and the rest are
            ' not written.
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataReaderforSQL")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Same row writer as AppendDatareaderforSQL for a SQLiteDataReader: header row, two-pass
    ''' highlighting, marker prefixes, quote doubling and the record cap work the same way, and it
    ''' shares IsReportInitialized, DataAvailable and EvalLimiter with the other Append methods on
    ''' the instance.
    ''' </summary>
    Public Sub AppendDatareaderforSQLite(ByVal dataReader As SQLiteDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing)
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Dim HighlightComments As String
        Dim IsItemasToBeHiglihted As Boolean
        Dim IshighlightedPermissions As Boolean
        Dim IsSelectedAccounts As Boolean
        Dim IsHighlightedColumn As Boolean = False
        Dim IsHighlightedComments As Boolean = False
        IshighlightedPermissions = False
        IsSelectedAccounts = False
        IsItemasToBeHiglihted = False
        HighlightComments = String.Empty

        Try
            ' CSVWriter gets a new StreamWriter on every call; each method closes its writer
            ' before returning, so at most one writer per instance is open at a time.
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each strHeader As String In Headers
                        SBheaders.Append(DblQuotes(strHeader)).Append(",")
                    Next
                    If IsHighlightNeeded AndAlso Not ItemstoHiglight Is Nothing Then
                        SBheaders.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If

                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                ' Each matching row is written as soon as it is read, so the whole result set is
                ' never held in memory.
                While dataReader.Read
                    If Not DataAvailable Then DataAvailable = True
                    For Each strHeader As String In Headers
                        IsHighlightedColumn = False
                        IsHighlightedComments = False
                        If IsHighlightNeeded AndAlso (IsListContaningItem(dataReader.Item(strHeader).ToString, ItemstoHiglight, strHeader, IsItemasToBeHiglihted) Or
                                IsListContaningPermissioons(dataReader.Item(strHeader).ToString, PermissionstoHighlight, strHeader, IshighlightedPermissions) Or
                                IsListContaningselectedAccounts(dataReader.Item(strHeader).ToString, AccounttoHighlight, strHeader, IsSelectedAccounts)) Then
                            IsHighlightedColumn = True
                            Exit For
                        End If
                    Next
                    For Each strHeader As String In Headers
                        If Headers.Count >= 1 Then

                            Dim contents As String = String.Empty
                            ' Item(strHeader) is read several times for each cell. This works
                            ' because the reader stays on the current row until the next Read, as
                            ' long as the caller did not open it for sequential access.
                            If dataReader.Item(strHeader).ToString.Contains(vbCrLf) Then
                                contents = dataReader.Item(strHeader).ToString.Replace(vbCrLf, " ")
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        If Not IsItemasToBeHiglihted Then
                                            contents = "***Highlighted " & contents
                                        Else
                                            contents = "***ERROR "
                                        End If
                                        IsHighlightedComments = True
                                    End If
                                End If
                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            Else
                                contents = dataReader.Item(strHeader).ToString
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        contents = "***SELECTED " & contents
                                        IsHighlightedComments = True
                                    End If
                                End If

                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            End If
                        End If
                    Next

                    If IsHighlightedColumn Then
                        HighlightComments = GetHighlightcomments(IsItemasToBeHiglihted, IshighlightedPermissions, IsSelectedAccounts)
                        If Not String.IsNullOrEmpty(HighlightComments) Then
                            sBuilder.Append(DblQuotes(HighlightComments)).Append(",")
                        End If
                    End If

                    If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                    .WriteLine(sBuilder.ToString)
                    ' The cap is checked after the row is written, so the row that brings
                    ' EvalCounter to EVAL_RECORD_COUNT is still in the file and the next row is
                    ' never read.
                    If IsEval Then
                        EvalCounter += 1
                        If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    Else
                        If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                            If EVAL_RECORD_COUNT <> -1 Then
                                EvalCounter += 1
                                If EvalCounter >= EVAL_RECORD_COUNT Then
                                    EvalLimiter = True
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                    lLineCount += 1
                    sBuilder.Length = 0
                End While
            End With
            ' The writer is closed at the end of every call so the next call on the instance can
            ' open the same file again.
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataReaderforSQL")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Function which adds datareader to the current csv file
    ''' </summary>
    ''' <param name="dataReader">datarader to be added</param>

    Public Sub AppendDatareaderforMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal ItemstoHighlightWithBackColor As Dictionary(Of String, String) = Nothing)
        ' OleDb version of the same row writer. Because every Append method reopens the file and
        ' checks IsReportInitialized, one report can mix reader, grid and table sources, and only
        ' the first call supplies the column header row.
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Dim HighlightComments As String
        Dim IsItemasToBeHiglihted As Boolean
        Dim IshighlightedPermissions As Boolean
        Dim IsSelectedAccounts As Boolean
        Dim IsHighlightedColumn As Boolean = False
        Dim IsHighlightedComments As Boolean = False
        IshighlightedPermissions = False
        IsSelectedAccounts = False
        IsItemasToBeHiglihted = False
        HighlightComments = String.Empty
        Try
            ' If another process holds the file, the StreamWriter constructor throws; the catch
            ' block logs it and the call writes nothing.
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each strHeader As String In Headers
                        SBheaders.Append(DblQuotes(strHeader)).Append(",")
                    Next
                    If IsHighlightNeeded AndAlso Not ItemstoHiglight Is Nothing Then
                        SBheaders.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If

                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                ' Rows are taken from the OleDbDataReader one at a time and written in the order
                ' the reader returns them.
                While dataReader.Read
                    If Not DataAvailable Then DataAvailable = True
                    For Each strHeader As String In Headers
                        IsHighlightedColumn = False
                        IsHighlightedComments = False
                        If IsHighlightNeeded AndAlso (IsListContaningItem(dataReader.Item(strHeader).ToString, ItemstoHiglight, strHeader, IsItemasToBeHiglihted) Or
                                IsListContaningPermissioons(dataReader.Item(strHeader).ToString, PermissionstoHighlight, strHeader, IshighlightedPermissions) Or
                                IsListContaningselectedAccounts(dataReader.Item(strHeader).ToString, AccounttoHighlight, strHeader, IsSelectedAccounts)) Then
                            IsHighlightedColumn = True
                            Exit For
                        End If
                    Next
                    For Each strHeader As String In Headers
                        If Headers.Count >= 1 Then

                            Dim contents As String = String.Empty
                            ' Cells are built exactly as in the other reader methods: CR LF
                            ' flattened to a space, quotes doubled, then the marker prefix for the
                            ' first cell of a matched row.
                            If dataReader.Item(strHeader).ToString.Contains(vbCrLf) Then
                                contents = dataReader.Item(strHeader).ToString.Replace(vbCrLf, " ")
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        If Not IsItemasToBeHiglihted Then
                                            contents = "***Highlighted " & contents
                                        Else
                                            contents = "***ERROR "
                                        End If
                                        IsHighlightedComments = True
                                    End If
                                End If
                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            Else
                                contents = dataReader.Item(strHeader).ToString
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        contents = "***SELECTED " & contents
                                        IsHighlightedComments = True
                                    End If
                                End If

                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            End If
                        End If
                    Next

                    ' The comments cell, when present, is always the last field of the line, after
                    ' all Headers columns.
                    If IsHighlightedColumn Then
                        HighlightComments = GetHighlightcomments(IsItemasToBeHiglihted, IshighlightedPermissions, IsSelectedAccounts)
                        If Not String.IsNullOrEmpty(HighlightComments) Then
                            sBuilder.Append(DblQuotes(HighlightComments)).Append(",")
                        End If
                    End If

                    If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                    .WriteLine(sBuilder.ToString)
                    ' A cap reached during an earlier Append call is not checked before this loop,
                    ' so this call still writes one row, which takes EvalCounter past the limit,
                    ' and then stops.
                    If IsEval Then
                        EvalCounter += 1
                        If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    Else
                        If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                            If EVAL_RECORD_COUNT <> -1 Then
                                EvalCounter += 1
                                If EvalCounter >= EVAL_RECORD_COUNT Then
                                    EvalLimiter = True
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                    lLineCount += 1
                    sBuilder.Length = 0
                End While
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataReaderforMDB")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes ACL comparison rows. Headers may include a marker column named by ColumnName; that
    ''' column and every header after it are left out of the header row and of each data row, and
    ''' the marker value decides where blank separator lines go. Cells matching a key of
    ''' ItemstoHighlightwithColor get a "*** " prefix, and repeated Folder Path and Sub-Folders
    ''' values are blanked so a folder shows once per group. The reader must also have a "Folder
    ''' Path" column, which is read after each row is written.
    ''' </summary>
    Public Sub AppendDatareaderforCompareACLUsingSQL(ByVal dataReader As SqlDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Dim HighlightComments As String
        Dim IsItemasToBeHiglihted As Boolean
        Dim IshighlightedPermissions As Boolean
        Dim IsSelectedAccounts As Boolean
        Dim IsHighlightedColumn As Boolean = False
        Dim IsHighlightedComments As Boolean = False
        IshighlightedPermissions = False
        IsSelectedAccounts = False
        IsItemasToBeHiglihted = False
        HighlightComments = String.Empty
        Dim IsItemasToBeHiglihtedwithColor As Boolean = False
        Dim CompareHeader As String = ""
        ' Passed to IsListContaningValue on every test; it is not changed in this method.
        Dim skipIsItemAsToBeHighlight As Boolean = False
        Dim lstHighlightItems As New List(Of String)
        ' IsFolderpath holds the marker value expected next, starting at "No" on every call, so
        ' grouping does not carry over from one call to the next.
        Dim IsFolderpath As String = "No"
        ' IsrepeatedData keeps the "*** " colour-match prefix to the first written cell of a row;
        ' it is reset with IsItemasToBeHiglihtedwithColor at the start of each row in compare
        ' mode.
        Dim IsrepeatedData As Boolean = False
        ' prevFolderSub is set when a Folder Path or Sub-Folders cell repeats the previous row's
        ' Folder Path, so the next folder cell in the same row is blanked as well; it is cleared
        ' at the start of every row.
        Dim prevFolderSub As Boolean = False
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each strHeader As String In Headers
                        ' The header row stops at the ColumnName column. With the default empty
                        ' ColumnName, no header equals it unless Headers holds an empty name, so
                        ' all columns are written.
                        If String.Equals(strHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                        SBheaders.Append(DblQuotes(strHeader)).Append(",")
                    Next
                    If IsHighlightNeeded AndAlso Not ItemstoHiglight Is Nothing Then
                        SBheaders.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If

                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                ' Only the keys of ItemstoHighlightwithColor are used, copied once per call and
                ' only in compare mode with highlighting on; otherwise the list stays empty and no
                ' row gets the colour prefix.
                If IsCompareACLs AndAlso IsHighlightNeeded AndAlso Not IsNothing(ItemstoHighlightwithColor) Then

                    For Each strValue In ItemstoHighlightwithColor.Keys
                        lstHighlightItems.Add(strValue)
                    Next
                End If
                While dataReader.Read
                    If Not DataAvailable Then DataAvailable = True
                    prevFolderSub = False
                    ' Each time the marker cell equals the expected value, ignoring case, a blank
                    ' line is written before the row and the expected value flips. For example,
                    ' marker values No, No, Yes, Yes, No give blank lines before rows 1, 3 and 5,
                    ' because the expected value goes No to Yes to No to Yes.
                    For Each strHeader As String In Headers
                        If String.Equals(strHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            If String.Equals(dataReader.Item(strHeader).ToString, IsFolderpath, StringComparison.InvariantCultureIgnoreCase) Then
                                CSVWriter.WriteLine()
                                If IsFolderpath = "No" Then
                                    IsFolderpath = "Yes"
                                ElseIf IsFolderpath = "Yes" Then
                                    IsFolderpath = "No"
                                End If

                            End If
                        End If
                    Next
                    ' The colour-match test runs every header against every key and sets the flag
                    ' if any pair matches; unlike the first highlight pass it does not stop early.
                    If IsCompareACLs Then
                        IsItemasToBeHiglihtedwithColor = False
                        IsrepeatedData = False
                        For Each strHeader As String In Headers
                            For Each strValue In lstHighlightItems
                                If IsListContaningValue(dataReader.Item(strHeader).ToString, strValue, strHeader, Columnkey, skipIsItemAsToBeHighlight) Then
                                    IsItemasToBeHiglihtedwithColor = True
                                End If
                            Next
                        Next
                    End If
                    For Each strHeader As String In Headers
                        IsHighlightedColumn = False
                        IsHighlightedComments = False
                        If IsHighlightNeeded AndAlso (IsListContaningItem(dataReader.Item(strHeader).ToString, ItemstoHiglight, strHeader, IsItemasToBeHiglihted) Or
                                IsListContaningPermissioons(dataReader.Item(strHeader).ToString, PermissionstoHighlight, strHeader, IshighlightedPermissions) Or
                                IsListContaningselectedAccounts(dataReader.Item(strHeader).ToString, AccounttoHighlight, strHeader, IsSelectedAccounts)) Then
                            IsHighlightedColumn = True
                            Exit For
                        End If
                    Next
                    For Each strHeader As String In Headers
                        ' Row cells stop at the ColumnName column, in step with the header row, so
                        ' the marker column and anything after it are never written.
                        If String.Equals(strHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                        If Headers.Count >= 1 Then

                            Dim contents As String = String.Empty
                            If dataReader.Item(strHeader).ToString.Contains(vbCrLf) Then
                                contents = dataReader.Item(strHeader).ToString.Replace(vbCrLf, " ")
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        If Not IsItemasToBeHiglihted Then
                                            contents = "***Highlighted " & contents
                                        Else
                                            contents = "***ERROR "
                                        End If
                                        IsHighlightedComments = True
                                    End If
                                End If
                                ' The colour prefix is added after any highlight marker, so a
                                ' multi-line cell can read "*** ***Highlighted text".
                                If IsItemasToBeHiglihtedwithColor Then
                                    If Not IsrepeatedData Then
                                        contents = "*** " & contents
                                        IsrepeatedData = True
                                    End If
                                End If
                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            Else
                                contents = dataReader.Item(strHeader).ToString
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                ' Folder cells are compared with the previous row's Folder Path
                                ' using exact, case-sensitive equality. If prev is C:\A and this
                                ' row has Folder Path C:\A and Sub-Folders C:\A\B, both cells are
                                ' written empty, provided Folder Path comes before Sub-Folders in
                                ' Headers.
                                If String.Equals(strHeader, "Folder Path", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(strHeader, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase) Then
                                    If (String.Equals(CompareHeader, contents)) Then
                                        contents = ""
                                        prevFolderSub = True
                                    ElseIf (prevFolderSub) Then
                                        contents = ""
                                    End If
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        contents = "***SELECTED " & contents
                                        IsHighlightedComments = True
                                    End If
                                End If
                                ' Both prefixes can land on the same cell; the first cell of a row
                                ' matched by both tests is written as "*** ***SELECTED Alice".
                                If IsItemasToBeHiglihtedwithColor Then
                                    If Not IsrepeatedData Then
                                        contents = "*** " & contents
                                        IsrepeatedData = True
                                    End If
                                End If

                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            End If
                        End If
                    Next

                    If IsHighlightedColumn Then
                        HighlightComments = GetHighlightcomments(IsItemasToBeHiglihted, IshighlightedPermissions, IsSelectedAccounts)
                        If Not String.IsNullOrEmpty(HighlightComments) Then
                            sBuilder.Append(DblQuotes(HighlightComments)).Append(",")
                        End If
                    End If

                    If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                    .WriteLine(sBuilder.ToString)
                    If IsEval Then
                        EvalCounter += 1
                        If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    Else
                        If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                            If EVAL_RECORD_COUNT <> -1 Then
                                EvalCounter += 1
                                If EvalCounter >= EVAL_RECORD_COUNT Then
                                    EvalLimiter = True
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                    lLineCount += 1
                    sBuilder.Length = 0
                    ' CompareHeader takes this row's raw Folder Path after the line is written,
                    ' ready for the next row's comparison. A reader without that column throws
                    ' here after the first row has been written, and the catch block ends the
                    ' call.
                    CompareHeader = dataReader.Item("Folder Path").ToString
                End While
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataReaderforSQL")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Function which adds datareader to the current csv file
    ''' </summary>
    ''' <param name="dataReader">datarader to be added</param>
    Public Sub AppendDatareaderforCompareACLUsingMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        ' OleDb counterpart of AppendDatareaderforCompareACLUsingSQL, with the same marker column,
        ' blank-line grouping, colour prefix and folder blanking rules; CompareHeader starts
        ' empty, so the first row's folder cells are blanked only if they are empty anyway.
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Dim HighlightComments As String
        Dim IsItemasToBeHiglihted As Boolean
        Dim IshighlightedPermissions As Boolean
        Dim IsSelectedAccounts As Boolean
        Dim IsHighlightedColumn As Boolean = False
        Dim IsHighlightedComments As Boolean = False
        IshighlightedPermissions = False
        IsSelectedAccounts = False
        IsItemasToBeHiglihted = False
        HighlightComments = String.Empty
        Dim IsItemasToBeHiglihtedwithColor As Boolean = False
        Dim CompareHeader As String = ""
        Dim lstHighlightItems As New List(Of String)
        Dim skipIsItemAsToBeHighlight As Boolean = False
        Dim IsFolderpath As String = "No"
        Dim IsrepeatedData As Boolean = False
        Dim prevFolderSub As Boolean = False
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each strHeader As String In Headers
                        If String.Equals(strHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                        SBheaders.Append(DblQuotes(strHeader)).Append(",")
                    Next
                    If IsHighlightNeeded AndAlso Not ItemstoHiglight Is Nothing Then
                        SBheaders.Append(DblQuotes("Highlight Comments")).Append(",")
                    End If

                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                If IsCompareACLs AndAlso IsHighlightNeeded AndAlso Not IsNothing(ItemstoHighlightwithColor) Then

                    For Each strValue In ItemstoHighlightwithColor.Keys
                        lstHighlightItems.Add(strValue)
                    Next
                End If
                While dataReader.Read
                    If Not DataAvailable Then DataAvailable = True
                    prevFolderSub = False
                    For Each strHeader As String In Headers
                        If String.Equals(strHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            ' The blank line is written straight to CSVWriter before the row's own
                            ' line, so it separates the previous group from this row.
                            If String.Equals(dataReader.Item(strHeader).ToString, IsFolderpath, StringComparison.InvariantCultureIgnoreCase) Then
                                CSVWriter.WriteLine()
                                If IsFolderpath = "No" Then
                                    IsFolderpath = "Yes"
                                ElseIf IsFolderpath = "Yes" Then
                                    IsFolderpath = "No"
                                End If
                            End If
                        End If

                    Next

                    If IsCompareACLs Then
                        IsItemasToBeHiglihtedwithColor = False
                        IsrepeatedData = False
                        For Each strHeader As String In Headers
                            For Each strValue In lstHighlightItems
                                ' IsListContaningValue gets the cell, one key, the header and
                                ' Columnkey; any true result marks the whole row for the "*** "
                                ' prefix.
                                If IsListContaningValue(dataReader.Item(strHeader).ToString, strValue, strHeader, Columnkey, skipIsItemAsToBeHighlight) Then

                                    IsItemasToBeHiglihtedwithColor = True
                                End If
                            Next
                        Next
                    End If

                    For Each strHeader As String In Headers
                        IsHighlightedColumn = False
                        IsHighlightedComments = False
                        If IsHighlightNeeded AndAlso (IsListContaningItem(dataReader.Item(strHeader).ToString, ItemstoHiglight, strHeader, IsItemasToBeHiglihted) Or
                                IsListContaningPermissioons(dataReader.Item(strHeader).ToString, PermissionstoHighlight, strHeader, IshighlightedPermissions) Or
                                IsListContaningselectedAccounts(dataReader.Item(strHeader).ToString, AccounttoHighlight, strHeader, IsSelectedAccounts)) Then
                            IsHighlightedColumn = True
                            Exit For
                        End If
                    Next
                    For Each strHeader As String In Headers
                        If String.Equals(strHeader, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then Exit For
                        If Headers.Count >= 1 Then

                            Dim contents As String = String.Empty
                            If dataReader.Item(strHeader).ToString.Contains(vbCrLf) Then
                                contents = dataReader.Item(strHeader).ToString.Replace(vbCrLf, " ")
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        If Not IsItemasToBeHiglihted Then
                                            contents = "***Highlighted " & contents
                                        Else
                                            contents = "***ERROR "
                                        End If
                                        IsHighlightedComments = True
                                    End If
                                End If
                                If IsItemasToBeHiglihtedwithColor Then
                                    If Not IsrepeatedData Then
                                        contents = "*** " & contents
                                        IsrepeatedData = True
                                    End If
                                End If
                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            Else
                                contents = dataReader.Item(strHeader).ToString
                                If contents.Contains(Chr(34)) Then
                                    Dim arrc() As String = contents.Split(Chr(34))
                                    contents = String.Join(Chr(34) & Chr(34), arrc)
                                End If
                                If String.Equals(strHeader, "Folder Path", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(strHeader, "Sub-Folders", StringComparison.InvariantCultureIgnoreCase) Then
                                    ' Once Folder Path is blanked, prevFolderSub also blanks a
                                    ' later Sub-Folders cell in the same row, even if its own
                                    ' value differs from CompareHeader.
                                    If (String.Equals(CompareHeader, contents)) Then
                                        contents = ""
                                        prevFolderSub = True
                                    ElseIf (prevFolderSub) Then
                                        contents = ""
                                    End If
                                End If
                                If IsHighlightedColumn Then
                                    If Not IsHighlightedComments Then
                                        contents = "***SELECTED " & contents
                                        IsHighlightedComments = True
                                    End If
                                End If
                                If IsItemasToBeHiglihtedwithColor Then
                                    If Not IsrepeatedData Then
                                        contents = "*** " & contents
                                        IsrepeatedData = True
                                    End If
                                End If

                                sBuilder.Append(DblQuotes(contents)).Append(",")
                            End If
                        End If
                    Next

                    If IsHighlightedColumn Then
                        HighlightComments = GetHighlightcomments(IsItemasToBeHiglihted, IshighlightedPermissions, IsSelectedAccounts)
                        If Not String.IsNullOrEmpty(HighlightComments) Then
                            sBuilder.Append(DblQuotes(HighlightComments)).Append(",")
                        End If
                    End If

                    If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                    .WriteLine(sBuilder.ToString)
                    If IsEval Then
                        EvalCounter += 1
                        If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    Else
                        If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                            If EVAL_RECORD_COUNT <> -1 Then
                                EvalCounter += 1
                                If EvalCounter >= EVAL_RECORD_COUNT Then
                                    EvalLimiter = True
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                    lLineCount += 1
                    sBuilder.Length = 0
                    ' Taken after the cap check, so on the row that stops the loop CompareHeader
                    ' is not updated, which has no effect because no further row is read.
                    CompareHeader = dataReader.Item("Folder Path").ToString
                End While
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataReaderforMDB")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Function to be called at the end of the report, writes the no data message and the legends
    ''' </summary>
    Public Sub EndReportProcessing(Optional ByVal legends As String = "")

        ' Appends closing lines after all data. DataAvailable is False only when no Append call on
        ' this instance read a row, and then the plain line No data is available is written.
        Dim LegendAsStartComments As String = ""
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not DataAvailable Then
                    .WriteLine("No data is available")
                End If
                ' The legend follows a blank line and is written as one raw line without quoting,
                ' so commas or line breaks in it make extra cells or lines. An empty string writes
                ' nothing; Nothing is not equal to String.Empty, so it writes two blank lines.
                If Not String.Equals(String.Empty, legends, StringComparison.InvariantCultureIgnoreCase) Then
                    .WriteLine("")
                    LegendAsStartComments = legends
                    .WriteLine(LegendAsStartComments)
                End If
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "EndReportProcessing")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Function to be called before data is added, this will create the report file and add the header
    ''' in the report.
    ''' </summary>
    Public Sub StartReportProcessing()
        ' Must be the first call of a report: append = False creates the file or empties an
        ' existing one. The instance flags are not reset here, so a new report needs a new
        ' instance to get its column header row.
        Try
            CSVWriter = New StreamWriter(InputFileName, False)
            With CSVWriter
                ' The title line is the product name, " v", the version, a comma and DateTime.Now
                ' as culture-formatted text; Productname A and ProductVersion B give A vB followed
                ' by the timestamp in the second cell.
                .WriteLine(HeaderQuotes(Productname & " v" & ProductVersion) & "," &
                           HeaderQuotes(DateTime.Now))
                .WriteLine()
                ' Each header pair is written on its own line as name,value. Pairs added through
                ' AddReportHeader already carry double quotes, while pairs put straight into
                ' ReportHeaders are written as given.
                For Each strItem In ReportHeaders.Keys
                    Dim ColumnName As String = strItem
                    Dim ColumnValue As String = String.Empty
                    ' The key comes from the same dictionary, so this lookup always finds a value.
                    ReportHeaders.TryGetValue(ColumnName, ColumnValue)
                    .WriteLine(HeaderQuotes(ColumnName) & "," & HeaderQuotes(ColumnValue))
                Next
                .WriteLine()

            End With
            ' No separate Flush is needed because StreamWriter.Close flushes its buffer before
            ' closing.
            CSVWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "StartReportProcessing")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Function to Add datareader coming from Datagrid.
    ''' If you are using data grid as a view control for your application, then this function can
    ''' be used.
    ''' </summary>
    ''' <param name="grd">Name of the datagrid which you wanted to add to the report</param>
    ''' <remarks>Grid display name will be used as the column header text in the report</remarks>
    Public Sub AppendDataFromGridView(ByRef grd As DataGridView)

        ' Writes every DataGridViewRow in column index order, with the grid's HeaderText as the
        ' column titles. Values go through Convert.ToString, so Nothing and DBNull become empty
        ' fields instead of throwing. When the grid lets users add rows, its blank new row is part
        ' of Rows and is written as a line of empty fields.
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder

        Try
            CSVWriter = New StreamWriter(InputFileName, True)

            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each col As DataGridViewColumn In grd.Columns
                        SBheaders.Append(DblQuotes(col.HeaderText)).Append(",")
                    Next
                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                For Each dr As DataGridViewRow In grd.Rows
                    ' Rows are skipped once EvalLimiter is set, whether by this call or by an
                    ' earlier Append on the instance; when the cap is reached inside this call,
                    ' Exit For leaves the row loop at once.
                    If Not EvalLimiter Then

                        ' The flag is set for the first row seen even if later rows are skipped by
                        ' the cap.
                        If Not DataAvailable Then DataAvailable = True
                        For i As Integer = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then
                                If Convert.ToString(dr.Cells(i).Value).Contains(vbCrLf) Then
                                    Dim contents As String = String.Empty
                                    ' Quotes are doubled with String.Replace here; 12" screen
                                    ' becomes 12"" screen, the same result as the Split and Join
                                    ' form in the reader methods.
                                    contents = Convert.ToString(dr.Cells(i).Value).Replace(vbCrLf, " ").Replace(Chr(34), Chr(34) & Chr(34))
                                    sBuilder.Append(DblQuotes(contents)).Append(",")
                                Else
                                    sBuilder.Append(DblQuotes(Convert.ToString(dr.Cells(i).Value).Replace(Chr(34), Chr(34) & Chr(34)))).Append(",")
                                End If
                            End If
                        Next

                        If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                        .WriteLine(sBuilder.ToString)
                        ' Worked cap: with EVAL_RECORD_COUNT = 10 and EvalCounter already at 7
                        ' from an earlier call, this call writes three rows, reaching 8, 9 and 10,
                        ' and then stops.
                        If IsEval Then
                            EvalCounter += 1
                            If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                                EvalLimiter = True
                                Exit For
                            End If
                        Else
                            If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                                If EVAL_RECORD_COUNT <> -1 Then
                                    EvalCounter += 1
                                    If EvalCounter >= EVAL_RECORD_COUNT Then
                                        EvalLimiter = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        lLineCount += 1
                        sBuilder.Length = 0
                    End If
                Next
            End With
            ' Rows written before a failure stay in the file because the catch block still closes
            ' the writer.
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataFromGridView")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Function to Add data coming from a DataTable.
    ''' </summary>
    ''' <param name="grd">DataTable which you wanted to add to the report</param>
    ''' <remarks>Column name will be used as the column header text in the report</remarks>
    Public Sub AppendDataFromDatatable(ByRef grd As DataTable)
        ' DataTable version of AppendDataFromGridView: column titles come from ColumnName and
        ' cells from DataRow.Item(i).ToString, which gives an empty string for DBNull. EvalLimiter
        ' skipping, quote doubling and the cap work as in the grid method.
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each col As DataColumn In grd.Columns
                        SBheaders.Append(DblQuotes(col.ColumnName)).Append(",")
                    Next
                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                For Each dr As DataRow In grd.Rows
                    ' A cap reached by any earlier Append call leaves every row of this table
                    ' unwritten, though the header row may still be written.
                    If Not EvalLimiter Then

                        If Not DataAvailable Then DataAvailable = True
                        For i As Integer = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then
                                If dr.Item(i).ToString.Contains(vbCrLf) Then
                                    Dim contents As String = String.Empty
                                    ' CR LF becomes a space first and then each quote is doubled,
                                    ' so a two-line value with a quote still ends up as one valid
                                    ' CSV field.
                                    contents = dr.Item(i).ToString.Replace(vbCrLf, " ").Replace(Chr(34), Chr(34) & Chr(34))
                                    sBuilder.Append(DblQuotes(contents)).Append(",")
                                Else
                                    sBuilder.Append(DblQuotes(dr.Item(i).ToString.Replace(Chr(34), Chr(34) & Chr(34)))).Append(",")
                                End If
                            End If
                        Next

                        If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                        .WriteLine(sBuilder.ToString)
                        ' The cap is counted per data row and shared with all other Append calls
                        ' through EvalCounter.
                        If IsEval Then
                            EvalCounter += 1
                            If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                                EvalLimiter = True
                                Exit For
                            End If
                        Else
                            If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                                If EVAL_RECORD_COUNT <> -1 Then
                                    EvalCounter += 1
                                    If EvalCounter >= EVAL_RECORD_COUNT Then
                                        EvalLimiter = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        lLineCount += 1
                        sBuilder.Length = 0
                    End If
                Next
            End With
            ' Flush and Close end this call; the next Append or EndReportProcessing reopens the
            ' file in append mode.
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendDataFromGridView")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub
    Public Sub AppendUserReportDataFromDatatable(ByRef grd As DataTable, ByRef UserReport As String)
        ' Writes a grouped user report from a table whose columns 0 and 1 hold group labels and
        ' whose remaining columns hold the data. Columns 0 and 1 are never written as data cells,
        ' and a row whose column 2 reads User Name or Folder or File Name is treated as a section
        ' heading. The table needs at least three columns, or dr.Item(2) throws and the catch
        ' block ends the call.
        Dim lLineCount As Long
        Dim sBuilder As New Text.StringBuilder
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim SBheaders As New Text.StringBuilder
                    For Each col As DataColumn In grd.Columns
                        ' The first call writes a row of empty quoted cells, one per table column,
                        ' instead of column names; with 5 columns that is five empty fields, two
                        ' more than each data line has.
                        SBheaders.Append(DblQuotes("")).Append(",")
                    Next
                    If SBheaders.ToString.EndsWith(",") Then SBheaders.Remove(SBheaders.Length - 1, 1)
                    CSVWriter.WriteLine(SBheaders.ToString)
                End If
                For Each dr As DataRow In grd.Rows
                    If Not EvalLimiter Then
                        If Not DataAvailable Then DataAvailable = True
                        ' A heading row is preceded by label lines. For Group Membership or
                        ' OneDrive Access the column 0 text gets a line of its own, and unless
                        ' column 1 is OneDrive Access the column 1 text follows on its own line;
                        ' the heading row is then written below them as an ordinary data line.
                        If dr.Item(2).ToString = "User Name" Or dr.Item(2).ToString = "Folder or File Name" Then
                            If dr.Item(1).ToString = "Group Membership" Or dr.Item(1).ToString = "OneDrive Access" Then
                                ' The loop runs Columns.Count - 2 times, so a label line has as
                                ' many cells as a data line; with 5 columns, i runs 0 to 2, giving
                                ' the label and two empty cells.
                                For i = 0 To grd.Columns.Count - 3
                                    If i = 0 Then
                                        sBuilder.Append(DblQuotes(dr.Item(0).ToString)).Append(",")
                                    Else
                                        sBuilder.Append(DblQuotes("")).Append(",")
                                    End If
                                Next
                                If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                                .WriteLine(sBuilder.ToString)
                                sBuilder.Length = 0
                            End If
                            ' For a heading row whose column 1 is Group Membership both label
                            ' lines are written; for any other column 1 text only the column 1
                            ' line; for OneDrive Access only the column 0 line.
                            If dr.Item(1).ToString <> "OneDrive Access" Then
                                For j = 0 To grd.Columns.Count - 3
                                    If j = 0 Then
                                        sBuilder.Append(DblQuotes(dr.Item(1).ToString)).Append(",")
                                    Else
                                        sBuilder.Append(DblQuotes("")).Append(",")
                                    End If
                                Next
                                If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                                .WriteLine(sBuilder.ToString)
                                sBuilder.Length = 0
                            End If
                        End If
                        For k = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then
                                ' Columns 0 and 1 hold the labels already written above, so a data
                                ' line starts at column 2.
                                If k = 0 Or k = 1 Then
                                    Continue For
                                ElseIf dr.Item(k).ToString.Contains(vbCrLf) Then
                                    Dim contents As String = String.Empty
                                    contents = dr.Item(k).ToString.Replace(vbCrLf, " ").Replace(Chr(34), Chr(34) & Chr(34))
                                    sBuilder.Append(DblQuotes(contents)).Append(",")
                                Else
                                    sBuilder.Append(DblQuotes(dr.Item(k).ToString.Replace(Chr(34), Chr(34) & Chr(34)))).Append(",")
                                End If
                            End If
                        Next

                        If sBuilder.ToString.EndsWith(",") Then sBuilder.Remove(sBuilder.Length - 1, 1)
                        .WriteLine(sBuilder.ToString)
                        ' Only the data line counts toward the cap; the label lines written for a
                        ' heading row are not counted.
                        If IsEval Then
                            EvalCounter += 1
                            If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                                EvalLimiter = True
                                Exit For
                            End If
                        Else
                            If LicenseType = "NFR License" Or LicenseType = "Consulting License" Then
                                If EVAL_RECORD_COUNT <> -1 Then
                                    EvalCounter += 1
                                    If EvalCounter >= EVAL_RECORD_COUNT Then
                                        EvalLimiter = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        lLineCount += 1
                        sBuilder.Length = 0
                    End If
                Next
            End With
            ' The writer is closed so that EndReportProcessing can reopen the same file to add its
            ' closing lines.
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mProcName, "AppendUserReportDataFromGridView")
            If CSVWriter IsNot Nothing Then CSVWriter.Close()
        End Try
    End Sub
End Class
