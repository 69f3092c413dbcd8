''' <summary>
''' Writes an HTML report to the file at InputFileName in three stages, each opening and closing its
''' own StreamWriter so the file is never held between calls. StartReportProcessing must run first:
''' it overwrites the file with the page head, a banner and the ReportHeaders block, and leaves a
''' data table with an open header row. One or more append calls then add rows from an ADO
''' recordset, a DataGridView or a DataTable, and the first of them also fills and closes that
''' header row. EndReportProcessing closes the table and the page. Errors are logged through
''' WriteToLog and not raised to the caller.
''' </summary>
Public Class CustomHTMLExport

    Private _ReportName As String
    ''' <summary>
    ''' Written into the page title as it stands, with no escaping.
    ''' </summary>
    Public Property ReportName() As String
        Get
            Return Me._ReportName
        End Get
        Set(ByVal value As String)
            Me._ReportName = value
        End Set
    End Property

    Private _InputFileName As String
    ''' <summary>
    ''' Path of the output file: StartReportProcessing overwrites it, and every other method appends
    ''' to it.
    ''' </summary>
    Public Property InputFileName() As String
        Get
            Return Me._InputFileName
        End Get
        Set(ByVal value As String)
            Me._InputFileName = value
        End Set
    End Property

    Private _ReportHeaders As New Dictionary(Of String, String)
    ''' <summary>
    ''' Label and value pairs listed above the data table. They must be added before
    ''' StartReportProcessing, because only that method writes them.
    ''' </summary>
    Public Property ReportHeaders() As Dictionary(Of String, String)
        Get
            Return Me._ReportHeaders
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            Me._ReportHeaders = value
        End Set
    End Property

    Private _IsEval As Boolean = True
    ''' <summary>
    ''' Defaults to True, which caps the rows written at ten across all append calls together.
    ''' </summary>
    Public Property IsEval() As Boolean
        Get
            Return Me._IsEval
        End Get
        Set(ByVal value As Boolean)
            Me._IsEval = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the first data row that any append call writes. EndReportProcessing shows a no-data
    ''' notice while it is still False.
    ''' </summary>
    Private Property DataAvailable() As Boolean
        Get
            Return Me._DataAvailable
        End Get
        Set(ByVal value As Boolean)
            Me._DataAvailable = value
        End Set
    End Property
    Private _DataAvailable As Boolean

    ''' <summary>
    ''' Ensures that header cells are written once, taken from the columns of the first append call
    ''' only.
    ''' </summary>
    Private Property IsReportInitialized() As Boolean
        Get
            Return Me._IsReportInitialized
        End Get
        Set(ByVal value As Boolean)
            Me._IsReportInitialized = value
        End Set
    End Property
    Private _IsReportInitialized As Boolean

    Private Property IsRecordSetAdded() As Boolean
        Get
            Return Me._IsRecordSetAdded
        End Get
        Set(ByVal value As Boolean)
            Me._IsRecordSetAdded = value
        End Set
    End Property
    Private _IsRecordSetAdded As Boolean

    ''' <summary>
    ''' Counts rows written while IsEval is True. It is kept across append calls, so the cap of ten
    ''' applies to the report as a whole.
    ''' </summary>
    Private Property EvalCounter() As Long
        Get
            Return Me._EvalCounter
        End Get
        Set(ByVal value As Long)
            Me._EvalCounter = value
        End Set
    End Property
    Private _EvalCounter As Long = 0

    ''' <summary>
    ''' Set once EvalCounter reaches ten. From then on, every append call writes no further rows.
    ''' </summary>
    Private Property EvalLimiter() As Boolean
        Get
            Return Me._EvalLimiter
        End Get
        Set(ByVal value As Boolean)
            Me._EvalLimiter = value
        End Set
    End Property
    Private _EvalLimiter As Boolean = False

    ''' <summary>
    ''' Reassigned by each method and only open between that method's open and close.
    ''' </summary>
    Private Property HTMLWriter() As IO.StreamWriter
        Get
            Return Me._HTMLWriter
        End Get
        Set(ByVal value As IO.StreamWriter)
            Me._HTMLWriter = value
        End Set
    End Property
    Private _HTMLWriter As IO.StreamWriter
    ''' <summary>
    ''' Source tag passed to WriteToLog. Each Catch block declares its own ex, which hides this
    ''' field, so those blocks must use Me.ex.
    ''' </summary>
    Dim ex As String = "ExportToHTML"

    Public Function AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String) As Boolean
        Try
            ' Dictionary.Add throws on a key that is already present. The error is logged and the
            ' first value is kept.
            Me.ReportHeaders.Add(HeaderName, HeaderValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.ex, "AddReportHeader")
        End Try
    End Function

    Public Function AppendRecordSet(ByRef objRecordset As ADOR.Recordset) As Boolean
        Dim strValue As New Text.StringBuilder
        Dim objField As ADOR.Field
        Dim lngRecordCount As Long
        Try
            ' Opens in append mode, so rows follow whatever StartReportProcessing or an earlier
            ' append call wrote.
            Me.HTMLWriter = New IO.StreamWriter(Me.InputFileName, True) : With Me.HTMLWriter
                ' The first append call closes the header row that StartReportProcessing left
                ' open. Later calls add no header cells, even if their columns differ.
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True
                    ' Field names are written as they stand, without escaping.
                    For Each objField In objRecordset.Fields
                        If objRecordset.Fields.Count >= 1 Then Me.HTMLWriter.WriteLine("     <Th>" & objField.Name & "</Th>")
                    Next
                    Me.HTMLWriter.WriteLine("    </Tr>")
                End If
                ' Stops at the end of the recordset or once the evaluation cap is reached. If an
                ' earlier call already reached the cap, this call writes no rows.
                While objRecordset.EOF = False AndAlso Me.EvalLimiter = False
                    If Me.DataAvailable = False Then Me.DataAvailable = True
                    .WriteLine("    <Tr Class='Tr'>")
                    For Each objField In objRecordset.Fields
                        If objRecordset.Fields.Count >= 1 Then
                            If IsDBNull(objRecordset.Fields(objField.Name).Value.ToString) Then
                                strValue.Append(Replace( _
                                                Replace( _
                                                Replace("", _
                                                        "<", _
                                                        "&lt;"), _
                                                    ">", _
                                                    "&gt;"), _
                                                vbNewLine, _
                                                "<Br/>"))
                                If strValue.ToString = "" Then strValue.Append("&nbsp;")
                                .WriteLine("     <Td>" & strValue.ToString & "</Td>")
                            Else
                                ' Order matters: < and > are escaped before line breaks become
                                ' <Br/>, otherwise the inserted tags would be escaped too. Only CR
                                ' LF pairs are converted, and & and quotes pass through unchanged.
                                ' For example, "a<b" & vbNewLine & "c" becomes a&lt;b<Br/>c.
                                strValue.Append(Replace( _
                                                Replace( _
                                                Replace(objRecordset.Fields(objField.Name).Value.ToString, _
                                                        "<", _
                                                        "&lt;"), _
                                                    ">", _
                                                    "&gt;"), _
                                                vbNewLine, _
                                                "<Br/>"))
                                ' An empty value, including a null field whose text is empty,
                                ' becomes &nbsp; so the cell is not left empty.
                                If strValue.ToString = "" Then strValue.Append("&nbsp;")
                                .WriteLine("     <Td>" & strValue.ToString & "</Td>")
                            End If
                        End If
                        ' Clears the builder for the next field, since Append would otherwise add
                        ' each value onto the previous one.
                        strValue.Length = 0
                    Next
                    .WriteLine("    </Tr>")
                    lngRecordCount += 1
                    ' Example with IsEval True: a first call that writes 7 rows leaves EvalCounter
                    ' at 7, so a second call writes 3 rows and stops.
                    If Me.IsEval = True Then
                        Me.EvalCounter += 1
                        If Me.EvalCounter >= 10 Then
                            Me.EvalLimiter = True
                            ' Leaves the loop before MoveNext, so the recordset stays positioned
                            ' on the tenth row written.
                            Exit While
                        End If
                    End If
                    objRecordset.MoveNext()
                    strValue.Length = 0
                End While
            End With
            ' Flushing and closing release the file so the next method can reopen it.
            Me.HTMLWriter.Flush()
            Me.HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.ex, "AppendRecordSet")
            ' Closes the writer after a failure so the file is not left open for later calls.
            If Me.HTMLWriter IsNot Nothing Then Me.HTMLWriter.Close()
        End Try
    End Function

    Public Function EndReportProcessing() As Boolean
        Try
            ' Reopens in append mode. DataAvailable is still False if no append call wrote a row.
            Me.HTMLWriter = New IO.StreamWriter(Me.InputFileName, True) : With Me.HTMLWriter
                ' With no rows, the open data table is closed here and a red notice follows. The
                ' closing lines below are written in either case.
                If Me.DataAvailable = False Then
                    .WriteLine("   </Table>")
                    .WriteLine("   <Br/>")
                    .WriteLine("   <Font Color='Red'>No data is available</Font><Br><Br>")
                End If
                .WriteLine("   </Table>")
                .WriteLine("   <Br/>")
8:              .WriteLine("   <Br/><Font style='width:100%;background-color:#ffeee0;text-align:center'>End of report</Font>")
                .WriteLine(" </Body>")
                .WriteLine("</Html>")
            End With
            Me.HTMLWriter.Flush()
            Me.HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.ex, "EndReportProcessing")
        End Try
    End Function

    Public Function StartReportProcessing() As Boolean
        Dim hdrCount As Integer
        Dim hdrKey, hdrValue As String
        Try
            ' Append is False, so any existing file is overwritten. This call must therefore come
            ' before any append call or EndReportProcessing.
            Me.HTMLWriter = New IO.StreamWriter(Me.InputFileName, False) : With Me.HTMLWriter
                .WriteLine("<Html>")
                .WriteLine(" <Head>")
                .WriteLine("  <Title>" & Me.ReportName & "</Title>")
                .WriteLine(" </Head>")
                .WriteLine("  <Style>")
                .WriteLine("  <!--")
                .WriteLine("  HR     {Height:1Px;Width:100%;}")
                .WriteLine("  Table  {Width:100%;Border-Collapse:Collapse;Border:1px Outset}")
                .WriteLine("  TH     {background-color:#d4d0c8;Border:1Px Outset}")
                .WriteLine("  TR     {Text-Align:Left;Vertical-Align:Top;Font-Size:14;Font-Weight:regular}")
                .WriteLine("  TD     {Border-Right:1Px Solid;;Vertical-Align:Top;Font-Size:16;}")
                .WriteLine("  .TableNone {Width:100%;Border:0Px}")
                .WriteLine("  .TableInfo {Width:0%;Border:0Px}")
                .WriteLine("  .TdNone {Border:0Px}")
                .WriteLine("  .Tr0    {BackGround-Color:#FFFFFF}")
                .WriteLine("  .Tr1    {BackGround-Color:#EEEEEE}")
                .WriteLine("  -->")
                .WriteLine("  </Style>")
                .WriteLine(" <Body>")
                .WriteLine("  <Table Class='TableNone'Border='1'>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone'><Font Size='4'><B>Admin Report Kit for Windows Enterprise v9.0</B></Font></Td>")
                ' Date.Now is rendered in the current culture's default date and time format.
                .WriteLine("    <Td Class='TdNone' Align='Right'>" & Date.Now & "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Tr><Td Class='TdNone' Colspan='3'><Hr/></Td></Tr>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                .WriteLine("    <Table Border='1' Class='TableInfo'>")
                .WriteLine("    </Tr>")
                hdrCount = 0
                For Each hdrKey In Me.ReportHeaders.Keys
                    ' With more than three headers, a rule and a new info table start before the
                    ' 4th and 8th entries (hdrCount 3 and 7). For example, nine headers give
                    ' groups of 3, 4 and 2, while three or fewer headers get no break.
                    If Me.ReportHeaders.Keys.Count > 3 AndAlso (hdrCount = 3 Or hdrCount = 7) Then
                        .WriteLine("  <Table Class='TableNone'>")
                        .WriteLine("   <Tr><Td Class='TdNone' Colspan='2'><Hr/></Td></Tr>")
                        .WriteLine("  </Table>")
                        .WriteLine("    <Tr>")
                        .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                        .WriteLine("    <Table Border='1' Class='TableInfo'>")
                        .WriteLine("    </Tr>")
                    End If
                    hdrValue = String.Empty
                    ' The key comes from the same dictionary, so the lookup finds it. hdrValue is
                    ' reset first so that no earlier value carries over.
                    Me.ReportHeaders.TryGetValue(hdrKey, hdrValue)
                    .WriteLine("    <Tr>")
                    .WriteLine("    <Td Class='TdNone' VAlign='Top'><B>" & hdrKey & ":&nbsp;</B></Td>")
                    ' Only the value is escaped, and only for < and >. The key is written as it
                    ' stands.
                    .WriteLine("    <Td Class='TdNone'>" & hdrValue.Replace("<", "&lt;").Replace(">", "&gt;") & "</Td>")
                    .WriteLine("    </Tr>")
                    hdrCount += 1
                Next
                ' Closes the info table and the banner table, then opens the data table and its
                ' first row. That row is left open for the Th cells of the first append call.
                .WriteLine("    </Table>")
                .WriteLine("    </Td>")
                .WriteLine("    </Table>")
                .WriteLine("   <Br>")
                .WriteLine("   <Table>")
                .WriteLine("    <Tr>")
            End With
            ' Close flushes the buffered output before it releases the file.
            Me.HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.ex, "StartReportProcessing")
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as AppendRecordSet, but the header cells come from each column's
    ''' HeaderText and cells are read by column index.
    ''' </summary>
    Public Function AppendDataFromGridView(ByRef objRecords As DataGridView) As Boolean
        Dim strValue As New Text.StringBuilder
        Dim objColumn As DataGridViewColumn
        Dim objRow As DataGridViewRow
        Dim lngRecordCount As Long
        Try
            Me.HTMLWriter = New IO.StreamWriter(Me.InputFileName, True) : With Me.HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True
                    For Each objColumn In objRecords.Columns
                        If objRecords.Columns.Count >= 1 Then Me.HTMLWriter.WriteLine("     <Th>" & objColumn.HeaderText & "</Th>")
                    Next
                    Me.HTMLWriter.WriteLine("    </Tr>")
                End If
                ' Every row is visited. The EvalLimiter check skips writing once the cap is hit,
                ' and the Exit For below ends the loop right after the tenth row.
                For Each objRow In objRecords.Rows
                    If Me.EvalLimiter = False Then
                        If Me.DataAvailable = False Then Me.DataAvailable = True
                        .WriteLine("    <Tr Class='Tr'>")
                        For intColumnCount As Integer = 0 To objRecords.Columns.Count - 1
                            If objRecords.Columns.Count >= 1 Then
                                ' A cell holding DBNull or Nothing takes the empty branch and is
                                ' written as &nbsp;.
                                If IsDBNull(objRow.Cells(intColumnCount).Value) OrElse objRow.Cells(intColumnCount).Value Is Nothing Then
                                    strValue.Append(Replace( _
                                                    Replace( _
                                                    Replace("", _
                                                            "<", _
                                                            "&lt;"), _
                                                        ">", _
                                                        "&gt;"), _
                                                    vbNewLine, _
                                                    "<Br/>"))
                                    If strValue.ToString = "" Then strValue.Append("&nbsp;")
                                    .WriteLine("     <Td>" & strValue.ToString & "</Td>")
                                Else
                                    strValue.Append(Replace( _
                                                    Replace( _
                                                    Replace(objRow.Cells(intColumnCount).Value.ToString, _
                                                            "<", _
                                                            "&lt;"), _
                                                        ">", _
                                                        "&gt;"), _
                                                    vbNewLine, _
                                                    "<Br/>"))
                                    If strValue.ToString = "" Then strValue.Append("&nbsp;")
                                    .WriteLine("     <Td>" & strValue.ToString & "</Td>")
                                End If
                            End If
                            ' Clears the builder for the next cell, since Append would otherwise
                            ' join this value to the next one.
                            strValue.Length = 0
                        Next
                        .WriteLine("    </Tr>")
                        lngRecordCount += 1
                        If Me.IsEval = True Then
                            Me.EvalCounter += 1
                            If Me.EvalCounter >= 10 Then
                                Me.EvalLimiter = True
                                Exit For
                            End If
                        End If
                        strValue.Length = 0
                    End If
                Next
            End With
            Me.HTMLWriter.Flush()
            Me.HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.ex, "AppendDataFromGridView")
            If Me.HTMLWriter IsNot Nothing Then Me.HTMLWriter.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow again, with ColumnName as the header text. Each value is taken through
    ''' the DataRow indexer and ToString, and because DBNull gives an empty string, a null value
    ''' becomes &amp;nbsp;.
    ''' </summary>
    Public Function AppendDataFromDataTable(ByRef objRecords As DataTable) As Boolean
        Dim strValue As New Text.StringBuilder
        Dim objColumn As DataColumn
        Dim objRow As DataRow
        Dim lngRecordCount As Long
        Try
            ' Append mode keeps what the earlier stages wrote.
            Me.HTMLWriter = New IO.StreamWriter(Me.InputFileName, True)
            With Me.HTMLWriter
                If Me.IsReportInitialized = False Then
                    Me.IsReportInitialized = True
                    For Each objColumn In objRecords.Columns
                        If objRecords.Columns.Count >= 1 Then Me.HTMLWriter.WriteLine("     <Th>" & objColumn.ColumnName & "</Th>")
                    Next
                    Me.HTMLWriter.WriteLine("    </Tr>")
                End If
                ' Rows are visited in collection order. Once the cap is hit, the Exit For below
                ' stops the loop.
                For Each objRow In objRecords.Rows
                    If Me.EvalLimiter = False Then
                        If Me.DataAvailable = False Then Me.DataAvailable = True
                        .WriteLine("    <Tr Class='Tr'>")
                        For intColumnCount As Integer = 0 To objRecords.Columns.Count - 1
                            If objRecords.Columns.Count >= 1 Then
                                If IsDBNull(objRow(intColumnCount).ToString) Then
                                    strValue.Append(Replace( _
                                                    Replace( _
                                                    Replace("", _
                                                            "<", _
                                                            "&lt;"), _
                                                        ">", _
                                                        "&gt;"), _
                                                    vbNewLine, _
                                                    "<Br/>"))
                                    If strValue.ToString = "" Then strValue.Append("&nbsp;")
                                    .WriteLine("     <Td>" & strValue.ToString & "</Td>")
                                Else
                                    strValue.Append(Replace( _
                                                    Replace( _
                                                    Replace(objRow(intColumnCount).ToString, _
                                                            "<", _
                                                            "&lt;"), _
                                                        ">", _
                                                        "&gt;"), _
                                                    vbNewLine, _
                                                    "<Br/>"))
                                    If strValue.ToString = "" Then strValue.Append("&nbsp;")
                                    .WriteLine("     <Td>" & strValue.ToString & "</Td>")
                                End If
                            End If
                            strValue.Length = 0
                        Next
                        .WriteLine("    </Tr>")
                        lngRecordCount += 1
                        If Me.IsEval = True Then
                            Me.EvalCounter += 1
                            If Me.EvalCounter >= 10 Then
                                Me.EvalLimiter = True
                                Exit For
                            End If
                        End If
                        strValue.Length = 0
                    End If
                Next
            End With
            Me.HTMLWriter.Flush()
            Me.HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.ex, "AppendDataFromDataTable")
            ' Closes the writer after a failure so the file is not left open for later calls.
            If Me.HTMLWriter IsNot Nothing Then Me.HTMLWriter.Close()
        End Try
    End Function

End Class
