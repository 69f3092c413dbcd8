' Writes Hyper-V guest performance counters that are already held in memory into four database
' tables, one each for memory, processor, network and storage. Each of the four methods follows
' the same path. It opens a connection and an empty, updatable recordset on its table through
' either the Access helpers or the SQL Server helpers, chosen by
' ADConnectionManager.BackEndDatabase. It then pairs every selected VM with every known counter
' instance and adds one row for each pair that has counters. The methods read shared class state
' (lstSelectedVM, the per-resource instance and counter lists, DomainName, HostName and TaskName),
' which must be filled before they run; errors are logged rather than raised.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports OleDb
Imports System.Management
Imports System.Math
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common

Partial Public Class VMMonitor
    Inherits DataCollectionBase

    ''' <summary>
    ''' Store the VM Memory performance Data to table tblVMMonitorMemory
    ''' </summary>
    ''' <param name="strDatabaseName"></param>
    ''' <remarks></remarks>
    Private Sub StoreVMMemoryPerformanceCounter(ByVal strDatabaseName As String)

        ' Holds the counters that match the current VM, instance and category, and is rebuilt on
        ' every pass of the inner loop.
        Dim lstAnalyzerCounter As List(Of AnalyzerCounter)
        ' The connection and recordset are Object and used late bound, so the same variables serve
        ' both the Access branch and the SQL Server branch.
        Dim cnHyperV As Object = Nothing
        Dim rsHyperV As Object = Nothing
        ' Set from the open helpers' results; rows are written only when both flags are True.
        Dim bConnection = False
        Dim bRecordset = False
        Dim strVMName As String = ""
        Dim strInstanceName As String

        Try


            ' For Access the caller's strDatabaseName is discarded and the file name is derived
            ' from HostName and the current path, so the parameter only matters for SQL Server.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                strDatabaseName = GetDBName(HostName, "DataCollector", CurrentPath("", True))
                bConnection = OpenConnection(cnHyperV, strDatabaseName)
                ' The condition 1=2 matches no row, so the recordset opens empty but still exposes
                ' the table's columns for AddNew.
                bRecordset = OpenRecordSet(rsHyperV, "select * from tblVMMonitorMemory" & " where 1=2", cnHyperV, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                bConnection = OpenDBConnectionEx(cnHyperV, strDatabaseName)
                ' The SQL Server table name is the collector prefix, then TaskName, then
                ' "_tblVMMonitorMemory", so each task writes to its own table.
                bRecordset = OpenRecordsetEx(cnHyperV, rsHyperV, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblVMMonitorMemory] where 1=2")
            End If


            If bConnection Then
                If bRecordset Then
                    ' Every selected VM is paired with every memory instance, so 2 VMs and 3
                    ' instances give at most 6 rows, one per pair that has counters.
                    For Each vm In lstSelectedVM

                        ' Copied into locals because the lambda below captures strVMName and
                        ' strInstanceName by reference as the loops move on.
                        strVMName = vm
                        Dim strCounterCategory As String = ""

                        For Each vminstance In lstVMMemoryInstance
                            strInstanceName = vminstance.InstanceName
                            strCounterCategory = vminstance.CounterCategory
                            ' Only the counter side is lower-cased, so a match needs the
                            ' instance's CounterCategory to be lower case already; a counter
                            ' category "Memory" matches "memory" but not "Memory".
                            lstAnalyzerCounter = lstVMMemory.Where(Function(c) c.VMName = strVMName And c.InstanceName = strInstanceName And c.CounterCategory.ToLower = strCounterCategory).ToList


                            ' A pair with no collected counters adds nothing, so a row never holds
                            ' only the four key columns.
                            If lstAnalyzerCounter.Count > 0 Then
                                rsHyperV.AddNew()
                                rsHyperV("Domain Name") = DomainName
                                rsHyperV("Host Name") = HostName
                                rsHyperV("Instance Name") = strInstanceName
                                rsHyperV("VM Name") = strVMName

                                ' Each counter's CounterName is used as a column name, so it must
                                ' match a column in the table or the assignment throws and the
                                ' method drops to the Catch. The timestamp is rewritten on every
                                ' pass, so the row keeps the GeneratedDateTime of the last counter
                                ' in the list.
                                For Each Counter In lstAnalyzerCounter
                                    rsHyperV(Counter.CounterName) = Counter.CounterValue
                                    rsHyperV("Time Stamped Recorded") = Counter.GeneratedDateTime
                                Next
                                ' Commits one row that holds every counter for this VM and
                                ' instance together.
                                rsHyperV.Update()

                            End If

                        Next

                    Next

                End If


                ' The recordset is released with the helper that belongs to the backend that
                ' opened it.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseRecordset(rsHyperV, True)
                Else
                    CloseRecordsetEx(rsHyperV)
                End If

            End If



            ' Likewise, the connection is closed through the backend-specific helper.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If


        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller sees no failure, and any
            ' pairs not yet reached when it occurred get no row.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "StoreVMMemoryPerformanceCounter", "")
        Finally
            ' Runs after both success and failure, so the recordset and connection are released
            ' even when opening or writing a row throws.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(rsHyperV, True)
            Else
                CloseRecordsetEx(rsHyperV)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Writes the lstVMProcessor counters to the processor table, one row per selected VM and
    ''' processor instance that has counters, with the same open, match, write and close sequence as
    ''' the memory method.
    ''' </summary>
    Private Sub StoreVMProcessorPerformanceCounter(ByVal strDatabaseName As String)

        Dim lstAnalyzerCounter As List(Of AnalyzerCounter)
        Dim cnHyperV As Object = Nothing
        Dim rsHyperV As Object = Nothing
        Dim bConnection = False
        Dim bRecordset = False
        Dim strVMName As String = ""
        Dim strInstanceName As String

        Try


            ' As for memory, the Access file name comes from HostName and the parameter is ignored
            ' on this branch.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                strDatabaseName = GetDBName(HostName, "DataCollector", CurrentPath("", True))
                bConnection = OpenConnection(cnHyperV, strDatabaseName)
                bRecordset = OpenRecordSet(rsHyperV, "select * from tblVMMonitorProcessor" & " where 1=2", cnHyperV, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                bConnection = OpenDBConnectionEx(cnHyperV, strDatabaseName)
                ' Builds the SQL Server table name from the prefix, TaskName and
                ' "_tblVMMonitorProcessor".
                bRecordset = OpenRecordsetEx(cnHyperV, rsHyperV, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblVMMonitorProcessor] where 1=2")
            End If


            If bConnection Then
                If bRecordset Then
                    ' Declared outside the VM loop here, but it is reassigned for every instance
                    ' before use, so matching behaves as in the memory method.
                    Dim strCounterCategory As String = ""

                    For Each vm In lstSelectedVM

                        strVMName = vm
                        For Each vminstance In lstVMProcessorInstance
                            strInstanceName = vminstance.InstanceName
                            strCounterCategory = vminstance.CounterCategory
                            ' Filters on VM name, instance name and lower-cased category; the
                            ' instance's category must already be lower case for any counter to
                            ' match.
                            lstAnalyzerCounter = lstVMProcessor.Where(Function(c) c.VMName = strVMName And c.InstanceName = strInstanceName And c.CounterCategory.ToLower = strCounterCategory).ToList


                            If lstAnalyzerCounter.Count > 0 Then
                                rsHyperV.AddNew()
                                rsHyperV("Domain Name") = DomainName
                                rsHyperV("Host Name") = HostName
                                rsHyperV("Instance Name") = strInstanceName
                                rsHyperV("VM Name") = strVMName

                                ' Column names come from CounterName. The last counter's
                                ' GeneratedDateTime is the one stored in "Time Stamped Recorded".
                                For Each Counter In lstAnalyzerCounter
                                    rsHyperV(Counter.CounterName) = Counter.CounterValue
                                    rsHyperV("Time Stamped Recorded") = Counter.GeneratedDateTime
                                Next
                                rsHyperV.Update()

                            End If

                        Next

                    Next

                End If


                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseRecordset(rsHyperV, True)
                Else
                    CloseRecordsetEx(rsHyperV)
                End If

            End If



            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If


        Catch ex As Exception
            ' Logged under this method's name; rows already committed by Update stay in place.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "StoreVMProcessorPerformanceCounter", "")
        Finally
            ' Cleanup runs on every exit path, using the helpers that match the configured
            ' backend.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(rsHyperV, True)
            Else
                CloseRecordsetEx(rsHyperV)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the lstVMNetwork counters to the network table, one row per selected VM and network
    ''' instance that has counters, using the same sequence as the memory method.
    ''' </summary>
    Private Sub StoreVMNetworkPerformanceCounter(ByVal strDatabaseName As String)
        Dim lstAnalyzerCounter As List(Of AnalyzerCounter)
        Dim cnHyperV As Object = Nothing
        Dim rsHyperV As Object = Nothing
        Dim bConnection = False
        Dim bRecordset = False
        Dim strVMName As String = ""
        Dim strInstanceName As String

        Try


            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                ' On Access the database file is found from HostName and the current path rather
                ' than from the argument.
                strDatabaseName = GetDBName(HostName, "DataCollector", CurrentPath("", True))
                bConnection = OpenConnection(cnHyperV, strDatabaseName)
                bRecordset = OpenRecordSet(rsHyperV, "select * from tblVMMonitorNetwork" & " where 1=2", cnHyperV, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                bConnection = OpenDBConnectionEx(cnHyperV, strDatabaseName)
                ' The SQL Server table is the prefix, TaskName and "_tblVMMonitorNetwork".
                bRecordset = OpenRecordsetEx(cnHyperV, rsHyperV, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblVMMonitorNetwork] where 1=2")
            End If


            If bConnection Then
                If bRecordset Then
                    Dim strCounterCategory As String = ""

                    For Each vm In lstSelectedVM

                        strVMName = vm
                        ' Each entry in lstVMNetworkInstance supplies both the instance name and
                        ' the category used in the filter below.
                        For Each vminstance In lstVMNetworkInstance
                            strInstanceName = vminstance.InstanceName
                            strCounterCategory = vminstance.CounterCategory
                            ' Only counters whose VM, instance and lower-cased category all match
                            ' are gathered; an empty result skips the row.
                            lstAnalyzerCounter = lstVMNetwork.Where(Function(c) c.VMName = strVMName And c.InstanceName = strInstanceName And c.CounterCategory.ToLower = strCounterCategory).ToList


                            If lstAnalyzerCounter.Count > 0 Then
                                rsHyperV.AddNew()
                                rsHyperV("Domain Name") = DomainName
                                rsHyperV("Host Name") = HostName
                                rsHyperV("Instance Name") = strInstanceName
                                rsHyperV("VM Name") = strVMName

                                ' Each matching counter fills the column named by its CounterName,
                                ' and the last one's time becomes the row's timestamp.
                                For Each Counter In lstAnalyzerCounter
                                    rsHyperV(Counter.CounterName) = Counter.CounterValue
                                    rsHyperV("Time Stamped Recorded") = Counter.GeneratedDateTime
                                Next
                                rsHyperV.Update()

                            End If

                        Next

                    Next

                End If


                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseRecordset(rsHyperV, True)
                Else
                    CloseRecordsetEx(rsHyperV)
                End If


            End If


            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If


        Catch ex As Exception
            ' Errors end the loop early and are only written to the error log.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "StoreVMNetworkPerformanceCounter", "")
        Finally
            ' Cleanup runs after both success and error, releasing the recordset and the
            ' connection.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(rsHyperV, True)
            Else
                CloseRecordsetEx(rsHyperV)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Writes the lstVMStorage counters to the storage table, one row per selected VM and storage
    ''' instance that has counters, following the same sequence as the memory method.
    ''' </summary>
    Private Sub StoreVMStoragePerformanceCounter(ByVal strDatabaseName As String)
        Dim lstAnalyzerCounter As List(Of AnalyzerCounter)
        Dim cnHyperV As Object = Nothing
        Dim rsHyperV As Object = Nothing
        Dim bConnection = False
        Dim bRecordset = False
        Dim strVMName As String = ""
        Dim strInstanceName As String

        Try


            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                strDatabaseName = ""
                ' The Access branch derives the file name from HostName and replaces the passed-in
                ' name.
                strDatabaseName = GetDBName(HostName, "DataCollector", CurrentPath("", True))
                bConnection = OpenConnection(cnHyperV, strDatabaseName)
                bRecordset = OpenRecordSet(rsHyperV, "select * from tblVMMonitorStorage" & " where 1=2", cnHyperV, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                bConnection = OpenDBConnectionEx(cnHyperV, strDatabaseName)
                ' The SQL Server table is the prefix, TaskName and "_tblVMMonitorStorage".
                bRecordset = OpenRecordsetEx(cnHyperV, rsHyperV, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_tblVMMonitorStorage] where 1=2")
            End If


            If bConnection Then
                If bRecordset Then
                    Dim strCounterCategory As String = ""

                    For Each vm In lstSelectedVM

                        strVMName = vm
                        For Each vminstance In lstVMStorageInstance

                            strInstanceName = vminstance.InstanceName
                            strCounterCategory = vminstance.CounterCategory
                            ' The storage instance's category is compared as given against the
                            ' lower-cased counter category.
                            lstAnalyzerCounter = lstVMStorage.Where(Function(c) c.VMName = strVMName And c.InstanceName = strInstanceName And c.CounterCategory.ToLower = strCounterCategory).ToList

                            If lstAnalyzerCounter.Count > 0 Then
                                rsHyperV.AddNew()
                                rsHyperV("Domain Name") = DomainName
                                rsHyperV("Host Name") = HostName
                                rsHyperV("Instance Name") = strInstanceName
                                rsHyperV("VM Name") = strVMName

                                For Each Counter In lstAnalyzerCounter
                                    ' A CounterName with no matching column throws here and stops
                                    ' all remaining storage rows.
                                    rsHyperV(Counter.CounterName) = Counter.CounterValue
                                    rsHyperV("Time Stamped Recorded") = Counter.GeneratedDateTime
                                Next
                                rsHyperV.Update()

                            End If

                        Next

                    Next

                End If


                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseRecordset(rsHyperV, True)
                Else
                    CloseRecordsetEx(rsHyperV)
                End If


            End If


            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If


        Catch ex As Exception
            ' The logged method name is the literal string passed here, not one derived from the
            ' method itself.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "StoreVMStroagePerformanceCounter", "")
        Finally
            ' Cleanup runs whether or not an exception occurred, closing the recordset before the
            ' connection.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(rsHyperV, True)
            Else
                CloseRecordsetEx(rsHyperV)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(cnHyperV)
            Else
                CloseDBConnectionEx(cnHyperV)
            End If
        End Try
    End Sub


End Class
