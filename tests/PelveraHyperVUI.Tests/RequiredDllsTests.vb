''' <summary>
''' The UI's start (MainForm.InitializeHyperV) ends the program unless mGlob.CheckRequiredDlls can
''' create every component in its list. mGlob holds WPF fields, which Mono cannot load, so its list
''' is created here as it does, from the program's folder.
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class RequiredDllsTests

    <Fact>
    Public Sub EveryRequiredComponentCanBeCreated()
        Dim missing As New List(Of String)
        For Each progId As String In {"ADODB.Connection", "ADOX.Catalog", "ADODB.Recordset", "HyperVSuiteAuditorRPT.ARKStandardReports", "HyperVSuiteSupport.ARKInfo", "HyperVDomainScannerHelper.ScanProfileHelper"}
            Try
                CreateObject(progId)
            Catch ex As Exception
                missing.Add(progId)
            End Try
        Next
        Assert.Empty(missing)
    End Sub

    ''' <summary>
    ''' The support component reads a host's NetBIOS names through the Windows network API, which
    ''' Mono lacks: the failure comes back as the callers' exception code (-1), not as a missing member.
    ''' </summary>
    <Fact>
    Public Sub NetBIOSNamesThatCannotBeReadComeBackAsAnException()
        Using data As New DataFolder()
            Dim domain As String = "", computer As String = "", errorInfo As Object = Nothing
            Assert.False(mGlob.GetComputerDomainName("HVHOST02", "LAB\Administrator", "Passw0rd!", False, 0, domain, computer, errorInfo))
            Assert.Equal(New Object() {-1, "An exception occurred."}, CType(errorInfo, Object()))
        End Using
    End Sub

End Class
