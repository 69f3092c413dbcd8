Public Class DumpAll
    Public Sub Run()
        For Each t In {"Every 15 minutes of the day", "Every Half hour of the day", "Every Hour of the day", "Day", "Day of week", "Week", "Month", "Do Not Summarize"}
            Using data As New DataFolder
                ReportTests.CollectedPub(data)
                Dim file = ReportTests.ReportPub(data, t)
                Console.WriteLine("== " & t)
                For Each tb In data.Rows(file, "select name from sqlite_master where type='table'")
                    Dim rows = data.Rows(file, "select * from [" & tb("name") & "]")
                    Console.WriteLine("  " & tb("name") & ": " & rows.Count)
                    For Each r In rows.Where(Function(x) x.Values.Any(Function(v) v <> "" AndAlso v <> "0" AndAlso v <> "HV01")).Take(8)
                        Console.WriteLine("    " & String.Join(" | ", r.Select(Function(kv) kv.Key & "=" & kv.Value)))
                    Next
                Next
            End Using
        Next
    End Sub
End Class
