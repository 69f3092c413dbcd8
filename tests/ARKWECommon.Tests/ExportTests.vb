Imports DocumentFormat.OpenXml.Packaging

<Collection("ARKWECommon")>
Public Class ExportTests

    Private Shared Function Grid(ByVal rows As Integer) As DataGridView
        Dim grd As New DataGridView With {.AllowUserToAddRows = False}
        grd.Columns.Add("Name", "Account Name")
        grd.Columns.Add("Type", "Account Type")
        For i As Integer = 1 To rows
            grd.Rows.Add("account-" & i & ";", "User")
        Next
        Return grd
    End Function

    ''' <summary>
    ''' Exports a 15-row grid as the report screens do, evaluation mode as the licence check left
    ''' it, and returns the text of the file written.
    ''' </summary>
    Private Shared Function Export(ByVal data As DataFolder, ByVal format As String, ByVal fileName As String) As String
        mGlob.CheckEval(False)
        Dim process As New InteractiveExportProcess With {
            .objExportSettingsInfo = New ExportSettingsInfo With {
                .ReportName = "Users", .ApplicationDirectoryPath = data.Root, .ExportFormat = format,
                .IsEval = Not mGlob.GB_FullVersion, .Grd = Grid(15), .ReportGenerateDate = "12-14-2025",
                .DomainName = "ARKWE", .XLSVersion = "Excel 2007 and above"}}
        process.ExportFromGridView()
        If format = "SQL" Then Return Nothing
        Dim file As String = Path.Combine(data.Root, fileName)
        If format <> "XLS" Then Return IO.File.ReadAllText(file)
        Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(file, False)
            Dim text As New Text.StringBuilder()
            For Each sheet As WorksheetPart In doc.WorkbookPart.WorksheetParts
                Using reader As New StreamReader(sheet.GetStream())
                    text.Append(reader.ReadToEnd())
                End Using
            Next
            Return text.ToString()
        End Using
    End Function

    Private Shared Function Rows(ByVal text As String) As Integer
        Return System.Text.RegularExpressions.Regex.Matches(text, "account-\d+;").Count
    End Function

    <Fact>
    Public Sub CsvExport_StopsAtTheEvaluationCap()
        Using data As New DataFolder()
            Dim text As String = Export(data, "CSV", "Users.CSV")
            Assert.Contains("""Account Name"",""Account Type""", text)
            Assert.Contains("ARKWE", text)
            Assert.Equal(10, Rows(text))
        End Using
    End Sub

    <Fact>
    Public Sub HtmlExport_StopsAtTheEvaluationCap()
        Using data As New DataFolder()
            Dim text As String = Export(data, "HTML", "Users.HTML")
            Assert.Contains("Account Name", text)
            Assert.Equal(10, Rows(text))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelExport_StopsAtTheEvaluationCap()
        Using data As New DataFolder()
            Dim text As String = Export(data, "XLS", "Users.XLSX")
            Assert.Contains("Account Name", text)
            Assert.Equal(10, Rows(text))
        End Using
    End Sub

    <Fact>
    Public Sub CsvExport_OfAFullVersion_WritesEveryRow()
        Using data As New DataFolder()
            Dim csv As New CustomCSVExport With {.InputFileName = Path.Combine(data.Root, "All.CSV"), .IsEval = False}
            csv.StartReportProcessing()
            csv.AppendDataFromGridView(Grid(15))
            csv.EndReportProcessing()
            Assert.Equal(15, Rows(File.ReadAllText(csv.InputFileName)))
        End Using
    End Sub

    ''' <summary>An empty cell in the grid is exported as empty text, and the rows after it are written too.</summary>
    <Fact>
    Public Sub CsvAndExcelExport_OfAGridWithAnEmptyCell_WriteEveryRow()
        Using data As New DataFolder()
            Dim grd As DataGridView = Grid(3)
            grd.Rows.Add("account-4;", Nothing)
            grd.Rows.Add("account-5;", "User")
            Dim csv As New CustomCSVExport With {.InputFileName = Path.Combine(data.Root, "Empty.CSV"), .IsEval = False}
            csv.StartReportProcessing()
            csv.AppendDataFromGridView(grd)
            csv.EndReportProcessing()
            Assert.Equal(5, Rows(File.ReadAllText(csv.InputFileName)))

            Dim xls As New CustomExcelExport With {.InputFileName = Path.Combine(data.Root, "Empty.XLSX"), .IsEval = False, .XLSVersion = "Excel 2007 and above"}
            xls.StartReportProcessing()
            xls.AppendDataFromGridView(grd)
            xls.EndReportProcessing()
            Dim text As New Text.StringBuilder()
            Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(xls.InputFileName, False)
                For Each sheet As WorksheetPart In doc.WorkbookPart.WorksheetParts
                    Using reader As New StreamReader(sheet.GetStream())
                        text.Append(reader.ReadToEnd())
                    End Using
                Next
            End Using
            Assert.Equal(5, Rows(text.ToString()))
        End Using
    End Sub

    <Fact>
    Public Sub SqlExport_GoesToSqlServer_AndLogsWhenItCannotBeReached()
        Using data As New DataFolder()
            ADConnectionManager.BackEndDatabase = 1
            ADConnectionManager.SQLServerName = "127.0.0.1,1"
            ADConnectionManager.CurrentAuthMode = 0
            Try
                Dim sql As New SQLExportInfo With {.IsEval = True}
                Dim table As New DataTable()
                Assert.True(sql.SavePermissionDataInTableForReportViwer(Grid(15), table, "12-14-2025", "HOST-Task"))
                Assert.Equal(10, table.Rows.Count)
                Assert.Equal("Source Name", table.Columns(0).ColumnName)
                Assert.Equal("Account Name", table.Columns(2).ColumnName)

                Export(data, "SQL", Nothing)
                Assert.Contains("SQLExportInfo-InitializeSQlConnection", data.Log)
            Finally
                ADConnectionManager.BackEndDatabase = 0
            End Try
        End Using
    End Sub
End Class
