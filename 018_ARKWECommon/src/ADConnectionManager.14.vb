' Queries Active Directory for computer accounts split into domain controllers, workstations and
' servers, checks through WMI whether a host reports a workgroup role, and pings a single host.
' EnumerateComputersFromDomain resolves a domain controller name with mGlob.GetPDCName and passes
' it to FindObjectsFromAD with up to three LDAP filters. It then walks each returned name list in
' parallel, adding names to one shared dictionary under a lock. While it works it posts status
' text through the shared processupdater, switching to its UI control's thread when that is
' required. The shared isCancelled flag is read before the searches and again for each name.
' Errors are logged with WriteToLog and not rethrown, so callers get whatever was collected,
' possibly an empty dictionary, rather than an exception.
Imports System.Windows.Forms

Partial Public Class ADConnectionManager


    ''' <summary>
    ''' Returns a dictionary keyed by computer name whose value is "DC", "WorkStation" or "Server",
    ''' depending on which search found the name. The DC, Servers and Computers flags choose which
    ''' of the three LDAP searches run. Names from the server search are added only if they answer a
    ''' ping; DC and workstation names are added without any network check.
    ''' </summary>
    Public Shared Function EnumerateComputersFromDomain(strDomainName As String, UserName As String, Password As String, IsLocalBinding As Boolean, DC As Boolean, Servers As Boolean, Computers As Boolean) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        ' The three arrays stay Nothing unless their search runs and succeeds, and the loops below
        ' skip any array that is Nothing. opt caps how many names are handled at once.
        Dim DCcomputers As String() = Nothing, servercomputers As String() = Nothing, WorkStationcomputers As String() = Nothing, opt As New ParallelOptions
        Dim domainControllerName As String = String.Empty
        ' A single local captured by every marshalled lambda below; each branch points it at
        ' processupdater before queuing the call, so the UI-thread code always reports through the
        ' shared updater.
        Dim updaterui As Pelvera.Windows.Application.UI.ProcessStatusUpdater = Nothing
        Try
            ' Same three-way pattern used for every status message in this method: marshal to the
            ' UI control's thread when InvokeRequired, otherwise call the updater directly on the
            ' current thread.
            If Not IsNothing(processupdater.UpdaterUI) Then
                If processupdater.UpdaterUI.InvokeRequired Then
                    updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                    updaterui = processupdater
                    ' Invoke is synchronous, so this first message is shown before the domain
                    ' controller lookup starts; every later update uses BeginInvoke and does not
                    ' wait.
                    processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                          updaterui.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strDomainName)
                                                                      End Sub))
                Else
                    processupdater.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strDomainName)
                End If
            Else
                processupdater.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strDomainName)
            End If
            ' The name returned here is used as the LDAP server for all searches; the branches
            ' below strip backslash pairs from it before use.
            domainControllerName = ARKWECommon.mGlob.GetPDCName(strDomainName, Nothing, Nothing, Nothing)

            ' If cancellation was requested during the lookup, no search or loop runs and the
            ' empty dictionary is returned.
            If Not isCancelled Then
                ' With non-local binding the supplied credentials are used, and nothing is
                ' searched unless a controller name was found. Local binding passes empty
                ' credentials and searches even when the name is empty.
                If IsLocalBinding = False Then
                    If Not String.IsNullOrEmpty(domainControllerName) Then
                        If Not String.IsNullOrEmpty(domainControllerName) Then
                            ' For example "\\DC01 " becomes "DC01". Replace removes every "\\"
                            ' pair in the string, not only a leading one, and Trim drops
                            ' surrounding spaces.
                            domainControllerName = domainControllerName.Replace("\\", "").Trim
                        End If

                        ' The three searches share one Try, so if one throws, the searches after
                        ' it are skipped. Arrays already filled are kept and still enumerated
                        ' below.
                        Try
                            If DC Then
                                ' Uses the LDAP bitwise-AND matching rule to select computer
                                ' accounts whose userAccountControl has the bit AD sets on domain
                                ' controller accounts.
                                DCcomputers = FindObjectsFromAD(domainControllerName, UserName, Password, "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))")
                            End If
                            If Computers Then
                                ' Workstations are computers whose operatingSystem does not
                                ' contain "server" and that lack the domain controller bit. The
                                ' server filter below is the complement on operatingSystem, so a
                                ' given account falls under at most one of the three filters.
                                WorkStationcomputers = FindObjectsFromAD(domainControllerName, UserName, Password, "(&(objectCategory=computer)(!(operatingSystem=*server*))(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                            End If
                            If Servers Then
                                servercomputers = FindObjectsFromAD(domainControllerName, UserName, Password, "(&(objectCategory=computer)(operatingSystem=*server*)(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                            End If
                        Catch ex2 As Exception
                            ' Err.Number and Err.Description here describe the exception that
                            ' ended the search block.
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Get DomianControllers for: " & domainControllerName)
                        End Try

                    End If
                Else
                    If Not String.IsNullOrEmpty(domainControllerName) Then
                        domainControllerName = domainControllerName.Replace("\\", "").Trim
                    End If

                    ' Mirrors the credentialed branch above, but with empty user name and
                    ' password, so FindObjectsFromAD receives no explicit credentials.
                    Try
                        If DC Then
                            DCcomputers = FindObjectsFromAD(domainControllerName, "", "", "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))")
                        End If
                        If Computers Then
                            WorkStationcomputers = FindObjectsFromAD(domainControllerName, "", "", "(&(objectCategory=computer)(!(operatingSystem=*server*))(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                        End If
                        If Servers Then
                            servercomputers = FindObjectsFromAD(domainControllerName, "", "", "(&(objectCategory=computer)(operatingSystem=*server*)(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                        End If
                    Catch ex1 As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Get DomianControllers for: " & domainControllerName)
                    End Try

                End If

                ' For example, on an 8-core machine up to 8 names are processed at once. The three
                ' ForEach calls below run one after another, and each blocks until its whole list
                ' is done.
                opt.MaxDegreeOfParallelism = Environment.ProcessorCount


                If Not (DCcomputers Is Nothing) Then
                    System.Threading.Tasks.Parallel.ForEach(DCcomputers, opt,
                            Sub(strDC)
                                ' Cancellation is checked per name. Once set, the remaining
                                ' iterations still run but do nothing, so the loop ends quickly
                                ' without adding more entries.
                                If Not isCancelled Then
                                    Try

                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ' BeginInvoke queues the update and returns at once.
                                                ' Messages from parallel workers may reach the UI
                                                ' after the name is added and in any order between
                                                ' workers.
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Enumerating servers....")
                                                                                                                          updaterui.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                        End If

                                        ' Dictionary is not thread-safe, so every Add from the
                                        ' parallel workers is serialized on the result object
                                        ' itself. A name that is already present makes Add throw
                                        ' ArgumentException; that goes to the Catch below, and the
                                        ' first entry is kept.
                                        SyncLock result
                                            result.Add(strDC, "DC")
                                        End SyncLock
                                        ' "Loading computers..." is posted after each successful
                                        ' Add. The Catch posts it as well, so the sequence of
                                        ' status text is the same whether or not the item failed.
                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                        End If

                                    Catch ex As Exception
                                        ' Logs the failing name with the domain as context and
                                        ' continues with the next name; the exception does not
                                        ' leave the parallel loop.
                                        WriteToLog(Err.Number, "Quotes" & strDC & "Quotes is skiped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersFromDomain for domain=" & strDomainName)
                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                        End If
                                    End Try
                                End If
                            End Sub)
                End If

                ' Workstation names are added without any reachability test, unlike servers below.
                If Not (WorkStationcomputers Is Nothing) Then
                    System.Threading.Tasks.Parallel.ForEach(WorkStationcomputers, opt,
                            Sub(strWorkstation)
                                If Not isCancelled Then
                                    Try

                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Enumerating servers....")
                                                                                                                          updaterui.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                        End If

                                        SyncLock result
                                            ' Tagged "WorkStation"; the value strings differ per
                                            ' search and are the only way callers can tell the
                                            ' categories apart.
                                            result.Add(strWorkstation, "WorkStation")
                                        End SyncLock
                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                        End If

                                    Catch ex As Exception
                                        ' Same handling as for domain controllers: log the name,
                                        ' post the usual status text, and keep going.
                                        WriteToLog(Err.Number, "Quotes" & strWorkstation & "Quotes is skiped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersFromDomain for domain=" & strDomainName)
                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                        End If
                                    End Try
                                End If
                            End Sub)
                End If

                ' Server names are filtered by reachability, so the result can hold fewer servers
                ' than the search returned.
                If Not (servercomputers Is Nothing) Then
                    System.Threading.Tasks.Parallel.ForEach(servercomputers, opt,
                            Sub(strserver)
                                If Not isCancelled Then
                                    Dim replystatus As Long
                                    Try

                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Enumerating servers....")
                                                                                                                          updaterui.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)
                                        End If

                                        ' My.Computer.Network.Ping returns False when no reply
                                        ' arrives; only hosts that answer are added. Errors such
                                        ' as a name that cannot be resolved throw and go to the
                                        ' Catch.
                                        If My.Computer.Network.Ping(strserver) = True Then
                                            SyncLock result
                                                result.Add(strserver, "Server")
                                            End SyncLock
                                            replystatus += 1
                                            If Not IsNothing(processupdater.UpdaterUI) Then
                                                If processupdater.UpdaterUI.InvokeRequired Then
                                                    updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                    updaterui = ADConnectionManager.processupdater
                                                    ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                              updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                          End Sub))
                                                Else
                                                    ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                                End If
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If

                                        Else
                                            ' An unreachable server is left out of the result. It
                                            ' still gets the same status message as one that
                                            ' answered.
                                            replystatus += 1
                                            If Not IsNothing(processupdater.UpdaterUI) Then
                                                If processupdater.UpdaterUI.InvokeRequired Then
                                                    updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                    updaterui = ADConnectionManager.processupdater
                                                    ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                              updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                          End Sub))
                                                Else
                                                    ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                                End If
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' A ping or Add failure for one server is logged and
                                        ' skipped without affecting the other workers.
                                        WriteToLog(Err.Number, "Quotes" & strserver & "Quotes is skiped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersFromDomain for domain=" & strDomainName)
                                        replystatus += 1
                                        If Not IsNothing(processupdater.UpdaterUI) Then
                                            If processupdater.UpdaterUI.InvokeRequired Then
                                                updaterui = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                                updaterui = ADConnectionManager.processupdater
                                                ADConnectionManager.processupdater.UpdaterUI.BeginInvoke(New MethodInvoker(Sub()
                                                                                                                          updaterui.OnProcessStatusUpdate("Loading computers...")
                                                                                                                      End Sub))
                                            Else
                                                ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                            End If
                                        Else
                                            ADConnectionManager.processupdater.OnProcessStatusUpdate("Loading computers...")
                                        End If
                                    End Try
                                End If
                            End Sub)
                End If
            End If

        Catch ex As Exception
            ' Any error outside the per-name handlers lands here. Entries added before the failure
            ' stay in result and are still returned.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateComputersFromDomain for domain=" & strDomainName)
        Finally
            ' Only the local name arrays are cleared; result is returned as built.
            DCcomputers = Nothing
            servercomputers = Nothing
            WorkStationcomputers = Nothing

        End Try

        ' Empty when nothing was found, every search failed, no category flag was set, or
        ' cancellation came before the searches.
        Return result
    End Function

    ''' <summary>
    ''' Connects to root\cimv2 on the host and reads DomainRole from the first Win32_ComputerSystem
    ''' instance. It returns True for roles 0 and 1 and then sets strForestName to the Workgroup
    ''' property. Any other role, or any connection or query error, returns False and leaves
    ''' strForestName unchanged.
    ''' </summary>
    Public Shared Function IsWorkGroupMachine(strHostName As String, strUserName As String, strPassword As String, ByRef strForestName As String) As Boolean

        Dim blnIsWorkGroupMachine As Boolean
        Dim scope As System.Management.ManagementScope = Nothing
        Try
            Dim pth As System.Management.ManagementPath = Nothing

            ' Packet privacy and impersonation are set on the options, but these options,
            ' including the credentials, are applied only to the remote scope.
            Dim op As New System.Management.ConnectionOptions
            op.Username = strUserName
            op.Password = strPassword
            op.EnablePrivileges = True
            op.Authentication = System.Management.AuthenticationLevel.PacketPrivacy
            op.Impersonation = System.Management.ImpersonationLevel.Impersonate

            ' WMI rejects explicit credentials on local connections, so a host equal to
            ' MachineName gets a plain local scope without op. Another form of the local name,
            ' such as an IP address or a fully qualified name, takes the remote path with
            ' credentials.
            If strHostName = Environment.MachineName Then
                scope = New System.Management.ManagementScope("root\cimv2")
            Else
                pth = New System.Management.ManagementPath("\\" & strHostName & "\root\cimv2")
                scope = New System.Management.ManagementScope(pth, op)
            End If

            ' Connect throws when the host cannot be reached or access is denied. The Catch then
            ' returns False, so the caller cannot tell a failure apart from a non-workgroup role.
            scope.Connect()

            Dim query As New System.Management.ObjectQuery("SELECT * FROM Win32_ComputerSystem")

            Using ser As New System.Management.ManagementObjectSearcher(scope, query)

                Using rs As System.Management.ManagementObjectCollection = ser.Get()

                    For Each mo As System.Management.ManagementObject In rs
                        ' In Win32_ComputerSystem, DomainRole 0 and 1 are the workstation roles,
                        ' standalone and member. Roles 2 to 5 cover servers and domain controllers
                        ' and return False. Or evaluates both comparisons.
                        If mo("DomainRole") = 0 Or mo("DomainRole") = 1 Then
                            strForestName = mo("Workgroup")
                            blnIsWorkGroupMachine = True
                        Else
                            blnIsWorkGroupMachine = False
                        End If
                        ' Only the first returned instance is examined.
                        Exit For

                    Next
                End Using
            End Using

        Catch ex As Exception
            ' Errors during the connection or the query make the method return False.
            blnIsWorkGroupMachine = False
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "IsWorkGroup")

        End Try

        Return blnIsWorkGroupMachine
    End Function

    ''' <summary>
    ''' Sends one ICMP echo with a 2000 ms timeout and the Don't Fragment flag set. It returns True
    ''' only for IPStatus.Success and copies the reply status into replyStatus, so callers can tell
    ''' a timeout from other outcomes.
    ''' </summary>
    Public Shared Function IsHostPinging(strHostName As String, ByRef replyStatus As Long) As Boolean
        Dim blnIsHostPinging As Boolean = False
        Dim options As System.Net.NetworkInformation.PingOptions
        Dim pingClass As System.Net.NetworkInformation.Ping
        Dim buffer As Byte()

        pingClass = New System.Net.NetworkInformation.Ping()
        options = New System.Net.NetworkInformation.PingOptions()

        ' The payload is the 11 ASCII bytes of "Data Buffer"; with Don't Fragment set, an echo
        ' that would need fragmenting on the path fails instead of being split.
        buffer = System.Text.Encoding.ASCII.GetBytes("Data Buffer")
        Dim reply As System.Net.NetworkInformation.PingReply = Nothing
        Try
            options.DontFragment = True
            ' Send blocks the calling thread for up to 2000 ms when the host does not answer.
            reply = pingClass.Send(strHostName, 2000, buffer, options)

            If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                blnIsHostPinging = True
            End If

            ' Set for every reply, for example TimedOut when no answer arrives in 2000 ms. If Send
            ' throws, for instance because the name cannot be resolved, replyStatus keeps the
            ' caller's value and the method returns False.
            replyStatus = reply.Status
        Catch ex As Exception
            WriteToLog(Err.Number, strHostName & Space(3) & Err.Description, MODULE_NAME, "IsHostPinging")
        Finally
            ' The Ping instance is disposed whether or not Send succeeded.
            pingClass.Dispose()
            pingClass = Nothing
            options = Nothing
        End Try

        Return blnIsHostPinging
    End Function

End Class
