Imports System.IO
Imports System.Windows.Forms
Imports Pelvera.ReportServices
Imports Xunit

Public Class MainTests
    <Fact>
    Public Sub AcceptedDialogExportsCallersTable()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "prm" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Dim objFormat As Object = Nothing
        Dim strFormat As String = "CSV"
        Dim objTimer As New Timer With {.Interval = 1500}
        AddHandler objTimer.Tick, Sub()
                                      objTimer.Stop()
                                      SendKeys.SendWait("{ENTER}")
                                  End Sub
        objTimer.Start()
        Dim objMain As New Main("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", strFolder, strFolder & Path.DirectorySeparatorChar, True, "Hosts", "", objFormat, New Dictionary(Of String, String), 10, strFormat, False, 0, "", False)
        Dim dtHosts As New DataTable
        dtHosts.Columns.Add("Host")
        For intHost As Integer = 1 To 12
            dtHosts.Rows.Add("host" & intHost)
        Next
        objMain.ExportReportsInteractivewithSQLite(objFormat, "", "", False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", dtHosts, False)
        objMain.EndCustomExportprocess(objFormat, "")
        Assert.Equal("CSV", strFormat)
        Dim strLines() As String = File.ReadAllLines(Path.Combine(strFolder, "Hosts.CSV"))
        Assert.Equal(10, strLines.Count(Function(strLine) strLine.StartsWith("""host")))
    End Sub
End Class
