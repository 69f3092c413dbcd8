' Four methods each take one class-level list of host counters (memory, processor, network and
' storage) and write it as rows into a matching table. Each opens a connection and an empty,
' schema-only recordset on either an Access collector database or a SQL Server task table, chosen
' by ADConnectionManager.BackEndDatabase. The counters are grouped by instance, and each group
' becomes one row: domain, host and instance name, then one column per counter name, saved with
' Update. The counter lists, the instance collections, DomainName, HostName and TaskName are read
' here but never filled or cleared. Each method closes its recordset and connection when writing
' ends, then closes them again in Finally.
Imports System.Management
Imports Hyper_V_Suite_Common

Partial Public Class VMMonitor
    Inherits DataCollectionBase

#Region "DataCollection-MonitorInfo_StorePerformanceCounterValue"

    ''' <summary>
    ''' Writes the memory counters in lstHostMemory, one row per instance key of
    ''' lstHostMemoryInstance. When that collection is empty, it writes a single row holding every
    ''' memory counter.
    ''' </summary>
    Private Sub StoreMemoryPerformanceCounterForHost(ByVal strDatabaseName As String)
        ' Both handles are declared before Try as Nothing, so the Finally block can reach them
        ' even when an open throws before they are assigned.
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Try

            ' Both flags start False. Writing runs only when both opens return True, and the inner
            ' closes run only when the connection open returned True.
            Dim bl As Boolean = False
            Dim bRecsetOpen As Boolean = False
            ' The instance collection enumerates as string key/value pairs. Only the Key is used,
            ' as the instance name, and the Value is ignored.
            Dim lstHostMemoryInstanceValue As KeyValuePair(Of String, String)
            ' On the Access path the strDatabaseName argument is discarded and replaced by the
            ' collector database for HostName. Only the SQL Server path uses the value passed in.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                ' The parameter is ByVal, so replacing it here leaves the caller's variable
                ' unchanged.
                strDatabaseName = ""
                ' The name comes from HostName, the "DataCollector" kind and mGlob.CurrentPath.
                ' All four methods on the Access path therefore resolve the same database for the
                ' same host.
                strDatabaseName = GetDBName(HostName, "DataCollector", mGlob.CurrentPath("", True))
                ' The Boolean result, not an exception, is what gates the writes below.
                bl = mGlob.OpenConnection(objConn, strDatabaseName)
                ' The filter 1=2 opens an empty recordset that carries only the table schema.
                ' Nothing is read; it exists so AddNew can append rows.
                bRecsetOpen = mGlob.OpenRecordSet(objRs, "select * from tblHostMonitorMemory where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                ' Only this branch opens the database named by the caller.
                bl = mGlob.OpenDBConnectionEx(objConn, strDatabaseName)
                ' The local table name is the monitor prefix, then TaskName, then the table
                ' suffix. It is bracketed, so a TaskName with spaces still forms a valid name.
                bRecsetOpen = mGlob.OpenRecordsetEx(objConn, objRs, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorMemory] where 1=2")
            End If


            ' If the connection does not open, nothing is written and nothing is logged here.
            If bl Then
                If bRecsetOpen Then


                    ' With no memory counters at all, nothing is written, not even the
                    ' empty-instance fallback row.
                    If lstHostMemory.Count > 0 Then
                        ' The count of the instance collection picks between one row per instance
                        ' and the single fallback row below.
                        If lstHostMemoryInstance.Count > 0 Then
                            For Each lstHostMemoryInstanceValue In lstHostMemoryInstance
                                ' The key is compared with each counter's InstanceName by plain
                                ' string equality, so letter case must match exactly.
                                Dim strInstance As String = lstHostMemoryInstanceValue.Key
                                ' Counters whose InstanceName matches no dictionary key are never
                                ' written. For example, with keys A and B, three counters on A and
                                ' two on B give two rows, and the A row sets three counter
                                ' columns.
                                Dim lstMemoryCounter As List(Of AnalyzerCounter) = (From n In lstHostMemory Where n.InstanceName = strInstance).ToList
                                ' An instance with no counters gets no row, so no row is ever
                                ' written with only the identity columns filled.
                                If lstMemoryCounter.Count > 0 Then
                                    ' AddNew starts a new row on the schema-only recordset. The
                                    ' three identity columns are set before any counter column.
                                    objRs.AddNew()
                                    objRs("Domain Name") = DomainName
                                    objRs("Host Name") = HostName
                                    objRs("Instance Name") = strInstance

                                    ' If two counters in a group share a CounterName, the later
                                    ' one wins. For example, values 5 then 7 for the same name
                                    ' leave 7 in the row.
                                    For Each oCounter As AnalyzerCounter In lstMemoryCounter
                                        ' The CounterName must equal a column in the table. An
                                        ' unknown name throws, the error is logged, and rows
                                        ' already saved by Update remain written.
                                        objRs(oCounter.CounterName) = oCounter.CounterValue
                                        ' These two columns are overwritten on every pass, so the
                                        ' row keeps the timestamp and category of the last counter
                                        ' in the group.
                                        objRs("Time Stamped Recorded") = oCounter.GeneratedDateTime
                                        objRs("Counter Category") = oCounter.CounterCategory
                                    Next
                                    ' Each row gets its own Update while the recordset stays open,
                                    ' so all instances are written through one connection and one
                                    ' recordset.
                                    objRs.Update()
                                End If

                            Next
                        Else
                            ' Only memory has this fallback. With no instances known, all memory
                            ' counters go into one row with an empty instance name.
                            objRs.AddNew()
                            ' The fallback row takes the same identity columns as a grouped row,
                            ' with an empty instance name in place of a key.
                            objRs("Domain Name") = DomainName
                            objRs("Host Name") = HostName
                            objRs("Instance Name") = ""

                            ' This loop takes every memory counter whatever its InstanceName, so
                            ' counters from different instances share one row. Same-named counters
                            ' overwrite each other, last one kept.
                            For Each oCounter As AnalyzerCounter In lstHostMemory
                                objRs(oCounter.CounterName) = oCounter.CounterValue
                                objRs("Time Stamped Recorded") = oCounter.GeneratedDateTime
                                objRs("Counter Category") = oCounter.CounterCategory
                            Next
                            ' A failed Update here goes to the Catch block, and the fallback row
                            ' is then not saved.
                            objRs.Update()
                        End If


                    End If

                    ' The close helper must match the back end that opened the recordset:
                    ' CloseRecordset with True for Access, CloseRecordsetEx otherwise.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseRecordset(objRs, True)
                    Else
                        mGlob.CloseRecordsetEx(objRs)

                    End If

                End If

                ' The SQL Server connection is closed by CloseDBConnectionEx, called without the
                ' mGlob qualifier, unlike the Access close.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If

            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller cannot tell whether any row was
            ' written.
            Call mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message(), MODULE_NAME, "StoreMemoryPerformanceCounterForHost", "")

        Finally
            ' Finally runs on every exit, including after the closes above and after a failed open
            ' or an exception.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                ' When an open threw before assignment, objRs and objConn may still be Nothing at
                ' this point.
                mGlob.CloseRecordset(objRs, True)
            Else
                mGlob.CloseRecordsetEx(objRs)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Writes the processor counters in lstHostProcessor. Each CounterInstance object in
    ''' lstHostProcessorInstance supplies both an instance name and a category, and both are used to
    ''' select that row's counters.
    ''' </summary>
    Private Sub StoreProcessorPerformanceCounterForHost(ByVal strDatabaseName As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Try
            Dim bl As Boolean = False
            Dim bRecsetOpen As Boolean = False
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                strDatabaseName = GetDBName(HostName, "DataCollector", mGlob.CurrentPath("", True))
                bl = mGlob.OpenConnection(objConn, strDatabaseName)
                bRecsetOpen = mGlob.OpenRecordSet(objRs, "select * from tblHostMonitorProcessor where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                bl = mGlob.OpenDBConnectionEx(objConn, strDatabaseName)
                bRecsetOpen = mGlob.OpenRecordsetEx(objConn, objRs, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorProcessor] where 1=2")
            End If
            If bl Then
                If bRecsetOpen Then

                    ' The instance list is walked only when counters exist. An empty instance list
                    ' writes nothing, unlike the memory fallback.
                    If lstHostProcessor.Count > 0 Then
                        ' Declared outside the loop and reassigned on each pass, so the query
                        ' always uses the current instance's category.
                        Dim strCounterCategory As String = ""
                        ' Each entry is matched independently. Two entries with the same name and
                        ' category would each find the same counters and write two identical rows.
                        For Each oInstance As CounterInstance In lstHostProcessorInstance
                            Dim strInstance As String = oInstance.InstanceName
                            strCounterCategory = oInstance.CounterCategory
                            ' Both the instance name and the category must match. The same
                            ' instance name under two categories yields two separate rows.
                            Dim lstHostProcessorCounter As List(Of AnalyzerCounter) = (From n In lstHostProcessor Where n.InstanceName = strInstance And n.CounterCategory = strCounterCategory).ToList
                            ' An entry whose name and category pair matches no counter is skipped
                            ' without a row.
                            If lstHostProcessorCounter.Count > 0 Then
                                objRs.AddNew()
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstance

                                For Each oCounter As AnalyzerCounter In lstHostProcessorCounter
                                    objRs(oCounter.CounterName) = oCounter.CounterValue
                                    objRs("Time Stamped Recorded") = oCounter.GeneratedDateTime
                                    ' All counters in this group were filtered on one category, so
                                    ' rewriting this column each pass leaves the same value. Only
                                    ' the timestamp reflects the last counter.
                                    objRs("Counter Category") = oCounter.CounterCategory
                                Next
                                objRs.Update()
                            End If
                        Next

                    End If

                    ' Closes with the helper that matches the back end, as in the memory method.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseRecordset(objRs, True)
                    Else
                        mGlob.CloseRecordsetEx(objRs)
                    End If

                End If


                ' The connection is closed only after the recordset close above, on both back
                ' ends.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If


        Catch ex As Exception
            ' The logged method name identifies which of the four stores failed.
            Call mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message(), MODULE_NAME, "StoreProcessorPerformanceCounterForHost", "")

        Finally
            ' Repeats the back-end choice of the open, so an Access recordset is never passed to
            ' CloseRecordsetEx.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseRecordset(objRs, True)
            Else
                mGlob.CloseRecordsetEx(objRs)

            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If

        End Try
    End Sub


    ''' <summary>
    ''' Writes the network counters in lstHostNetwork, one row per key of lstHostNetworkInstance,
    ''' matching on instance name alone.
    ''' </summary>
    Private Sub StoreNetworkPerformanceCounterForHost(ByVal strDatabaseName As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Try

            Dim bl As Boolean = False
            Dim bRecsetOpen As Boolean = False
            ' As with memory, only the Key of each pair is used.
            Dim lstHostNetworkInstanceValue As KeyValuePair(Of String, String)
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                strDatabaseName = GetDBName(HostName, "DataCollector", mGlob.CurrentPath("", True))
                bl = mGlob.OpenConnection(objConn, strDatabaseName)
                bRecsetOpen = mGlob.OpenRecordSet(objRs, "select * from tblHostMonitorNetwork where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                bl = mGlob.OpenDBConnectionEx(objConn, strDatabaseName)
                ' The table name is built as prefix, TaskName, then the suffix. With prefix P and
                ' TaskName T the query targets [PT_tblHostMonitorNetwork].
                bRecsetOpen = mGlob.OpenRecordsetEx(objConn, objRs, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorNetwork] where 1=2")
            End If

            If bl Then
                If bRecsetOpen Then

                    ' An empty instance dictionary writes nothing here, unlike the memory
                    ' fallback.
                    If lstHostNetwork.Count > 0 Then
                        ' The keys drive the rows, so a counter whose instance has no key is
                        ' dropped.
                        For Each lstHostNetworkInstanceValue In lstHostNetworkInstance
                            Dim strInstance As String = lstHostNetworkInstanceValue.Key
                            ' Category is not part of the match. One instance name reported under
                            ' two categories merges into one row, and its category column keeps
                            ' the last counter's value.
                            Dim lstNetworkCounter As List(Of AnalyzerCounter) = (From n In lstHostNetwork Where n.InstanceName = strInstance).ToList
                            If lstNetworkCounter.Count > 0 Then
                                objRs.AddNew()
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstance

                                For Each oCounter As AnalyzerCounter In lstNetworkCounter
                                    ' An unknown CounterName throws here, and rows already saved
                                    ' for earlier instances stay written.
                                    objRs(oCounter.CounterName) = oCounter.CounterValue
                                    objRs("Time Stamped Recorded") = oCounter.GeneratedDateTime
                                    objRs("Counter Category") = oCounter.CounterCategory
                                Next
                                ' Each instance row is committed before the next key is taken.
                                objRs.Update()
                            End If
                        Next
                    End If


                    ' The inner close runs only when the recordset opened. The connection close
                    ' below runs whenever the connection opened.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseRecordset(objRs, True)
                    Else
                        mGlob.CloseRecordsetEx(objRs)

                    End If

                End If


                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If


        Catch ex As Exception
            ' After logging, the method returns normally, and the caller continues as if the store
            ' succeeded.
            Call mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message(), MODULE_NAME, "StoreNetworkPerformanceCounterForHost", "")

        Finally
            ' Runs after the inner closes as well, so on a normal run each handle reaches its
            ' close helper twice.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseRecordset(objRs, True)
            Else
                mGlob.CloseRecordsetEx(objRs)

            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the storage counters in lstHostStorage, one row per key of lstHostStorageInstance,
    ''' matching on instance name alone as the network method does.
    ''' </summary>
    Private Sub StoreStoragePerformanceCounterForHost(ByVal strDatabaseName As String)
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Try

            Dim bl As Boolean = False
            Dim bRecsetOpen As Boolean = False
            ' Only the Key of each pair is read. The Value plays no part in the row.
            Dim lstHostStorageInstanceValue As KeyValuePair(Of String, String)
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                strDatabaseName = GetDBName(HostName, "DataCollector", mGlob.CurrentPath("", True))
                bl = mGlob.OpenConnection(objConn, strDatabaseName)
                ' Access uses the unprefixed table name, and the database itself is already chosen
                ' per host.
                bRecsetOpen = mGlob.OpenRecordSet(objRs, "select * from tblHostMonitorStorage where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                bl = mGlob.OpenDBConnectionEx(objConn, strDatabaseName)
                ' On SQL Server the task name is part of the table name, so each task writes to
                ' its own storage table in the named database.
                bRecsetOpen = mGlob.OpenRecordsetEx(objConn, objRs, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblHostMonitorStorage] where 1=2")
            End If

            If bl Then
                If bRecsetOpen Then
                    ' An empty instance dictionary writes nothing here, unlike the memory
                    ' fallback.
                    If lstHostStorage.Count > 0 Then
                        ' Counters whose instance is not a key here are never written.
                        For Each lstHostStorageInstanceValue In lstHostStorageInstance
                            Dim strInstance As String = lstHostStorageInstanceValue.Key
                            Dim lstStorageCounter As List(Of AnalyzerCounter) = (From n In lstHostStorage Where n.InstanceName = strInstance).ToList
                            ' Instances with no counters get no row.
                            If lstStorageCounter.Count > 0 Then
                                objRs.AddNew()
                                objRs("Domain Name") = DomainName
                                objRs("Host Name") = HostName
                                objRs("Instance Name") = strInstance

                                For Each oCounter As AnalyzerCounter In lstStorageCounter
                                    objRs(oCounter.CounterName) = oCounter.CounterValue
                                    objRs("Time Stamped Recorded") = oCounter.GeneratedDateTime
                                    objRs("Counter Category") = oCounter.CounterCategory
                                Next
                                ' Update saves the row with the last counter's timestamp and
                                ' category.
                                objRs.Update()
                            End If
                        Next
                    End If

                    ' Closes with the helper that matches the back end.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        mGlob.CloseRecordset(objRs, True)
                    Else
                        mGlob.CloseRecordsetEx(objRs)

                    End If

                End If

                ' The connection is closed after the recordset, on both back ends.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If


            End If


        Catch ex As Exception
            ' The error number is read from Err alongside the exception message.
            Call mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message(), MODULE_NAME, "StoreStoragePerformanceCounterForHost", "")

        Finally
            ' These closes run on every exit path, including after a failed open.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseRecordset(objRs, True)
            Else
                mGlob.CloseRecordsetEx(objRs)

            End If
            ' The connection is closed last, after the recordset close above.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

#End Region


End Class
