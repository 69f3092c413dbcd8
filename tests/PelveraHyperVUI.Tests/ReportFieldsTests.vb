''' <summary>
''' The columns that Customize and Filter of the VM Reports window offer: the field list of the
''' report's default query (015), read by ReportInfo as the window reads it.
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class ReportFieldsTests

    ''' <summary>The Memory report's query writes no space before From ("...]From tbl..."); all its columns are listed.</summary>
    <Fact>
    Public Sub MemoryReportListsItsColumns()
        Dim handler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler With {.GStr_Tab = "Summary", .GStr_Domain = "vm"}
        Dim memory As New Hyper_V_Suite_Reporter_Analyzer.VMMemoryStatusInfo With {.GObj_DataHandler = handler}
        Dim fields As List(Of String) = Pelvera.Hyper_V.UI.ReportInfo.QueryFields(memory.DefaultQuery)
        Assert.Equal(13, fields.Count)
        Assert.Equal("[Host Name]", fields(0))
        Assert.Equal("[Status Recorded as on]", fields(12))
    End Sub

End Class
