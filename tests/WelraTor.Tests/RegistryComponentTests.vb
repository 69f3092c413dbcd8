''' <summary>
''' The registry keys report as the report window collects it: RegistryEnum hands the host and key
''' to ARKSupport70.ARKInfo, which lists the subkeys from the WMI stand-in's registry of the host,
''' and reads the rows and the status back.
''' </summary>
Public Class RegistryComponentTests
    <Fact>
    Public Sub SubkeysOfTheHiveAreListedAndTheCollectionIsDone()
        Using folder As New TestFolder
            Dim handler As New DataHandler With {.GStr_Path = folder.Root, .GStr_Resource = "Registrys", .GStr_Tab = "Registrys-HKEY_LOCAL_MACHINE",
                                                 .GStr_Host = Environment.MachineName, .GStr_Interactive = "N", .GGrid = New System.Windows.Forms.DataGridView()}
            Dim report As New RegistryEnum With {.GObj_DataHandler = handler}
            Dim status As String = ""

            Assert.True(report.Collect(status, False, "Key"))

            Assert.Equal("Done", status)
            Assert.Equal(2, CInt(TestFolder.Scalar(handler.DbName("."), "Select Count(*) from (" & report.Query & ")")))
            Assert.Equal("branch", TestFolder.Scalar(handler.DbName("."), "Select [Key Type] from (" & report.Query & ") where [Sub Key] = 'SYSTEM'"))
        End Using
    End Sub

    ''' <summary>The report window opens a finished registry report again (not forced): its rows and status stay.</summary>
    <Fact>
    Public Sub ReopeningADoneReportKeepsItsRows()
        Using folder As New TestFolder
            Dim handler As New DataHandler With {.GStr_Path = folder.Root, .GStr_Resource = "Registrys", .GStr_Tab = "Registrys-HKEY_LOCAL_MACHINE",
                                                 .GStr_Host = Environment.MachineName, .GStr_Interactive = "N", .GGrid = New System.Windows.Forms.DataGridView()}
            Dim report As New RegistryEnum With {.GObj_DataHandler = handler}
            Dim status As String = ""
            Assert.True(report.Collect(status, False, "Key"))
            Assert.Equal("Done", status)

            Assert.True(report.Collect(status, False, "Key"))

            Assert.Equal("Done", status)
            Assert.Equal(2, CInt(TestFolder.Scalar(handler.DbName("."), "Select Count(*) from (" & report.Query & ")")))
            Assert.Equal("D", TestFolder.Scalar(handler.DbName("."), "Select ReportStatus from tblStatus where Src = '\\" & Environment.MachineName & "'"))
        End Using
    End Sub
End Class
