''' <summary>
''' The UI's start (MainForm.InitializeHyperV) ends the program unless mGlob.CheckRequiredDlls can
''' create every component in its list. mGlob holds WPF fields, which Mono cannot load, so its list
''' is created here as it does, from the program's folder.
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class RequiredDllsTests

    <Fact>
    Public Sub EveryRequiredComponentCanBeCreated()
        For Each progId As String In {"ADODB.Connection", "ADOX.Catalog", "ADODB.Recordset", "HyperVSuiteAuditorRPT.ARKStandardReports", "HyperVSuiteSupport.ARKInfo", "HyperVDomainScannerHelper.ScanProfileHelper"}
            Assert.NotNull(CreateObject(progId))
        Next
    End Sub

End Class
