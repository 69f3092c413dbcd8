Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports Hyper_V_Suite_Common

''' <summary>
''' Imports the samples of performance logs (the files a data collector set wrote for the host)
''' into the collector tables of the monitor task named by DataCollector, the tables that
''' PerformanceReport reads. The counters taken and their groups are the ones selected for the
''' task and host in tblSelectedCounters; samples go through VMMonitor's store path, one row per
''' sample time. Comma-separated logs are read as they are; other logs (.blg) are converted to
''' that form with relog first.
''' </summary>
Public Class ImportCounter
    Private Const MODULE_NAME As String = "DataCom-ImportCounter"

    Public Property HostName As String
    Public Property UserName As String
    Public Property Password As String
    Public Property DataCollector As String
    Public Property DataCollectorSet As String
    Public Property LogFiles As List(Of String)

    Public Sub CollectData()
        Dim objMonitor As New VMMonitor
        Dim dictCounters As New Dictionary(Of String, String)
        Dim lstCounterInstance As New List(Of CounterInstance)
        Dim strScheduleDBName As String = CurrentPath("ScheduleMonitor.lst", True)
        Dim lstVM As New List(Of String)
        Dim strDomainName As String = ""
        Dim strDatabaseName As String = ""
        Try
            If ADConnectionManager.BackEndDatabase <> ADConnectionManager.BackEndDatabaseType.Access Then strScheduleDBName = ADConnectionManager.GetSQLDBName()
            objMonitor.TaskName = DataCollector
            objMonitor.GetSelectedCounters(strScheduleDBName, HostName, lstCounterInstance, lstVM, strDomainName)
            ' The counter objects (as the log names them) and their groups.
            For Each objCounter As CounterInstance In lstCounterInstance
                If Not dictCounters.ContainsKey(objCounter.CounterName) Then dictCounters.Add(objCounter.CounterName, objCounter.CounterCategory)
            Next
            ' Nothing selected for the task and host: there is nothing to import into.
            If dictCounters.Count = 0 Then Exit Sub

            If ADConnectionManager.BackEndDatabase <> ADConnectionManager.BackEndDatabaseType.Access Then strDatabaseName = ADConnectionManager.GetSQLDBName()
            objMonitor.HostName = HostName
            objMonitor.DomainName = strDomainName
            objMonitor.lstSelectedVM = lstVM
            objMonitor.CreateCollectorTables(strDatabaseName, lstCounterInstance, New List(Of String))

            For Each strLogFile As String In LogFiles
                ImportLogFile(objMonitor, strLogFile, dictCounters, strDatabaseName)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectData")
        End Try
    End Sub

    ''' <summary>
    ''' One log: the first row names the counters ("\\HOST\Object(Instance)\Counter"), each later
    ''' row holds the sample time and one value per counter. A counter whose object is selected is
    ''' stored under its group; blank values (no sample) are skipped.
    ''' </summary>
    Private Sub ImportLogFile(ByVal objMonitor As VMMonitor, ByVal strLogFile As String, ByVal dictCounters As Dictionary(Of String, String), ByVal strDatabaseName As String)
        Dim strCsvFile As String = strLogFile
        Dim strPaths() As String
        Dim strFields() As String
        Dim dtTimeStamp As DateTime
        Dim dblValue As Double
        Try
            If Not String.Equals(Path.GetExtension(strLogFile), ".csv", StringComparison.InvariantCultureIgnoreCase) Then
                strCsvFile = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(strLogFile) & ".csv")
                Process.Start("relog", Quotes(strLogFile) & " -f csv -o " & Quotes(strCsvFile) & " -y").WaitForExit()
            End If
            Using objParser As New TextFieldParser(strCsvFile)
                objParser.SetDelimiters(",")
                objParser.HasFieldsEnclosedInQuotes = True
                strPaths = objParser.ReadFields()
                Do While Not objParser.EndOfData
                    strFields = objParser.ReadFields()
                    If Not DateTime.TryParseExact(strFields(0), "MM/dd/yyyy HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtTimeStamp) Then Continue Do
                    For i As Integer = 1 To Math.Min(strPaths.Length, strFields.Length) - 1
                        If Not Double.TryParse(strFields(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblValue) Then Continue For
                        ' "\\HOST\Object(Instance)\Counter": the object is the part after the
                        ' host up to "(" or "\", the instance the text in the parentheses.
                        Dim strObject As String = strPaths(i).TrimStart("\"c)
                        strObject = strObject.Substring(strObject.IndexOf("\") + 1)
                        strObject = strObject.Substring(0, strObject.LastIndexOf("\"))
                        Dim strInstance As String = ""
                        If strObject.Contains("(") Then
                            strInstance = strObject.Substring(strObject.IndexOf("(") + 1).TrimEnd(")"c)
                            strObject = strObject.Substring(0, strObject.IndexOf("("))
                        End If
                        For Each objCounter As KeyValuePair(Of String, String) In dictCounters
                            If String.Equals(strObject, objCounter.Key, StringComparison.InvariantCultureIgnoreCase) Then
                                objMonitor.SaveCounterValueToChartCollection(strPaths(i), strInstance, dblValue, objCounter.Value, objCounter.Key, dtTimeStamp)
                                Exit For
                            End If
                        Next
                    Next
                    objMonitor.StoreAllPerformanceCounterIntoDatabase(strDatabaseName)
                Loop
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ImportLogFile")
        End Try
    End Sub
End Class
