''' <summary>
''' A VM report of the remote stand-in host HVHOST02 (Hyper-V on 2008 R2, VM LEGACY01), as the UI
''' (009 mGlob.11) runs it: the host's connect-as credentials on the report manager, then Collect.
''' The host name resolves through the stand-in hosts' setup (stubs/directory/start.sh).
''' </summary>
Public Class RemoteHostTests

    <Fact>
    Public Sub SummaryOfHVHOST02ListsItsVM()
        Using f As New ReportFolder()
            Dim report As Object = f.Report("Summary", "Summary", host:="HVHOST02")
            report.ConnectAsUserName = "LAB\Administrator"
            report.ConnectAsUserPassword = "Passw0rd!"
            f.Handler.CheckDb(".")
            Dim status As String = "", generated As String = ""
            Assert.True(report.Collect(status, True, 0, , , generated))
            Dim rows = f.Rows(f.Handler.DbName("Summary"), report.Query)
            Assert.Equal({"LEGACY01"}, rows.Select(Function(r) r("VM Name")).ToArray())
        End Using
    End Sub

End Class
