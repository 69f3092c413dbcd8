' Pulls Windows performance counters from a Hyper-V host through PowerShell's Get-Counter, sorts
' each sample into per-category in-memory lists, then writes those lists to the database and
' empties them. GetCounterFromHost runs the query, either in a plain local runspace or after
' building a credential for a remote host. For each returned sample it finds the category key by
' calling GetCounterName and hands the sample to SaveCounterValueToChartCollection. That method
' appends an AnalyzerCounter to one of the class-level lists and records unseen instance names.
' StoreAllPerformanceCounterIntoDatabase then flushes those lists, so the lists only ever hold one
' collection pass.
Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports Hyper_V_Suite_Common

Partial Public Class VMMonitor
    Inherits DataCollectionBase

    ''' <summary>
    ''' Queries the counters named in lstCounterPath on strHostName, routes every sample by matching
    ''' it against DCounterList, and stores the results under strDatabaseName. DCounterList maps a
    ''' counter category key (compared with GetCounterName's output) to a class string such as "Host
    ''' Memory" that SaveCounterValueToChartCollection switches on. Errors are logged, not thrown.
    ''' </summary>
    Private Sub GetCounterFromHost(strHostName As String, lstCounterPath As List(Of String), lstCounterInstance As List(Of CounterInstance), _
            IsLocalCredential As Boolean, strUserName As String, strPassword As String, _
             lstVM As List(Of String), DCounterList As Dictionary(Of String, String), strDatabaseName As String)

        ' Declared Nothing up front so the Finally block can release whatever the Try created.
        Dim objRunSpace As Runspace = Nothing
        Dim objPowerShell As PowerShell = Nothing

        Dim strFormattedPath As String = ""
        Dim objConnectinoapp As PSCredential

        Dim collRemoteSession As New Collection(Of PSSession)
        Dim secPassword As New System.Security.SecureString()

        Dim collCounter As New Collection(Of PSObject)
        Dim power_shell_command As PSCommand
        Dim _ps As PowerShell = Nothing

        Try
            Try

                ' The local path covers both the machine itself and hosts that should be reached
                ' with the process's own identity, so no credential is built. The remote path is
                ' taken only when the name differs and IsLocalCredential is False.
                If strHostName = System.Environment.MachineName Or IsLocalCredential Then
                    'Local Execution

                    objRunSpace = RunspaceFactory.CreateRunspace()
                    _ps = PowerShell.Create()
                    power_shell_command = New PSCommand

                    ' The runspace must be open before Invoke runs against it.
                    objRunSpace.Open()

                    ' Equivalent to Get-Counter -ComputerName host -Counter paths; the whole path
                    ' list is sent in one call, so one result object comes back per sample set.
                    power_shell_command.AddCommand("Get-Counter")
                    power_shell_command.AddParameter("ComputerName", strHostName)
                    power_shell_command.AddParameter("Counter", lstCounterPath)
                    _ps.Commands = power_shell_command
                    _ps.Runspace = objRunSpace
                    Try
                        ' A failed Invoke is only logged; collCounter then stays the empty
                        ' collection it started as, the loop below does nothing and the store step
                        ' still runs.
                        collCounter = _ps.Invoke()
                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetcounterFromHost-PowerShell Invoke")
                    End Try

                    ' Each result object carries a TimeStamp and a CounterSamples array; every
                    ' sample in the set gets that shared timestamp. The members are read
                    ' late-bound, so a missing property surfaces as an exception caught by the
                    ' outer handler.
                    For Each perf_counter_sample As PSObject In collCounter
                        Dim TimeStamp = perf_counter_sample.Properties("TimeStamp").Value
                        Dim counterSamples = perf_counter_sample.Properties("CounterSamples").Value
                        If counterSamples.Length > 0 Then
                            For Each csample As Object In counterSamples
                                ' Yields the counter object segment of the path, for example
                                ' "processor" from "\\host\processor(_total)\% processor time", or
                                ' "" when parsing fails.
                                Dim strCounterName As String = GetCounterName(csample.Path)
                                ' The first dictionary entry that matches wins; Exit For stops the
                                ' sample from being saved twice under different keys.
                                For Each CounterInDic As KeyValuePair(Of String, String) In DCounterList
                                    ' Fallback when the category could not be parsed: any key
                                    ' contained in the full path, ignoring case, counts as a
                                    ' match, so dictionary order decides between keys that both
                                    ' occur in the path.
                                    If String.IsNullOrEmpty(strCounterName) Then
                                        Dim strCounterPath As String = csample.Path
                                        If strCounterPath.ToLower.Contains(CounterInDic.Key.ToLower) Then
                                            SaveCounterValueToChartCollection(csample.Path, csample.InstanceName, csample.CookedValue, CounterInDic.Value, CounterInDic.Key, TimeStamp)
                                            Exit For
                                        End If
                                    Else
                                        ' Normal case: exact category match ignoring case, so
                                        ' "Memory" matches "memory" but not "memory cache".
                                        If String.Equals(strCounterName, CounterInDic.Key, System.StringComparison.InvariantCultureIgnoreCase) Then
                                            SaveCounterValueToChartCollection(csample.Path, csample.InstanceName, csample.CookedValue, CounterInDic.Value, CounterInDic.Key, TimeStamp)
                                            Exit For
                                        End If
                                    End If
                                Next

                            Next
                        End If
                    Next
                Else
                    ' PSCredential needs a SecureString, so the plain password is copied into one
                    ' character by character.
                    For Each c As Char In strPassword
                        secPassword.AppendChar(c)
                    Next
                    objConnectinoapp = New PSCredential(strUserName, secPassword)
                    objRunSpace = RunspaceFactory.CreateRunspace()
                    _ps = PowerShell.Create()
                    power_shell_command = New PSCommand

                    ' New-PSSession runs first with the credential, in the same runspace that
                    ' later runs Get-Counter.
                    power_shell_command.AddCommand("New-PSSession")
                    power_shell_command.AddParameter("ComputerName", strHostName)
                    power_shell_command.AddParameter("Credential", objConnectinoapp)
                    _ps.Commands = power_shell_command

                    objRunSpace.Open()

                    _ps.Runspace = objRunSpace
                    ' The typed Invoke returns the created sessions as PSSession objects; a
                    ' connection failure here throws to the inner Catch, skipping both the counter
                    ' query and the store step.
                    collRemoteSession = _ps.Invoke(Of PSSession)()
                    power_shell_command = New PSCommand
                    ' A fresh PSCommand replaces the previous one on the same PowerShell instance,
                    ' so only Get-Counter runs in this second Invoke.
                    power_shell_command.AddCommand("Get-Counter")
                    power_shell_command.AddParameter("ComputerName", strHostName)
                    power_shell_command.AddParameter("Counter", lstCounterPath)
                    _ps.Commands = power_shell_command
                    Try

                        collCounter = _ps.Invoke()
                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetcounterFromHost-PowerShell Invoke")
                    End Try
                    ' Non-terminating errors, such as one unreachable counter path, do not throw
                    ' from Invoke; they are only visible in the error stream, so each record is
                    ' logged here while any samples that did arrive are still processed.
                    If _ps.Streams.Error.Count > 0 Then
                        For Each errRecord As ErrorRecord In _ps.Streams.Error
                            Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, errRecord.Exception.Message, MODULE_NAME, "GetcounterFromHost-PowerShell Stream error")
                        Next
                    End If

                    For Each perf_counter_sample As PSObject In collCounter
                        Dim TimeStamp = perf_counter_sample.Properties("TimeStamp").Value
                        Dim counterSamples = perf_counter_sample.Properties("CounterSamples").Value
                        If counterSamples.Length > 0 Then
                            For Each csample As Object In counterSamples
                                Dim strCounterName As String = GetCounterName(csample.Path)
                                For Each CounterInDic As KeyValuePair(Of String, String) In DCounterList
                                    ' Same two-way matching as the local branch: substring search
                                    ' on the full path when no category was parsed, otherwise
                                    ' case-insensitive equality.
                                    If Hyper_V_Suite_Common.mGlob.ISEmpty(strCounterName) Then
                                        Dim strCounterPath As String = csample.Path
                                        If strCounterPath.ToLower.Contains(CounterInDic.Key.ToLower) Then
                                            SaveCounterValueToChartCollection(csample.Path, csample.InstanceName, csample.CookedValue, CounterInDic.Value, CounterInDic.Key, TimeStamp)
                                            Exit For
                                        End If
                                    Else
                                        If String.Equals(strCounterName, CounterInDic.Key, System.StringComparison.InvariantCultureIgnoreCase) Then
                                            SaveCounterValueToChartCollection(csample.Path, csample.InstanceName, csample.CookedValue, CounterInDic.Value, CounterInDic.Key, TimeStamp)
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If

                ' Runs after either branch, even when no samples arrived; that method's Finally
                ' also empties every list filled above.
                StoreAllPerformanceCounterIntoDatabase(strDatabaseName)
            Catch ex As Exception
                ' The inner handler logs with its own tag so query failures can be told apart from
                ' failures in the outer cleanup scope.
                Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetcounterFromHost-PowerShell")
            End Try

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "GetcounterFromHost")
        Finally
            ' Cleanup assumes the runspace and PowerShell objects were created; both branches
            ' create them before anything that can throw.
            objRunSpace.Close()
            objRunSpace.Dispose()
            power_shell_command = Nothing
            _ps.Dispose()
            collCounter.Clear()
            collCounter = Nothing
            collRemoteSession = Nothing
            objRunSpace = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Extracts the counter object name from a full counter path by taking the path root and
    ''' dropping any instance suffix in parentheses. Returns "" on any exception, which callers
    ''' treat as "match on the whole path instead".
    ''' </summary>
    Private Function GetCounterName(strFullCounterPath As String) As String
        Dim CounterPath As String = ""
        Dim nPos As Integer
        Dim strTempBuffer As String
        Try
            ' For a UNC-style counter path the root is "\\server\object", for example
            ' "\\host\memory" from "\\host\memory\available mbytes".
            CounterPath = System.IO.Path.GetPathRoot(strFullCounterPath)
            ' Strips the leading double backslash, leaving "host\memory".
            CounterPath = CounterPath.Replace("\\", "")
            nPos = CounterPath.IndexOf("\")
            ' Takes everything after the first backslash: IndexOf gives 4 for "host\memory", and
            ' Substring(5, 11 - 4 - 1) gives "memory".
            strTempBuffer = CounterPath.Substring(nPos + 1, CounterPath.Length - nPos - 1)
            ' Removes an instance part: "processor(_total)" becomes "processor", cut at the index
            ' of the opening parenthesis.
            If strTempBuffer.Contains("(") Then
                nPos = strTempBuffer.IndexOf("(")
                Return strTempBuffer.Substring(0, nPos)
            Else
                Return strTempBuffer
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetCounterName")
        End Try
        ' Reached only after the Catch has logged the failure.
        Return ""
    End Function

    ''' <summary>
    ''' Builds one AnalyzerCounter from a sample and appends it to the list selected by
    ''' strCounterClass. strCounterName becomes the record's CounterCategory. Unknown class strings,
    ''' and VM samples whose path names no selected VM, are dropped without a record. Instances are
    ''' remembered per category so each is recorded once per collection pass.
    ''' </summary>
    Friend Sub SaveCounterValueToChartCollection(strCounterPath As String, strInstance As String, dCounterValue As Double, strCounterClass As String, strCounterName As String, timeStamp As DateTime)
        Dim strCounter As String
        Dim nPos As Integer
        Dim bExisted As Boolean = False
        Dim objCounter As New AnalyzerCounter
        Try
            ' The counter name is the last path segment, for example "% processor time" from
            ' "\\host\processor(_total)\% processor time".
            nPos = strCounterPath.LastIndexOf("\")
            strCounter = strCounterPath.Substring(nPos + 1)
            ' Dots are removed from the name, so "avg. disk sec/read" is stored as "avg disk
            ' sec/read".
            If strCounter.Contains(".") Then
                strCounter = strCounter.Replace(".", "")
            End If
            ' String match is exact and case-sensitive, so the class values in the counter
            ' dictionary must be spelled exactly as these case labels.
            Select Case strCounterClass
                Case "Host Memory"
                    objCounter.CounterName = strCounter
                    objCounter.CounterValue = dCounterValue
                    objCounter.HostName = Me.HostName
                    objCounter.InstanceName = strInstance
                    objCounter.GeneratedDateTime = timeStamp
                    objCounter.CounterCategory = strCounterName
                    ' Host memory keeps no separate instance list; the Exit Sub below only ends
                    ' the method early.
                    lstHostMemory.Add(objCounter)

                    If Not IsNothing(strInstance) Then
                        Exit Sub
                    End If
                Case "Host Processor"
                    objCounter.CounterName = strCounter
                    objCounter.CounterValue = dCounterValue
                    objCounter.HostName = Me.HostName
                    objCounter.InstanceName = strInstance
                    objCounter.GeneratedDateTime = timeStamp
                    objCounter.CounterCategory = strCounterName
                    lstHostProcessor.Add(objCounter)

                    If Not IsNothing(strInstance) Then
                        ' Instance names are compared case-insensitively, so "_Total" and "_total"
                        ' count as one instance.
                        Dim Instances = lstHostProcessorInstance.Where(Function(item) item.InstanceName.ToLower() = strInstance.ToLower()).ToList()

                        If Instances.Count <= 0 Then
                            lstHostProcessorInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .CounterCategory = strCounterName})
                        End If
                        Exit Sub
                    End If
                Case "Host Network"
                    objCounter.CounterName = strCounter
                    objCounter.CounterValue = dCounterValue
                    objCounter.HostName = Me.HostName
                    objCounter.InstanceName = strInstance
                    objCounter.GeneratedDateTime = timeStamp
                    objCounter.CounterCategory = strCounterName
                    lstHostNetwork.Add(objCounter)

                    ' Network and storage instances go into dictionaries keyed by instance name,
                    ' with the class string as the value; ContainsKey prevents the duplicate-key
                    ' exception Add would otherwise raise.
                    If Not IsNothing(strInstance) Then
                        'Add instance to DB if not added before
                        If Not lstHostNetworkInstance.ContainsKey(strInstance) Then
                            lstHostNetworkInstance.Add(strInstance, strCounterClass)
                        End If

                        Exit Sub
                    End If
                Case "Host Storage"
                    objCounter.CounterName = strCounter
                    objCounter.CounterValue = dCounterValue
                    objCounter.HostName = Me.HostName
                    objCounter.InstanceName = strInstance
                    objCounter.GeneratedDateTime = timeStamp
                    objCounter.CounterCategory = strCounterName
                    lstHostStorage.Add(objCounter)

                    If Not IsNothing(strInstance) Then
                        'Add instance to DB if not added before
                        If Not lstHostStorageInstance.ContainsKey(strInstance) Then
                            lstHostStorageInstance.Add(strInstance, strCounterClass)
                        End If
                        Exit Sub
                    End If
                Case "VM Memory"
                    ' The VM is identified by searching the counter path for each selected VM
                    ' name, ignoring case. The first listed name found in the path is used, so
                    ' list order decides when several names occur in one path.
                    For Each vmName As String In lstSelectedVM
                        If strCounterPath.ToLower.Contains(vmName.ToLower) Then
                            objCounter.VMName = vmName
                            objCounter.CounterName = strCounter
                            objCounter.CounterValue = dCounterValue
                            objCounter.HostName = Me.HostName
                            objCounter.InstanceName = strInstance
                            objCounter.GeneratedDateTime = timeStamp
                            objCounter.CounterCategory = strCounterName
                            lstVMMemory.Add(objCounter)

                            If Not IsNothing(strInstance) Then
                                Dim Instances = lstVMMemoryInstance.Where(Function(item) item.InstanceName.ToLower() = strInstance.ToLower()).ToList()

                                If Instances.Count <= 0 Then
                                    lstVMMemoryInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .CounterCategory = strCounterName})
                                End If
                            End If

                            ' Ends after the first matching VM, so a sample is filed under one VM
                            ' only; if no name matches, the loop ends without adding anything.
                            Exit Sub
                        End If

                    Next
                Case "VM Processor"
                    For Each vmName As String In lstSelectedVM
                        If strCounterPath.ToLower.Contains(vmName.ToLower) Then
                            objCounter.VMName = vmName
                            objCounter.CounterName = strCounter
                            objCounter.CounterValue = dCounterValue
                            objCounter.HostName = Me.HostName
                            objCounter.InstanceName = strInstance
                            objCounter.GeneratedDateTime = timeStamp
                            objCounter.CounterCategory = strCounterName
                            lstVMProcessor.Add(objCounter)

                            If Not IsNothing(strInstance) Then
                                Dim Instances = lstVMProcessorInstance.Where(Function(item) item.InstanceName.ToLower() = strInstance.ToLower()).ToList()

                                If Instances.Count <= 0 Then
                                    lstVMProcessorInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .CounterCategory = strCounterName})
                                End If
                            End If
                            Exit Sub
                        End If

                    Next
                Case "VM Network"
                    For Each vmName As String In lstSelectedVM
                        If strCounterPath.ToLower.Contains(vmName.ToLower) Then
                            objCounter.VMName = vmName
                            objCounter.CounterName = strCounter
                            objCounter.CounterValue = dCounterValue
                            objCounter.HostName = Me.HostName
                            objCounter.InstanceName = strInstance
                            objCounter.GeneratedDateTime = timeStamp
                            objCounter.CounterCategory = strCounterName
                            lstVMNetwork.Add(objCounter)

                            If Not IsNothing(strInstance) Then
                                Dim Instances = lstVMNetworkInstance.Where(Function(item) item.InstanceName.ToLower() = strInstance.ToLower()).ToList()

                                If Instances.Count <= 0 Then
                                    lstVMNetworkInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .CounterCategory = strCounterName})
                                End If
                            End If
                            Exit Sub
                        End If

                    Next
                Case "VM Storage"
                    For Each vmName As String In lstSelectedVM
                        If strCounterPath.ToLower.Contains(vmName.ToLower) Then
                            objCounter.VMName = vmName
                            objCounter.CounterName = strCounter
                            objCounter.CounterValue = dCounterValue
                            objCounter.HostName = Me.HostName
                            objCounter.InstanceName = strInstance
                            objCounter.GeneratedDateTime = timeStamp
                            objCounter.CounterCategory = strCounterName
                            lstVMStorage.Add(objCounter)

                            If Not IsNothing(strInstance) Then
                                Dim Instances = lstVMStorageInstance.Where(Function(item) item.InstanceName.ToLower() = strInstance.ToLower()).ToList()

                                If Instances.Count <= 0 Then
                                    lstVMStorageInstance.Add(New Hyper_V_Suite_Common.CounterInstance With {.InstanceName = strInstance, .CounterCategory = strCounterName})
                                End If
                            End If
                            ' Leaves the VM loop instead of the method; because nothing follows
                            ' the Select, the outcome is the same as the Exit Sub used in the
                            ' other VM cases.
                            Exit For
                        End If

                    Next

            End Select

        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "SaveCounterValueToChartCollection")
        Finally

            ' Only drops this local reference; the object already added to a list stays there
            ' until the store step clears it.
            objCounter = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Writes each non-empty category list to the database through its own Store method, host
    ''' categories first and then VM categories. The Finally always empties every data and instance
    ''' list, so a failed write loses that pass's samples rather than resending them on the next
    ''' call.
    ''' </summary>
    Friend Sub StoreAllPerformanceCounterIntoDatabase(strDatabaseName As String)
        Try
            If lstHostMemory.Count > 0 Then
                StoreMemoryPerformanceCounterForHost(strDatabaseName)
            End If
            If lstHostProcessor.Count > 0 Then
                StoreProcessorPerformanceCounterForHost(strDatabaseName)
            End If
            If lstHostNetwork.Count > 0 Then
                StoreNetworkPerformanceCounterForHost(strDatabaseName)
            End If
            If lstHostStorage.Count > 0 Then
                StoreStoragePerformanceCounterForHost(strDatabaseName)
            End If
            ' VM lists are written only while some VM is selected; they can only hold records when
            ' a selected VM name matched a counter path.
            If lstSelectedVM.Count > 0 Then
                'storeing vm counters
                If lstVMMemory.Count > 0 Then
                    StoreVMMemoryPerformanceCounter(strDatabaseName)
                End If
                If lstVMProcessor.Count > 0 Then
                    StoreVMProcessorPerformanceCounter(strDatabaseName)
                End If
                If lstVMNetwork.Count > 0 Then
                    StoreVMNetworkPerformanceCounter(strDatabaseName)
                End If

                If lstVMStorage.Count > 0 Then
                    StoreVMStoragePerformanceCounter(strDatabaseName)
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "StoreAllPerformanceCounterIntoDatabase")
        Finally
            ' Clearing in Finally means each collection pass starts from empty lists even after a
            ' logged failure.
            lstHostMemory.Clear()
            lstHostMemoryInstance.Clear()

            lstHostProcessor.Clear()
            lstHostProcessorInstance.Clear()

            lstHostNetwork.Clear()
            lstHostNetworkInstance.Clear()

            lstHostStorage.Clear()
            lstHostStorageInstance.Clear()

            lstVMMemory.Clear()
            lstVMMemoryInstance.Clear()

            lstVMProcessor.Clear()
            lstVMProcessorInstance.Clear()

            lstVMNetwork.Clear()
            lstVMNetworkInstance.Clear()

            lstVMStorage.Clear()
            lstVMStorageInstance.Clear()

        End Try
    End Sub


End Class
