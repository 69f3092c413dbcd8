Imports System.IO
Imports System.Windows.Forms
Imports Pelvera.ReportServices
Imports Xunit

Public Class MainTests
    Implements IDisposable
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "prm" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(strFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strFolder, True)
    End Sub

    ' The user's part: press a button of the export dialog (no window manager here to take keys).
    Private Shared Sub ClickButton(ByVal objParent As Control, ByVal strText As String)
        For Each objControl As Control In objParent.Controls.Cast(Of Control)().ToList()
            If TypeOf objControl Is Button AndAlso objControl.Text.Replace("&", "") = strText Then
                CType(objControl, Button).PerformClick()
                Return
            End If
            ClickButton(objControl, strText)
        Next
    End Sub

    Private Function ExportHosts(ByVal strButton As String, ByRef strFormat As String, ByRef objFormat As Object) As Main
        Dim objTimer As New Timer With {.Interval = 1000}
        AddHandler objTimer.Tick, Sub()
                                      objTimer.Stop()
                                      For Each objForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                          ClickButton(objForm, strButton)
                                      Next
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
        Return objMain
    End Function

    <Fact>
    Public Sub AcceptedDialogExportsCallersTableWithEvaluationCap()
        Dim objFormat As Object = Nothing
        Dim strFormat As String = "CSV"
        ExportHosts("Save", strFormat, objFormat)
        Assert.Equal("CSV", strFormat)
        Dim strLines() As String = File.ReadAllLines(Path.Combine(strFolder, "Hosts.CSV"))
        Assert.Equal(10, strLines.Count(Function(strLine) strLine.StartsWith("""host")))
    End Sub

    <Fact>
    Public Sub CancelledDialogWritesNothing()
        Dim objFormat As Object = Nothing
        Dim strFormat As String = "HTML"
        Dim objMain As Main = ExportHosts("Cancel", strFormat, objFormat)
        Assert.Equal("", strFormat)
        Assert.Null(objFormat)
        Assert.False(objMain.IsSQLFormatSelected)
        Assert.Empty(Directory.GetFiles(strFolder, "Hosts.*"))
    End Sub
End Class
