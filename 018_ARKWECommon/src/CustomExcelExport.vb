' Writes tabular data into an .xlsx workbook with the Open XML SDK, streaming rows through one
' shared OpenXmlWriter rather than building each sheet's XML tree in memory. StartReportProcessing
' creates the file with Sheet1, adds spare sheets by path, reopens the document and leaves the
' writer inside the first sheet's open SheetData element. AppendRecordSet, AppendDataFromGridView
' and AppendDataFromDataTable then write rows, and EndReportProcessing closes the open elements
' and the document, so calls must run in that order. The first append of a report writes a title
' row, the ReportHeaders rows and spacer rows, and each sheet gets one row of column names. When a
' sheet's data rows reach RowsPerPage, the document is closed, another sheet is added, the
' document is reopened and writing moves to the next worksheet part, while evaluation mode stops
' all appends after ten data rows in total.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports System.IO

Public Class CustomExcelExport
    ''' <summary>
    ''' Passed as the module argument of every WriteToLog call in this class, so logged errors can
    ''' be traced back here.
    ''' </summary>
    Public Const MODULE_NAME As String = "ExportToExcel"

    Private _IsRecordSetAdded As Boolean

    Private _ItemWriter As StreamWriter
    ''' <summary>
    ''' True once the column-name row has been written for the current sheet. The sheet-switch code
    ''' resets it so that each new sheet starts with its own column-name row, while later append
    ''' calls on the same sheet skip that row.
    ''' </summary>
    Private _IsReportInitialized As Boolean
    ''' <summary>
    ''' Label/value pairs that the first append of a report writes as one "Name: Value" row each.
    ''' Entries added after that first append are never written, because IsHeaderWritten is already
    ''' True by then.
    ''' </summary>
    Private _ReportHeaders As New Dictionary(Of String, String)
    ''' <summary>
    ''' The same path is used to create the workbook, to add sheets by path and to reopen the
    ''' document, so it must stay unchanged for the whole report.
    ''' </summary>
    Private _InputFileName As String = String.Empty
    ''' <summary>
    ''' Set to True by the append methods when they write their first data cell, so it stays False
    ''' when every source had no rows or no columns.
    ''' </summary>
    Private _DataAvailable As Boolean = False

    ''' <summary>
    ''' This flag and IsProductInfoWritten are shared by all three append methods and are never
    ''' reset in this class, so the title and header block appears once per instance.
    ''' </summary>
    Private Property IsHeaderWritten As Boolean = False

    Private Property IsProductInfoWritten As Boolean = False

    ''' <summary>
    ''' Read by StartReportProcessing through GetRowsPerSheetInfo. Only the two exact strings
    ''' matched there change RowsPerPage; any other value, Nothing included, keeps the current
    ''' value.
    ''' </summary>
    Public Property XLSVersion As String

    ''' <summary>
    ''' Counts data rows only, so the title, header, spacer and column-name rows do not count toward
    ''' the limit that triggers a switch to the next sheet.
    ''' </summary>
    Private Property RowsPerPage As Long = 65500

    ''' <summary>
    ''' Must be set before StartReportProcessing, because that method uses it to choose how many
    ''' spare sheets to add, and each append checks it for every row it writes.
    ''' </summary>
    Public Property IsEval As Boolean = True

    ''' <summary>
    ''' Counts data rows across all append calls of this instance. When it reaches 10, EvalLimiter
    ''' is set and no append method writes another data row.
    ''' </summary>
    Private Property EvalCounter As Long = 0

    Private Property EvalLimiter As Boolean = False

    ''' <summary>
    ''' Dictionary.Add throws when the key is Nothing or is already present. Nothing here catches
    ''' that, so a duplicate header name raises the exception to the caller instead of being logged.
    ''' </summary>
    Public Function AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String) As Boolean
        ReportHeaders.Add(HeaderName, HeaderValue)
    End Function

#Region "Properties"

    Public Property DataAvailable As Boolean
        Get
            Return _DataAvailable
        End Get
        Set(value As Boolean)
            _DataAvailable = value
        End Set
    End Property

    Public Property InputFileName As String
        Get
            Return _InputFileName
        End Get
        Set(value As String)
            _InputFileName = value
        End Set
    End Property

    Public Property IsRecordSetAdded As Boolean
        Get
            Return _IsRecordSetAdded
        End Get
        Set(value As Boolean)
            _IsRecordSetAdded = value
        End Set
    End Property

    Public Property IsReportInitialized As Boolean
        Get
            Return _IsReportInitialized
        End Get
        Set(value As Boolean)
            _IsReportInitialized = value
        End Set
    End Property

    Public Property ItemWriter As StreamWriter
        Get
            Return _ItemWriter
        End Get
        Set(value As StreamWriter)
            _ItemWriter = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the dictionary through this setter affects the append methods as well, since they
    ''' read the same backing field.
    ''' </summary>
    Public Property ReportHeaders As Dictionary(Of String, String)
        Get
            Return _ReportHeaders
        End Get
        Set(value As Dictionary(Of String, String))
            _ReportHeaders = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Needs InputFileName, XLSVersion and IsEval set beforehand. It returns True on success; after
    ''' a logged exception it returns the default False, and in that case the writer may not exist
    ''' for the append methods.
    ''' </summary>
    Public Function StartReportProcessing() As Boolean
        Try
            ' The new file is saved and closed here so that each InsertWorksheet call below can
            ' open it by path on its own.
            CreateSpreadsheetWorkbook(Me.InputFileName)
            GetRowsPerSheetInfo(XLSVersion)

            ' The spare sheet count gives the total: without evaluation mode the workbook holds
            ' Sheet1 and Sheet2 (two parts), and with it Sheet1 to Sheet3 (three parts).
            If Me.IsEval = False Then
                For i = 1 To 1
                    InsertWorksheet(Me.InputFileName)
                Next
            Else
                For i = 1 To 2
                    InsertWorksheet(Me.InputFileName)
                Next
            End If

            'Start the Report Creation part

            Me.myDoc = SpreadsheetDocument.Open(InputFileName, True)
            ' myDoc stays open from here until EndReportProcessing, or until a sheet switch closes
            ' and reopens it.
            Me.reportWorkbookPart = Me.myDoc.WorkbookPart

            ' A snapshot list of the worksheet parts that StartIndex indexes into. It is rebuilt
            ' whenever a sheet switch adds a part.
            Me.Items = (From it In Me.reportWorkbookPart.WorksheetParts Select it).ToList


            If Me.Items.Count > 0 Then
                ' StartIndex is 0 on a fresh instance, so writing begins with the first part in
                ' the list.
                Me.worksheetPartItem = Me.Items(StartIndex)
            End If

            ' OpenXmlWriter.Create writes the part's XML from scratch. The Worksheet and SheetData
            ' start elements written next stay open across append calls, until a sheet switch or
            ' EndReportProcessing closes them.
            Me.ExcelReportwriter = OpenXmlWriter.Create(Me.worksheetPartItem)
            Me.ExcelReportwriter.WriteStartElement(New Worksheet())
            Me.ExcelReportwriter.WriteStartElement(New SheetData())
            Return True

        Catch ex As Exception
            ' Inside a Catch, Err holds the number and description of the caught exception, and
            ' those values are what gets logged.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StartReportProcessing")
        End Try
    End Function

    ''' <summary>
    ''' The single writer that all append methods share. It is replaced whenever writing moves on to
    ''' another sheet.
    ''' </summary>
    Private Property ExcelReportwriter As OpenXmlWriter
    Private Property Items As List(Of WorksheetPart)
    ''' <summary>
    ''' The worksheet part that ExcelReportwriter is currently writing. It is always
    ''' Items(StartIndex) after a switch.
    ''' </summary>
    Private Property worksheetPartItem As WorksheetPart
    Private Property myDoc As SpreadsheetDocument
    Private Property reportWorkbookPart As WorkbookPart
    ''' <summary>
    ''' This is the position in Items of the sheet being filled. It increases by one at each sheet
    ''' switch and is never decreased.
    ''' </summary>
    Private Property StartIndex As Long
    ''' <summary>
    ''' Holds the data rows written to the current sheet so far. It is compared with RowsPerPage
    ''' after each row and reset to 0 when writing moves to a new sheet.
    ''' </summary>
    Private Property AddedRowIndex As Long
    Private Property RemoveItems As List(Of WorksheetPart)


    ''' <summary>
    ''' Expects a late-bound recordset object exposing Fields, EOF, MoveNext and a field-name
    ''' indexer. It reads from the current position onward and leaves the cursor at EOF, or on the
    ''' last exported row when the evaluation limit stops it, and it needs StartReportProcessing to
    ''' have run first.
    ''' </summary>
    Public Function AppendRecordSet(objRecordset As Object) As Boolean
        Dim productInfoSpacerRow As Row
        Dim currRow As Row
        Dim currCell As Cell
        Dim currCellValue As CellValue
        Dim headerSpacerRow As Row
        Dim Sqlstr As System.Text.StringBuilder
        Dim HeaderName As String
        Dim HeaderText As String
        Dim Str As New System.Text.StringBuilder
        Dim sheetRow As Row


        Try
            ' This block writes a single-cell title row holding a fixed caption plus DateTime.Now,
            ' formatted by the current culture, followed by an empty spacer row. Whichever append
            ' method runs first writes it.
            If Me.IsProductInfoWritten = False Then
                IsProductInfoWritten = True
                currRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(currRow)

                currCell = New Cell()
                currCell.DataType = CellValues.String
                currCellValue = New CellValue()
                currCellValue.Text = "Admin Report Kit for Windows Enterprise v9.0 , " & DateTime.Now
                ' WriteElement serializes the whole cell subtree in one call, so the CellValue has
                ' to be attached to the cell before the write.
                CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                Me.ExcelReportwriter.WriteElement(currCell)
                '// We are now finished with the row, so write the end element.
                Me.ExcelReportwriter.WriteEndElement()

                ' Add a blank row for spacing.
                productInfoSpacerRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(productInfoSpacerRow)
                Me.ExcelReportwriter.WriteEndElement()
            End If

            If Me.IsHeaderWritten = False Then
                Me.IsHeaderWritten = True
                ' One row per header. For example, the key "Server" with the value "DC1" gives a
                ' single cell with the text "Server: DC1". TryGetValue always succeeds here,
                ' because the loop walks the dictionary's own keys.
                For Each HeaderName In Me._ReportHeaders.Keys
                    sheetRow = New Row()
                    Me.ExcelReportwriter.WriteStartElement(sheetRow)
                    HeaderText = String.Empty
                    _ReportHeaders.TryGetValue(HeaderName, HeaderText)

                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    currCellValue.Text = HeaderName & ": " & HeaderText
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                    Me.ExcelReportwriter.WriteElement(currCell)
                    '// We are now finished with the row, so write the end element.
                    Me.ExcelReportwriter.WriteEndElement()
                Next

                ' Add a blank row for spacing.
                headerSpacerRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(headerSpacerRow)
                Me.ExcelReportwriter.WriteEndElement()
            End If

            ' Column names come from the recordset's fields. A later AppendRecordSet call on the
            ' same sheet skips this block, so its rows land under the first call's column names.
            If Me.IsReportInitialized = False Then
                Me.IsReportInitialized = True
                Sqlstr = New System.Text.StringBuilder
                ' // We will write the column headers for each gridview passed.
                sheetRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(sheetRow)
                For Each objField As ADOR.Field In objRecordset.Fields
                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    currCellValue.Text = objField.Name.ToString()
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                    Me.ExcelReportwriter.WriteElement(currCell)
                Next

                ' We are now finished with the row, so write the end element.
                Me.ExcelReportwriter.WriteEndElement()
            End If

            ' Each pass writes one row with one cell per field. The loop also ends as soon as the
            ' evaluation limit has been hit, either earlier in this call or in an earlier call.
            While Not (objRecordset.EOF) AndAlso (EvalLimiter = False)
                currRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(currRow)
                For Each objField As ADOR.Field In objRecordset.Fields
                    If Me.DataAvailable = False Then
                        Me.DataAvailable = True
                    End If

                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    If IsDBNull(objRecordset(objField.Name).Value.ToString) Then
                        Str.Length = 0
                        Str.Append("")
                    Else
                        ' Str is always empty at this point because it is cleared after every
                        ' cell, so the cell gets only this field's text. Every value is written as
                        ' a string cell, numbers and dates included, using their ToString text.
                        Str.Append(objRecordset(objField.Name).Value.ToString())
                    End If

                    currCellValue.Text = Str.ToString()
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))
                    Me.ExcelReportwriter.WriteElement(currCell)
                    Str.Length = 0

                Next ' objField

                ' Sheet switch example: with RowsPerPage 65535, finishing the 65535th data row on
                ' a sheet moves StartIndex from 0 to 1 and resets the count, and the next data row
                ' goes to the second part.
                Me.AddedRowIndex = Me.AddedRowIndex + 1
                If Me.AddedRowIndex >= Me.RowsPerPage Then
                    'We need to create a new sheet and we will - but the index is important.
                    Dim relId As String = Me.reportWorkbookPart.GetIdOfPart(worksheetPartItem)

                    Me.StartIndex = Me.StartIndex + 1
                    Me.AddedRowIndex = 0
                    ' With two initial parts, StartIndex 1 passes the check.
                    ' InsertNewSheetAndUpdateSheetsIndex then adds a part, which keeps Items one
                    ' part ahead of StartIndex for the next switch. If the check fails, the else
                    ' branch logs and leaves the method.
                    If Me.StartIndex > 0 AndAlso Me.Items.Count > Me.StartIndex Then
                        Me.AddedRowIndex = 0
                        ' The reset makes the block below write a column-name row at the top of
                        ' the new sheet.
                        Me.IsReportInitialized = False

                        Me.ExcelReportwriter.WriteEndElement() ' end sheetdata
                        Me.ExcelReportwriter.WriteEndElement() ' end worksheet
                        Me.ExcelReportwriter.Close()
                        ' The helper closes the document, adds a sheet by path, reopens the
                        ' document, rebuilds Items and creates a writer on Items(StartIndex), so
                        ' StartIndex must already be incremented when it is called.
                        Me.InsertNewSheetAndUpdateSheetsIndex()
                        Me.worksheetPartItem = Me.Items(StartIndex)
                        ' The writer created by the helper is closed here, and a new writer on the
                        ' same part restarts that part's content from Worksheet and SheetData.
                        Me.ExcelReportwriter.Close()

                        Me.ExcelReportwriter = OpenXmlWriter.Create(Me.worksheetPartItem)
                        Me.ExcelReportwriter.WriteStartElement(New Worksheet())
                        Me.ExcelReportwriter.WriteStartElement(New SheetData())
                        If Me.IsReportInitialized = False Then
                            Me.IsReportInitialized = True
                            ' // We will write the column headers for each gridview passed.
                            sheetRow = New Row()
                            Me.ExcelReportwriter.WriteStartElement(sheetRow)
                            For Each objField As ADOR.Field In objRecordset.Fields
                                currCell = New Cell()
                                currCell.DataType = CellValues.String
                                currCellValue = New CellValue()
                                currCellValue.Text = objField.Name.ToString()
                                CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                                Me.ExcelReportwriter.WriteElement(currCell)
                            Next

                            ' We are now finished with the row, so write the end element.
                            Me.ExcelReportwriter.WriteEndElement()
                        End If

                        ' Create a new row
                        Me.ExcelReportwriter.WriteStartElement(New Row())
                    Else
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Exiting since there are no more sheets to fill data")
                        Exit Function
                    End If
                End If
                ' This closes the current data row. After a sheet switch it closes the empty row
                ' opened just above, so the new sheet gets a blank row below its column names.
                Me.ExcelReportwriter.WriteEndElement()

                ' The counter increases only after a complete row has been written. At 10 the loop
                ' exits before MoveNext, so the recordset stays on the tenth exported row and
                ' later appends write nothing more.
                If Me.IsEval = True Then
                    Me.EvalCounter = Me.EvalCounter + 1
                    If Me.EvalCounter >= 10 Then
                        Me.EvalLimiter = True
                        Exit While
                    End If
                End If
                objRecordset.MoveNext()
                Str.Length = 0

            End While ' While Not (objRecordset.EOF)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateSpreadsheetWorkbook")
        End Try
    End Function

    ''' <summary>
    ''' Closes the SheetData and Worksheet elements that are still open on the current sheet, then
    ''' the writer, then the document. Spare parts that never received data remain as empty sheets
    ''' in the saved workbook.
    ''' </summary>
    Public Function EndReportProcessing() As Boolean
        Try
            Me.ExcelReportwriter.WriteEndElement() ' end sheetdata
            Me.ExcelReportwriter.WriteEndElement() ' end worksheet
            Me.ExcelReportwriter.Close()
            ' Closing the document saves it, because it was opened for editing.
            Me.myDoc.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EndReportProcessing")
        End Try
    End Function

    ''' <summary>
    ''' Builds the smallest workbook the later steps need: a workbook part, one worksheet part with
    ''' empty SheetData, and a Sheets list holding Sheet1. Errors are logged and not rethrown.
    ''' </summary>
    Public Sub CreateSpreadsheetWorkbook(ByVal filepath As [String])
        Try

            '// Create a spreadsheet document by supplying the filepath.
            '// By default, AutoSave = true, Editable = true, and Type = xlsx.
            Dim spreadsheetDoc As SpreadsheetDocument = SpreadsheetDocument.Create(filepath, SpreadsheetDocumentType.Workbook)

            '// Add a WorkbookPart to the document.
            Dim wbPart As WorkbookPart = spreadsheetDoc.AddWorkbookPart()
            wbPart.Workbook = New Workbook()

            '// Add a WorksheetPart to the WorkbookPart.
            Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
            wsPart.Worksheet = New Worksheet(New SheetData())

            '// Add Sheets to the Workbook.
            Dim sheetsList As Sheets = spreadsheetDoc.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())

            '// Append a new worksheet and associate it with the workbook.
            Dim newSheet As New Sheet()
            ' The relationship id is what links the Sheet entry in the workbook to its worksheet
            ' part.
            newSheet.Id = spreadsheetDoc.WorkbookPart.GetIdOfPart(wsPart)
            ' SheetId 1 is the starting point for the max-plus-one numbering used by
            ' InsertWorksheet and InsertNewWorksheets.
            newSheet.SheetId = 1
            newSheet.Name = "Sheet" & newSheet.SheetId.ToString()
            sheetsList.Append(newSheet)

            wbPart.Workbook.Save()
            spreadsheetDoc.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateSpreadsheetWorkbook")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file by path in its own document, so nothing else may hold the file open at the
    ''' same time. StartReportProcessing calls it only before it opens myDoc, and the Sheets element
    ''' that CreateSpreadsheetWorkbook created has to exist.
    ''' </summary>
    Public Sub InsertWorksheet(ByVal docName As String)
        Try
            ' Open the document for editing.
            Using document = SpreadsheetDocument.Open(docName, True)

                ' Add a new worksheet part to the workbook.
                Dim newWorksheetPart As WorksheetPart = document.WorkbookPart.AddNewPart(Of WorksheetPart)()
                newWorksheetPart.Worksheet = New Worksheet(New SheetData())

                ' Save the new worksheet.
                newWorksheetPart.Worksheet.Save()

                ' Get the sheets collection.
                Dim sheetsList As Sheets = document.WorkbookPart.Workbook.GetFirstChild(Of Sheets)()

                ' Get a unique ID for the new worksheet.
                Dim relationshipId As String = document.WorkbookPart.GetIdOfPart(newWorksheetPart)

                ' Get a unique, new sheet name.
                Dim sheetId As UInteger = 1
                If sheetsList.Elements(Of Sheet)().Count > 0 Then
                    ' The new id is one more than the largest existing id. For example, ids 1 and
                    ' 2 give 3 and the name "Sheet3", and an empty list keeps the id at 1.
                    sheetId = sheetsList.Elements(Of Sheet)().Select(Function(s) s.SheetId.Value).Max() + 1
                End If
                Dim sheetName As String = "Sheet" & sheetId

                'Append the new worksheet.
                Dim newSheet As New Sheet()
                newSheet.Id = relationshipId
                newSheet.SheetId = sheetId
                newSheet.Name = sheetName
                ' Appending at the end keeps the order of sheet tabs the same as the order of
                ' insertion.
                sheetsList.Append(newSheet)

                ' The Using block then disposes the document, which saves and closes the file for
                ' the next caller.
                document.WorkbookPart.Workbook.Save()
            End Using

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InsertWorksheet")
        End Try
    End Sub

    ''' <summary>
    ''' Splits one line on commas that fall outside double quotes. For example, a,"b,c",d gives a |
    ''' b,c | d.
    ''' </summary>
    Private Shared Function SplitCsvLine(ByVal line As String) As List(Of String)
        Dim fields As New List(Of String)
        Dim field As New System.Text.StringBuilder
        Dim inQuotes As Boolean = False
        For Each ch As Char In line
            ' Each quote character only flips the quoted state and is dropped. So "a""b" gives ab,
            ' because the two quotes in the middle flip the state out and back in again.
            If ch = """"c Then
                inQuotes = Not inQuotes
            ElseIf ch = ","c AndAlso Not inQuotes Then
                fields.Add(field.ToString())
                field.Length = 0
            Else
                field.Append(ch)
            End If
        Next
        ' The last field is always added, so an empty line gives one empty field and "a," gives
        ' "a" and an empty string.
        fields.Add(field.ToString())
        Return fields
    End Function

    ' Method for maxrows
    Public Sub ExportContentsToExcelUsingCSV()
        ' Opens InputFileName as a spreadsheet and also reads InputFileName line by line through a
        ' StreamReader. Each line becomes one row of string cells, written into the document's
        ' existing worksheet parts in list order, with up to 1000000 rows per part.
        Dim currentCount As Long = 0
        Dim selector As Long = 0
        Dim wsPart As WorksheetPart
        Dim startCount As Long = 0
        Dim wbPart As WorkbookPart
        Dim currRow As Row
        Dim currCell As Cell
        Dim newCellValue As CellValue
        Dim splitteditems As IEnumerable(Of String)
        Dim sheetParts As List(Of WorksheetPart)

        Try
            ' Open the document for editing.
            Using document = SpreadsheetDocument.Open(Me.InputFileName, True)
                wbPart = document.WorkbookPart
                sheetParts = New List(Of WorksheetPart)
                sheetParts = (From it In wbPart.WorksheetParts Select it).ToList


                If sheetParts.Count > 0 Then
                    ' startCount starts at 0, so writing begins with the first worksheet part in
                    ' the list.
                    wsPart = sheetParts(startCount)
                End If
                ' Creating the writer replaces the part's existing content. Its Worksheet and
                ' SheetData elements stay open until the part is full or the input ends.
                Dim Writer As OpenXmlWriter = OpenXmlWriter.Create(wsPart)
                Writer.WriteStartElement(New Worksheet())
                Writer.WriteStartElement(New SheetData())

                ' Object to read the data from the 
                ' input file
                Using sr As New StreamReader(Me.InputFileName)
                    ' To read from the input file
                    ' by iterating through its entire
                    ' contents
                    While Not sr.EndOfStream
                        currRow = New Row()
                        Writer.WriteStartElement(currRow)
                        ' To split the each line
                        ' of input file and load
                        ' into an array
                        splitteditems = SplitCsvLine(sr.ReadLine())
                        Dim cellText As String
                        For Each cellText In splitteditems
                            currCell = New Cell()
                            currCell.DataType = CellValues.String
                            newCellValue = New CellValue()
                            newCellValue.Text = cellText
                            currCell.Append(newCellValue)
                            Writer.WriteElement(currCell)
                        Next
                        currentCount = currentCount + 1
                        ' The 1000000th line fills the current part and resets the count. Unlike
                        ' the report path, no sheet is inserted here; only parts that already
                        ' exist in sheetParts are used.
                        If currentCount >= 1000000 Then
                            Dim relId As String = wbPart.GetIdOfPart(wsPart)
                            startCount = startCount + 1
                            currentCount = 0
                            If (startCount > 0 AndAlso sheetParts.Count > startCount) Then
                                currentCount = 0
                                wsPart = sheetParts.Item(startCount)
                                Writer.WriteEndElement()
                                Writer.WriteEndElement()
                                Writer.Close()

                                Writer = OpenXmlWriter.Create(wsPart)
                                Writer.WriteStartElement(New Worksheet())
                                Writer.WriteStartElement(New SheetData())
                                ' This row start matches the WriteEndElement that follows the
                                ' block, so the new part begins with an empty row.
                                Writer.WriteStartElement(New Row())
                            Else
                                ' When no part is left, the open row, SheetData and Worksheet are
                                ' closed before leaving, and the Using blocks then dispose the
                                ' reader and the document.
                                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Exiting since there are no more sheets to fill data")
                                Writer.WriteEndElement() ' end row
                                Writer.WriteEndElement() ' end sheetdata
                                Writer.WriteEndElement() ' end worksheet
                                Writer.Close()
                                Exit Sub
                            End If
                        End If
                        Writer.WriteEndElement()
                    End While
                End Using

                ' Closes the last part's open elements once the whole input has been read.
                Writer.WriteEndElement() ' end sheetdata
                Writer.WriteEndElement() ' end worksheet
                Writer.Close()
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateSpreadsheetWorkbook")
        End Try
    End Sub


    ''' <summary>
    ''' Only the two exact version strings change RowsPerPage; any other value leaves the current
    ''' setting, which is 65500 on a fresh instance. The ByRef parameter is only read, never
    ''' assigned.
    ''' </summary>
    Public Sub GetRowsPerSheetInfo(ByRef XLSVersion As String)
        Try
            Select Case XLSVersion
                Case "Pre-Excel 2007"
                    RowsPerPage = 65535
                Case "Excel 2007 and above"
                    RowsPerPage = 1048576
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRowsPerSheetInfo")
        End Try
    End Sub

    ''' <summary>
    ''' The following Sub takes datagridview as argument, every thing else is similar to the above.
    ''' </summary>
    Public Function AppendDataFromGridView(ByVal grd As System.Windows.Forms.DataGridView) As Boolean
        ' Follows the same flow as AppendRecordSet, but column names come from each column's
        ' HeaderText and values come from grid cells by column index. Every column in grd.Columns
        ' is exported, whether visible or not.
        Dim productInfoSpacerRow As Row
        Dim currRow As Row
        Dim currCell As Cell
        Dim currCellValue As CellValue
        Dim headerSpacerRow As Row
        Dim Sqlstr As System.Text.StringBuilder
        Dim HeaderName As String
        Dim HeaderText As String
        Dim Str As New System.Text.StringBuilder
        Dim sheetRow As Row
        Dim cellVal As Integer


        Try

            If Me.IsProductInfoWritten = False Then
                IsProductInfoWritten = True
                currRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(currRow)

                currCell = New Cell()
                currCell.DataType = CellValues.String
                currCellValue = New CellValue()
                currCellValue.Text = "Admin Report Kit for Windows Enterprise v9.0 , " & DateTime.Now
                CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                Me.ExcelReportwriter.WriteElement(currCell)
                '// We are now finished with the row, so write the end element.
                Me.ExcelReportwriter.WriteEndElement()

                ' Add a blank row for spacing.
                productInfoSpacerRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(productInfoSpacerRow)
                Me.ExcelReportwriter.WriteEndElement()
            End If

            If Me.IsHeaderWritten = False Then
                Me.IsHeaderWritten = True
                For Each HeaderName In Me._ReportHeaders.Keys
                    sheetRow = New Row()
                    Me.ExcelReportwriter.WriteStartElement(sheetRow)
                    HeaderText = String.Empty
                    _ReportHeaders.TryGetValue(HeaderName, HeaderText)

                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    currCellValue.Text = HeaderName & ": " & HeaderText
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                    Me.ExcelReportwriter.WriteElement(currCell)
                    '// We are now finished with the row, so write the end element.
                    Me.ExcelReportwriter.WriteEndElement()
                Next

                ' Add a blank row for spacing.
                headerSpacerRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(headerSpacerRow)
                Me.ExcelReportwriter.WriteEndElement()
            End If

            If Me.IsReportInitialized = False Then
                Me.IsReportInitialized = True
                Sqlstr = New System.Text.StringBuilder
                ' // We will write the column headers for each gridview passed.
                sheetRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(sheetRow)
                For Each gridColumn As System.Windows.Forms.DataGridViewColumn In grd.Columns
                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    currCellValue.Text = gridColumn.HeaderText.ToString()
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                    Me.ExcelReportwriter.WriteElement(currCell)
                Next

                ' We are now finished with the row, so write the end element.
                Me.ExcelReportwriter.WriteEndElement()
            End If

            For Each gridRow As System.Windows.Forms.DataGridViewRow In grd.Rows
                ' Once the evaluation limit is reached, either in this call or in an earlier one,
                ' every remaining grid row is passed over without being written.
                If EvalLimiter = False Then
                    currRow = New Row()
                    Me.ExcelReportwriter.WriteStartElement(currRow)
                    For cellVal = 0 To grd.Columns.Count - 1
                        If Me.DataAvailable = False Then
                            Me.DataAvailable = True
                        End If

                        currCell = New Cell()
                        currCell.DataType = CellValues.String
                        currCellValue = New CellValue()
                        ' Nothing and DBNull both become empty cells, which also covers rows whose
                        ' cells hold no value yet.
                        If gridRow.Cells(cellVal).Value Is Nothing OrElse IsDBNull(gridRow.Cells(cellVal).Value) Then
                            Str.Length = 0
                            Str.Append("")
                        Else
                            Str.Append(gridRow.Cells(cellVal).Value.ToString())
                        End If

                        currCellValue.Text = Str.ToString()
                        CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))
                        Me.ExcelReportwriter.WriteElement(currCell)
                        Str.Length = 0
                    Next ' gridcolumn
                    Me.AddedRowIndex = Me.AddedRowIndex + 1
                    ' The sheet switch works exactly as in AppendRecordSet: a new sheet part is
                    ' added, the writer moves to Items(StartIndex), and the column-name row is
                    ' repeated there.
                    If Me.AddedRowIndex >= Me.RowsPerPage Then
                        'We need to create a new sheet and we will - but the index is important.
                        Me.StartIndex = Me.StartIndex + 1
                        Me.AddedRowIndex = 0
                        If Me.StartIndex > 0 AndAlso Me.Items.Count > Me.StartIndex Then
                            Me.AddedRowIndex = 0
                            Me.IsReportInitialized = False

                            Me.ExcelReportwriter.WriteEndElement() ' end sheetdata
                            Me.ExcelReportwriter.WriteEndElement() ' end worksheet
                            Me.ExcelReportwriter.Close()
                            Me.InsertNewSheetAndUpdateSheetsIndex()
                            Me.worksheetPartItem = Me.Items(StartIndex)
                            Me.ExcelReportwriter.Close()

                            Me.ExcelReportwriter = OpenXmlWriter.Create(Me.worksheetPartItem)
                            Me.ExcelReportwriter.WriteStartElement(New Worksheet())
                            Me.ExcelReportwriter.WriteStartElement(New SheetData())
                            If Me.IsReportInitialized = False Then
                                Me.IsReportInitialized = True
                                ' // We will write the column headers for each gridview passed.
                                sheetRow = New Row()
                                Me.ExcelReportwriter.WriteStartElement(sheetRow)
                                For Each gridColumn As System.Windows.Forms.DataGridViewColumn In grd.Columns
                                    currCell = New Cell()
                                    currCell.DataType = CellValues.String
                                    currCellValue = New CellValue()
                                    currCellValue.Text = gridColumn.HeaderText.ToString()
                                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                                    Me.ExcelReportwriter.WriteElement(currCell)
                                Next

                                ' We are now finished with the row, so write the end element.
                                Me.ExcelReportwriter.WriteEndElement()
                            End If

                            ' Create a new row
                            Me.ExcelReportwriter.WriteStartElement(New Row())
                        Else
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Exiting since there are no more sheets to fill data")
                            Exit Function
                        End If
                    End If
                    Me.ExcelReportwriter.WriteEndElement()

                    ' The shared counter increases after each written row. At 10 the loop ends,
                    ' and later appends of any kind write no data rows.
                    If Me.IsEval = True Then
                        Me.EvalCounter = Me.EvalCounter + 1
                        If Me.EvalCounter >= 10 Then
                            Me.EvalLimiter = True
                            Exit For
                        End If
                    End If
                    Str.Length = 0
                End If ' Stop Limiter
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AppendDataFromGridView")
        End Try
    End Function

    ''' <summary>
    ''' The following Function takes a datatable as argument, every thing else is similar to the above.
    ''' </summary>
    Public Function AppendDataFromDataTable(ByVal grd As System.Data.DataTable) As Boolean
        ' Follows the same flow as AppendRecordSet, but column names come from each DataColumn's
        ' ColumnName and values come from each DataRow by column index.
        Dim productInfoSpacerRow As Row
        Dim currRow As Row
        Dim currCell As Cell
        Dim currCellValue As CellValue
        Dim headerSpacerRow As Row
        Dim Sqlstr As System.Text.StringBuilder
        Dim HeaderName As String
        Dim HeaderText As String
        Dim Str As New System.Text.StringBuilder
        Dim sheetRow As Row
        Dim cellVal As Integer


        Try

            If Me.IsProductInfoWritten = False Then
                IsProductInfoWritten = True
                currRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(currRow)

                currCell = New Cell()
                currCell.DataType = CellValues.String
                currCellValue = New CellValue()
                currCellValue.Text = "Admin Report Kit for Windows Enterprise v9.0 , " & DateTime.Now
                CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                Me.ExcelReportwriter.WriteElement(currCell)
                '// We are now finished with the row, so write the end element.
                Me.ExcelReportwriter.WriteEndElement()

                ' Add a blank row for spacing.
                productInfoSpacerRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(productInfoSpacerRow)
                Me.ExcelReportwriter.WriteEndElement()
            End If

            If Me.IsHeaderWritten = False Then
                Me.IsHeaderWritten = True
                For Each HeaderName In Me._ReportHeaders.Keys
                    sheetRow = New Row()
                    Me.ExcelReportwriter.WriteStartElement(sheetRow)
                    HeaderText = String.Empty
                    _ReportHeaders.TryGetValue(HeaderName, HeaderText)

                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    currCellValue.Text = HeaderName & ": " & HeaderText
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                    Me.ExcelReportwriter.WriteElement(currCell)
                    '// We are now finished with the row, so write the end element.
                    Me.ExcelReportwriter.WriteEndElement()
                Next

                ' Add a blank row for spacing.
                headerSpacerRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(headerSpacerRow)
                Me.ExcelReportwriter.WriteEndElement()
            End If

            If Me.IsReportInitialized = False Then
                Me.IsReportInitialized = True
                Sqlstr = New System.Text.StringBuilder
                ' // We will write the column headers for each gridview passed.
                sheetRow = New Row()
                Me.ExcelReportwriter.WriteStartElement(sheetRow)
                ' ColumnName is the column's identifier in the table, not its caption.
                For Each gridColumn As System.Data.DataColumn In grd.Columns
                    currCell = New Cell()
                    currCell.DataType = CellValues.String
                    currCellValue = New CellValue()
                    currCellValue.Text = gridColumn.ColumnName.ToString()
                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                    Me.ExcelReportwriter.WriteElement(currCell)
                Next

                ' We are now finished with the row, so write the end element.
                Me.ExcelReportwriter.WriteEndElement()
            End If

            For Each gridRow As System.Data.DataRow In grd.Rows
                If EvalLimiter = False Then
                    currRow = New Row()
                    Me.ExcelReportwriter.WriteStartElement(currRow)
                    For cellVal = 0 To grd.Columns.Count - 1
                        If Me.DataAvailable = False Then
                            Me.DataAvailable = True
                        End If

                        currCell = New Cell()
                        currCell.DataType = CellValues.String
                        currCellValue = New CellValue()
                        If IsDBNull(gridRow(cellVal).ToString()) Then
                            Str.Length = 0
                            Str.Append("")
                        Else
                            ' DBNull.ToString returns an empty string, so null fields end up as
                            ' empty cells through this branch.
                            Str.Append(gridRow(cellVal).ToString())
                        End If

                        currCellValue.Text = Str.ToString()
                        CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))
                        Me.ExcelReportwriter.WriteElement(currCell)
                        Str.Length = 0
                    Next ' gridcolumn
                    Me.AddedRowIndex = Me.AddedRowIndex + 1
                    ' The sheet switch works exactly as in AppendRecordSet: a new sheet part is
                    ' added, the writer moves to Items(StartIndex), and the column-name row is
                    ' repeated there.
                    If Me.AddedRowIndex >= Me.RowsPerPage Then
                        'We need to create a new sheet and we will - but the index is important.
                        Dim relId As String = Me.reportWorkbookPart.GetIdOfPart(worksheetPartItem)
                        Me.StartIndex = Me.StartIndex + 1
                        Me.AddedRowIndex = 0
                        If Me.StartIndex > 0 AndAlso Me.Items.Count > Me.StartIndex Then
                            Me.AddedRowIndex = 0
                            Me.IsReportInitialized = False

                            Me.ExcelReportwriter.WriteEndElement() ' end sheetdata
                            Me.ExcelReportwriter.WriteEndElement() ' end worksheet
                            Me.ExcelReportwriter.Close()
                            Me.InsertNewSheetAndUpdateSheetsIndex()
                            Me.worksheetPartItem = Me.Items(StartIndex)
                            Me.ExcelReportwriter.Close()

                            Me.ExcelReportwriter = OpenXmlWriter.Create(Me.worksheetPartItem)
                            Me.ExcelReportwriter.WriteStartElement(New Worksheet())
                            Me.ExcelReportwriter.WriteStartElement(New SheetData())
                            If Me.IsReportInitialized = False Then
                                Me.IsReportInitialized = True
                                ' // We will write the column headers for each gridview passed.
                                sheetRow = New Row()
                                Me.ExcelReportwriter.WriteStartElement(sheetRow)
                                For Each gridColumn As System.Data.DataColumn In grd.Columns
                                    currCell = New Cell()
                                    currCell.DataType = CellValues.String
                                    currCellValue = New CellValue()
                                    currCellValue.Text = gridColumn.ColumnName.ToString()
                                    CType(currCell, OpenXmlCompositeElement).Append(CType(currCellValue, OpenXmlElement))

                                    Me.ExcelReportwriter.WriteElement(currCell)
                                Next

                                ' We are now finished with the row, so write the end element.
                                Me.ExcelReportwriter.WriteEndElement()
                            End If

                            ' Create a new row
                            Me.ExcelReportwriter.WriteStartElement(New Row())
                        Else
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Exiting since there are no more sheets to fill data")
                            Exit Function
                        End If
                    End If
                    Me.ExcelReportwriter.WriteEndElement()

                    ' The shared counter increases after each written row. At 10 the loop ends,
                    ' and later appends of any kind write no data rows.
                    If Me.IsEval = True Then
                        Me.EvalCounter = Me.EvalCounter + 1
                        If Me.EvalCounter >= 10 Then
                            Me.EvalLimiter = True
                            Exit For
                        End If
                    End If
                    Str.Length = 0
                End If ' Stop Limiter
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AppendDataFromDataTable")
        End Try
    End Function


    ''' <summary>
    ''' Works on the open myDoc, so it needs to run between StartReportProcessing and
    ''' EndReportProcessing. A name that matches no sheet leaves the workbook unchanged.
    ''' </summary>
    Private Sub DeleteSheetByName(ByVal docName As [String], ByVal WsName As [String])
        Dim SheetId As String = ""
        Dim newSheet As DocumentFormat.OpenXml.Spreadsheet.Sheet
        Dim wbPart As WorkbookPart = Me.myDoc.WorkbookPart

        newSheet = (From s In wbPart.Workbook.Descendants(Of Sheet)()
                    Where s.Name = WsName).FirstOrDefault()

        Dim calcChainPart As DocumentFormat.OpenXml.Packaging.CalculationChainPart
        Dim namesList As DefinedNames
        Dim sheetPart As WorksheetPart
        Dim qCalculationChain As IEnumerable(Of CalculationCell)

        If newSheet IsNot Nothing Then
            ' The id is captured before the sheet is removed, because the calculation-chain filter
            ' below still needs it.
            SheetId = CStr(newSheet.SheetId)
            ' Delete the sheet.
            sheetPart = wbPart.GetPartById(newSheet.Id)

            newSheet.Remove()
            ' The Sheet entry and its part are removed together, so that no entry is left pointing
            ' at a deleted relationship id.
            wbPart.DeletePart(sheetPart)

            ' Look for the sheet definition in the DefinedNames
            ' collection.
            namesList = wbPart.Workbook.Descendants(Of DefinedNames)().FirstOrDefault()

            If namesList IsNot Nothing Then
                For Each dName As DefinedName In namesList
                    ' A defined name that refers to the sheet contains its name followed by "!",
                    ' for example "Sheet2!$A$1" for the sheet Sheet2.
                    If dName.Text.Contains(WsName & "!") Then
                        dName.Remove()
                    End If
                Next
            End If

            ' Delete the calculation chain of formulas because the rowIDs are shifted, and the calculation chain is recreated by Excel automatically when opening the workbook.
            calcChainPart = wbPart.CalculationChainPart

            If calcChainPart IsNot Nothing Then
                qCalculationChain = From c In calcChainPart.CalculationChain.Descendants(Of CalculationCell)()
                                    Where CStr(c.SheetId) = SheetId
                                    Select c
                For Each calcCell As CalculationCell In qCalculationChain
                    calcCell.Remove()
                Next

                ' The chain part is deleted only once no calculation cells remain, so chains from
                ' other sheets are kept.
                If calcChainPart.CalculationChain.Count() = 0 Then

                    wbPart.DeletePart(calcChainPart)
                End If
            End If

            ' Saving writes the changed workbook XML back into the open document.
            wbPart.Workbook.Save()

        End If

    End Sub

    ''' <summary>
    ''' Does the same removal as DeleteSheetByName but leaves the calculation chain alone. It has no
    ''' match check, so a missing name ends in the Catch and is logged.
    ''' </summary>
    Private Sub DeleteAWorkSheet(ByVal docName As String, ByVal SheetName As String)
        Try
            Dim newSheet As Sheet

            Dim SheetId As String = ""
            Dim wbPart As WorkbookPart = Me.myDoc.WorkbookPart
            newSheet = (From s In wbPart.Workbook.Descendants(Of Sheet)()
                        Where s.Name = SheetName).FirstOrDefault()
            SheetId = CStr(newSheet.SheetId)
            Dim sheetPart As WorksheetPart = wbPart.GetPartById(newSheet.Id)

            newSheet.Remove()
            wbPart.DeletePart(sheetPart)

            Dim namesList As DefinedNames
            namesList = wbPart.Workbook.Descendants(Of DefinedNames)().FirstOrDefault()
            If namesList IsNot Nothing Then
                For Each dName As DefinedName In namesList
                    If dName.Text.Contains(SheetName & "!") Then
                        dName.Remove()
                    End If
                Next
            End If

            wbPart.Workbook.Save()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteAWorkSheet")
        End Try
    End Sub

    ''' <summary>
    ''' Each append method calls this after closing its writer and incrementing StartIndex. It
    ''' returns with a new writer already open on Items(StartIndex).
    ''' </summary>
    Private Sub InsertNewSheetAndUpdateSheetsIndex()
        '### Whenever we reach the Last Sheet in the Excel, insert a new sheet
        Try
            ' The document is closed first because InsertNewWorksheets opens the same file by
            ' path. Closing also saves what has been written so far.
            Me.myDoc.Close()
            Dim retVal As Integer

            For retVal = 1 To 1
                InsertNewWorksheets(InputFileName)
            Next

            'Start the Report Creation part
            Me.myDoc = SpreadsheetDocument.Open(InputFileName, True)
            Me.reportWorkbookPart = Me.myDoc.WorkbookPart

            ' The list is rebuilt so it includes the newly added part. The caller's check had
            ' already confirmed that StartIndex was within the old list.
            Me.Items = (From it In Me.reportWorkbookPart.WorksheetParts Select it).ToList

            If Me.Items.Count > 0 Then
                Me.worksheetPartItem = Me.Items(StartIndex)
            End If

            Me.ExcelReportwriter = OpenXmlWriter.Create(Me.worksheetPartItem)
            Me.ExcelReportwriter.WriteStartElement(New Worksheet())
            Me.ExcelReportwriter.WriteStartElement(New SheetData())

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InsertNewSheetAndUpdateSheetsIndex")
        End Try
    End Sub

    ''' <summary>
    ''' Does the same work as InsertWorksheet: it opens the file by path, adds an empty worksheet
    ''' part, numbers it one above the largest SheetId and saves. The file must not be held open
    ''' elsewhere while it runs.
    ''' </summary>
    Public Sub InsertNewWorksheets(ByVal docName As String)
        Try
            ' Open the document for editing.
            Using document = SpreadsheetDocument.Open(docName, True)

                ' Add a new worksheet part to the workbook.
                Dim newWorksheetPart As WorksheetPart = document.WorkbookPart.AddNewPart(Of WorksheetPart)()
                newWorksheetPart.Worksheet = New Worksheet(New SheetData())

                ' Save the new worksheet.
                newWorksheetPart.Worksheet.Save()

                ' Get the sheets collection.
                Dim sheetsList As Sheets = document.WorkbookPart.Workbook.GetFirstChild(Of Sheets)()

                ' Get a unique ID for the new worksheet.
                Dim relationshipId As String = document.WorkbookPart.GetIdOfPart(newWorksheetPart)

                ' Get a unique, new sheet name.
                Dim sheetId As UInteger = 1
                If sheetsList.Elements(Of Sheet)().Count > 0 Then
                    sheetId = sheetsList.Elements(Of Sheet)().Select(Function(s) s.SheetId.Value).Max() + 1
                End If
                Dim sheetName As String = "Sheet" & sheetId

                'Append the new worksheet.
                Dim newSheet As New Sheet()
                newSheet.Id = relationshipId
                newSheet.SheetId = sheetId
                newSheet.Name = sheetName
                sheetsList.Append(newSheet)

                document.WorkbookPart.Workbook.Save()
            End Using

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InsertWorksheet")
        End Try
    End Sub


End Class
