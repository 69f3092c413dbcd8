Imports System.Xml.Linq

Partial Public Class ScheduleRunTests

    ''' <summary>
    ''' The format a report schedule is saved with when the Export page (009 Export.xaml, WPF) is
    ''' left as it opens: the item its format combo starts on (SaveDeliveryOptions saves the combo's
    ''' text, "" with no item chosen).
    ''' </summary>
    Private Shared Function ExportPageDefaultFormat() As String
        Dim page As XDocument = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Export.xaml"))
        Dim combo As XElement = page.Descendants().Single(Function(e) CStr(e.Attribute(XName.Get("Name", "http://schemas.microsoft.com/winfx/2006/xaml"))) = "cboExportType")
        Dim index As Integer = CInt(If(CStr(combo.Attribute("SelectedIndex")), "-1"))
        Return If(index < 0, "", CStr(combo.Elements().ElementAt(index).Attribute("Content")))
    End Function

    <Fact>
    Public Sub AScheduleSavedWithTheExportPagesDefaultFormatExportsAFile()
        Dim format As String = ExportPageDefaultFormat()
        SaveReport("Memory - Summary", format, False, {ThisHost, ""})

        Dim run As String = RunTask()

        Assert.Contains("WEB01", File.ReadAllText(Path.Combine(run, ThisHost & "-Memory - Summary." & format)))
    End Sub

End Class
