Imports System.Data.SQLite
Imports System.IO
Imports Pelvera.ReportServices
Imports Xunit

' mGlob holds process-wide export state: the tests run one at a time (xunit.runner.json).
Public Class ScheduleExporterTests
    Implements IDisposable
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "prs" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly strDatabase As String

    Public Sub New()
        Directory.CreateDirectory(strFolder)
        strDatabase = Path.Combine(strFolder, "Report.db")
        Using objConnection As New SQLiteConnection("Data Source=" & strDatabase & ";Version=3")
            objConnection.Open()
            Using objCommand As New SQLiteCommand("CREATE TABLE Users (Name TEXT, Mail TEXT)", objConnection)
                objCommand.ExecuteNonQuery()
                objCommand.CommandText = "INSERT INTO Users VALUES (@Name, @Mail)"
                For intUser As Integer = 1 To 15
                    objCommand.Parameters.Clear()
                    objCommand.Parameters.AddWithValue("@Name", "user" & intUser)
                    objCommand.Parameters.AddWithValue("@Mail", If(intUser = 3, "say ""hi""", "user" & intUser & "@example.test"))
                    objCommand.ExecuteNonQuery()
                Next
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        Directory.Delete(strFolder, True)
    End Sub

    Private Function Export(ByVal strFormat As String, ByVal IsEval As Boolean, ByVal strQuery As String, Optional ByVal lstHighlight As List(Of String) = Nothing) As String
        Dim objFormat As Object = Nothing
        Dim dicHeaders As New Dictionary(Of String, String) From {{"Report Name", "Users"}}
        Dim objExporter As New ScheduleExporter("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", strFolder, strFolder, IsEval, "Users", Now.ToString(), strFormat, objFormat, dicHeaders, 10, 0, "")
        objExporter.ScheduleReportExportSQLite(objFormat, strDatabase, strQuery, lstHighlight IsNot Nothing, Nothing, "", lstHighlight)
        objExporter.EndCustomExportprocess(objFormat)
        Return Path.Combine(strFolder, "Users." & If(strFormat = "XLS", "XLSX", strFormat))
    End Function

    <Fact>
    Public Sub CsvFromReaderStopsAtEvaluationCap()
        Dim strLines() As String = File.ReadAllLines(Export("CSV", True, "SELECT Name, Mail FROM Users ORDER BY rowid"))
        Assert.StartsWith("Admin Report Kit for Windows Enterprise v9.0,", strLines(0))
        Assert.Contains("Report Name,Users", strLines)
        Assert.Contains("""Name"",""Mail""", strLines)
        Assert.Equal(10, strLines.Count(Function(strLine) strLine.StartsWith("""user")))
        Assert.Contains("""user3"",""say """"hi""""""", strLines)
        Assert.DoesNotContain(strLines, Function(strLine) strLine.StartsWith("""user11"""))
    End Sub

    <Fact>
    Public Sub CsvKeepsTheQuoteThatOpensACell()
        Dim strLines() As String = File.ReadAllLines(Export("CSV", True, "SELECT Name, '""boss"" only' AS Mail FROM Users WHERE Name = 'user1'"))
        Assert.Contains("""user1"",""""""boss"""" only""", strLines)
    End Sub

    <Fact>
    Public Sub CsvWritesEveryRowForLicensedCopyAndMarksHighlights()
        Dim strLines() As String = File.ReadAllLines(Export("CSV", False, "SELECT Name, Mail FROM Users", New List(Of String) From {"USER12"}))
        Assert.Equal(15, strLines.Count(Function(strLine) strLine.Contains("""user") OrElse strLine.Contains("***")))
        Assert.Contains("""Name"",""Mail"",""Highlight Comments""", strLines)
        Assert.Contains("""***SELECTED user12"",""user12@example.test"",""Highlighted item""", strLines)
    End Sub

    <Fact>
    Public Sub HtmlFromReaderStopsAtEvaluationCap()
        Dim strPage As String = File.ReadAllText(Export("HTML", True, "SELECT Name FROM Users"))
        Assert.Contains("<Th>Name</Th>", strPage)
        Assert.Equal(10, (strPage.Length - strPage.Replace("<Tr Class='Tr'>", "").Length) \ "<Tr Class='Tr'>".Length)
        Assert.Contains("End of report", strPage)
    End Sub

    <Fact>
    Public Sub XlsIsWrittenAsWorkbook()
        Dim strFile As String = Export("XLS", True, "SELECT Name, Mail FROM Users")
        Using objZip As New IO.Compression.ZipArchive(File.OpenRead(strFile))
            Assert.NotNull(objZip.GetEntry("xl/workbook.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub FailingQueryIsLoggedAndReportSaysNoData()
        Dim strLines() As String = File.ReadAllLines(Export("CSV", True, "SELECT Missing FROM Nowhere"))
        Assert.Contains("No data is available", strLines)
        Assert.Contains("ScheduleReportExportSQLite", File.ReadAllText(strFolder & "ErrorLog.log"))
    End Sub
End Class
