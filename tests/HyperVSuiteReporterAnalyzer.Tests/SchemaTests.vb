Public Class SchemaTests
    <Fact>
    Public Sub Smoke()
        Using f As New ReportFolder()
            Assert.True(f.Handler.CheckDb("Summary"))
            Dim db = f.Handler.DbName("Summary")
            Console.WriteLine(db)
            For Each r In f.Rows(db, "select name from sqlite_master")
                Console.WriteLine(r("name"))
            Next
            Console.WriteLine(f.Log)
        End Using
    End Sub
End Class
