Public Class Dbg
    <Fact> Public Sub Run()
        Dim f As New TestFolder
        Dim h As New DataHandler
        h.GStr_Path = f.Root : h.GStr_Domain = "ARKWE" : h.GStr_Interactive = "N"
        h.GStr_Resource = "OSInfos" : h.GStr_Tab = "OSInfos-Operating System Configuration"
        h.CheckDb("OSInfos")
        Dim db As String = h.DbName("OSInfos")
        TestFolder.Execute(db, "Insert into tblDomainSummaryHostsList (DomainName, [Host Name]) Values ('ARKWE', 'localhost')")
        Dim r As New OSInfo
        r.GObj_DataHandler = h
        Dim st As String = ""
        r.Collect(st, True, 0, 1)
        Console.WriteLine("STATUS " & st)
        Console.WriteLine("ERR " & CStr(TestFolder.Scalar(db, "Select ErrorMessage from tblError")))
        Console.WriteLine("CNT " & CStr(TestFolder.Scalar(db, "Select count(*) from tblOperatingSystemConfiguration")))
        Console.WriteLine("LOG " & f.Log)
        For Each fl In Directory.GetFiles(f.Root, "*", SearchOption.AllDirectories) : Console.WriteLine("FILE " & fl) : Next
    End Sub
End Class
