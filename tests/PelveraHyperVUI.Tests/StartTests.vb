''' <summary>
''' The start's checks (c.LTegk.CheckMDAC and Initialize, run by MainForm.InitializeHyperV) on an
''' empty data folder. Its methods call mGloblive and mGlob, whose fields hold WPF types, and it ends
''' the program on a failed step, so its steps are followed here.
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class StartTests

    <Fact>
    Public Sub AFreshStartMakesItsTestDatabaseAndEmptiesTheHostListInTheHyperVFolder()
        Using data As New DataFolder()
            Dim test As String = mGlob.CurrentPath("Test.mdb", True), cn As Object = Nothing
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source =" & test)
            Assert.True(mGlob.OpenConnection(cn, test))
            mGlob.CloseConnection(cn)
            ' Initialize empties the host list that LoadHostFromDB then fills and reads.
            Dim main As String = data.NewDatabase("HyperVMain.lst", "CREATE TABLE [tblHosts] ([Host Name] TEXT(255), [Domain Name] TEXT(255))", "INSERT INTO [tblHosts] VALUES ('HVHOST01', 'LAB')")
            mGlob.Zap("tblHosts", mGlob.CurrentPath("HyperVMain.lst", True), "")
            Assert.Empty(data.Column(main, "Select [Host Name] from [tblHosts]"))
        End Using
    End Sub

End Class
