''' <summary>
''' Export of a report grid to csv/html/xml files and to an mdb (DataHandler OpenExport, Export,
''' CloseExport).
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>The grid of the report window that hands itself over as ParentForm.</summary>
    Public Class ReportGrid
        Private ReadOnly mCells As String(,) = {{"", "Service Name", "State"}, {"", "Spooler", "Running"}, {"", "W32Time", "Stopped"}}
        Public ReadOnly Property Rows As Integer
            Get
                Return mCells.GetLength(0)
            End Get
        End Property
        Public ReadOnly Property Cols As Integer
            Get
                Return mCells.GetLength(1)
            End Get
        End Property
        Public Function Get_TextMatrix(ByVal row As Integer, ByVal col As Integer) As String
            Return mCells(row, col)
        End Function
    End Class

    Public Class ReportWindow
        Public grd1 As New ReportGrid
    End Class

    Private ReadOnly mFolder As New TestFolder
    Private ReadOnly mHandler As New DataHandler

    Public Sub New()
        mHandler.GStr_Path = mFolder.Root
        mHandler.GStr_Resource = "Services"
        mHandler.GStr_Tab = "Services"
        mHandler.GStr_Host = "PC01"
        mHandler.GStr_Domain = ""
        mHandler.GStr_FileName = "services"
        mHandler.Gstr_ExportPath = mFolder.Root.TrimEnd(Path.DirectorySeparatorChar)
        mHandler.ParentForm = New ReportWindow
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mFolder.Dispose()
    End Sub

    Private Function RunExport(ByVal format As String) As String
        mHandler.Gstr_ExportFormat = format
        Assert.True(mHandler.OpenExport())
        Assert.True(mHandler.Export(True))
        Assert.True(mHandler.CloseExport())
        Return Path.Combine(mFolder.Root, "services." & format)
    End Function

    <Fact>
    Public Sub CsvCarriesTheHostAndEveryRow()
        Dim text As String = File.ReadAllText(RunExport("CSV"))
        Assert.Contains("Host Name,Service Name,State,", text)
        Assert.Contains("""PC01"",""Spooler"",""Running"",", text)
        Assert.Contains("""PC01"",""W32Time"",""Stopped"",", text)
    End Sub

    <Fact>
    Public Sub HtmlHasATableAndTheFooter()
        Dim text As String = File.ReadAllText(RunExport("HTML"))
        Assert.Contains("<b>PC01</b>", text)
        Assert.Contains("<Td style='background-color:White;'>W32Time</Td>", text)
        Assert.Contains("End of report", text)
        Assert.EndsWith("</HTML>", text.TrimEnd())
    End Sub

    <Fact>
    Public Sub XmlHasOnePropertiesElementPerRow()
        Dim text As String = File.ReadAllText(RunExport("XML"))
        Assert.Contains("<Property Name='State'>Running</Property>", text)
        Assert.Equal(2, text.Split({"<Properties>"}, StringSplitOptions.None).Length - 1)
        Assert.EndsWith("</ARKWE>", text.TrimEnd())
    End Sub

    <Fact>
    Public Sub MdbGetsATableOfTheTabWithTheRows()
        Dim db As String = RunExport("MDB")
        Assert.Equal("Stopped", TestFolder.Scalar(db, "Select State from [tblServices] where [Service Name] = 'W32Time' And [Host Name] = 'PC01'"))
        Assert.Equal(2, CInt(TestFolder.Scalar(db, "Select Count(*) from [tblServices]")))
    End Sub

    ''' <summary>A row that the table refuses is left out, and the rows after it are still saved.</summary>
    <Fact>
    Public Sub MdbKeepsTheRowsAfterARefusedRow()
        mHandler.Gstr_ExportFormat = "MDB"
        Assert.True(mHandler.OpenExport())
        Dim db As String = Path.Combine(mFolder.Root, "services.MDB")
        TestFolder.Execute(db, "Create Unique Index ixName On [tblServices] ([Service Name])", "Insert into [tblServices] Values ('PC01', 'Spooler', 'Running')")

        Assert.True(mHandler.Export(True))

        Assert.Equal("Stopped", TestFolder.Scalar(db, "Select State from [tblServices] where [Service Name] = 'W32Time'"))
    End Sub
End Class
