<Collection("HyperVSuiteCommon")>
Public Class DatabaseTests

    ''' <summary>
    ''' On the Access back end: open, check for data, empty with and without a condition, count,
    ''' and drop a table.
    ''' </summary>
    <Fact>
    Public Sub AccessDatabaseHelpers()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("HyperVMain.lst",
                "CREATE TABLE [tblADServers] ([Host Name] TEXT(255), [DomainName] TEXT(255))",
                "INSERT INTO [tblADServers] VALUES ('HV01', 'arkwe.test')",
                "INSERT INTO [tblADServers] VALUES ('HV02', 'arkwe.test')",
                "INSERT INTO [tblADServers] VALUES ('WS01', 'other.test')")
            Dim cn As Object = Nothing
            Assert.True(mGlob.OpenConnection(cn, db))
            mGlob.CloseConnection(cn)
            Assert.Null(cn)

            Assert.True(mGlob.HasData("Select * from [tblADServers] where DomainName='arkwe.test'", db))
            Assert.Equal(3, mGlob.GetRecordCount("tblADServers", db, ""))
            Assert.True(mGlob.Zap("tblADServers", db, "DomainName=" & mGlob.Quotes("arkwe.test")))
            Assert.False(mGlob.HasData("Select * from [tblADServers] where DomainName='arkwe.test'", db))
            Assert.Equal(1, mGlob.GetRecordCount("tblADServers", db, ""))
            Assert.True(mGlob.Zap("tblADServers", db))
            Assert.False(mGlob.HasData("Select * from [tblADServers]", db))

            Assert.True(mGlob.ZapTable("tblADServers", db))
            Assert.False(mGlob.ZapTable("tblADServers", db))
            Assert.Equal("", data.Log)
        End Using
    End Sub

    ''' <summary>A database that is not there does not open, and the failure is logged.</summary>
    <Fact>
    Public Sub AMissingDatabaseDoesNotOpen()
        Using data As New DataFolder()
            Dim cn As Object = Nothing
            Assert.False(mGlob.OpenConnection(cn, Path.Combine(data.UserData, "Missing.lst")))
            Assert.False(mGlob.HasData("Select * from [tblHosts]", Path.Combine(data.UserData, "Missing.lst")))
            Assert.Contains("mGlob-ArkMain-OpenConnection", data.Log)
        End Using
    End Sub

    ''' <summary>
    ''' The SQL Server back end goes through SqlClient/sqloledb, which cannot reach a server here:
    ''' every helper answers False, and the database check asks nothing without a SQL back end.
    ''' </summary>
    <Fact>
    Public Sub SqlServerBranchFailsWithoutAServer()
        Using data As New DataFolder()
            ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQLExpress
            ADConnectionManager.SQLServerName = "127.0.0.1,1"
            ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.Sql
            Assert.False(mGlob.HasData("Select * from [MainDBtblHosts]", "ARKWEHyperV"))
            Assert.False(mGlob.ZapTableSQL("[MainDBtblHosts]", "ARKWEHyperV"))
            Assert.False(mGlob.CheckSQLdbExistence("ARKWEHyperV"))
            ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access
            Assert.False(mGlob.CheckSQLdbExistence("ARKWEHyperV"))
        End Using
    End Sub
End Class
