Imports Hyper_V_Suite_Common
Public Class Smoke4
    <Theory>
    <InlineData("host", "NOSUCHHOST", 0)>
    <InlineData("domain", "", 1)>
    <InlineData("domain", "", 0)>
    <InlineData("none", "", 0)>
    Public Sub Errs(scope As String, host As String, opt As Short)
        Using f As New ReportFolder()
            Dim h = f.Handler
            h.GStr_Resource = "Summary" : h.GStr_Tab = "Summary" : h.GStr_Host = host
            mVariables.IS_RESOURCE_DOMAIN = scope = "domain" : mVariables.IS_RESOURCE_HOST = scope = "host" : mVariables.IS_RESOURCE_VM = False
            Console.WriteLine("== " & scope & " " & host & " " & opt & " CheckDb " & h.CheckDb("."))
            Dim m As New VMSummaryInfo()
            m.GObj_DataHandler = h
            Dim st As String = "", gen As String = ""
            Dim r = m.Collect(st, True, 0, opt, , gen)
            Console.WriteLine("ret=" & r & " status=" & st & " gen=" & gen)
            For Each t In {"tblSummaryInfo", "tblStatus", "tblError"}
                For Each row In f.Rows(h.DbName("Summary"), "select * from " & t)
                    Console.WriteLine(t & ": " & String.Join(" | ", row.Select(Function(kv) kv.Key & "=" & kv.Value)))
                Next
            Next
            Console.WriteLine(String.Join(vbLf, f.Log.Split(ChrW(10)).Where(Function(l) l.Contains(vbTab) AndAlso Not l.Contains("HyperVInfo.src"))))
        End Using
    End Sub
End Class
