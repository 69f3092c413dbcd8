' Reads network, time-zone, page-file and registry details from a local or remote Windows machine
' through WMI, and checks whether a machine's registry can be reached. Each WMI reader first opens
' a WMI service with WMIOpenObjectEx, runs one query or provider call, and hands results back
' through ByRef parameters while returning True or False. When an error is raised, each reader
' logs it, fills varErrorInfo with a two-element array of error number and description, and
' returns False. The three status checks wrap IsRegistryAccessAllowed and may fall back to a
' Windows connection dialog.
Imports IxtaVik
Imports System.Management



Partial Friend Module mFunctions


    ''' <summary>
    ''' Collects the DNS server search order of one IP-enabled adapter, picked by its WMI Index,
    ''' into astrIPDNSServers. iNumIPDNSServers ends as the highest index written, so -1 means no
    ''' servers were found. For example, an adapter with two DNS servers yields an array of length
    ''' two and a count of 1.
    ''' </summary>
    Public Function GetIPDNSServers(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngAdapterIndex As Integer, ByRef astrIPDNSServers() As String, ByRef iNumIPDNSServers As Short, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        On Error GoTo OpenObjectError

        Dim nErrorNum As Integer
        Dim strErrorDesc As String
        Dim objWMIService As Object = Nothing
        Dim objIPDNSServerColl As Object

        Dim iIPDNSServerIndex2 As Short
        Dim objIPDNSServer As Object

        ' Starts at -1 so the first server found raises it to 0, which is both the first array
        ' index and the signal to create the array instead of growing it.
        iNumIPDNSServers = -1

        GetIPDNSServers = False

        ' Clears whatever array the caller passed in, so stale entries from an earlier call cannot
        ' survive a call that finds nothing.
        If IsNothing(astrIPDNSServers) = False Then Erase astrIPDNSServers

        ' The WMI service is used only when WMIOpenObjectEx returns True; otherwise the function
        ' falls through to the exit label and returns False.
        If (WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) = True) Then
            ' The adapter index is joined straight into the WQL text, and only adapters with IP
            ' enabled match, so a disabled adapter yields no rows.
            objIPDNSServerColl = objWMIService.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True and Index=" & lngAdapterIndex)
            If objIPDNSServerColl IsNot Nothing Then
                If objIPDNSServerColl.Count > 0 Then
                    For Each objIPDNSServer In objIPDNSServerColl
                        ' The flag is passed by value and cannot change during the loop; a caller
                        ' that passes True stops at the first item, and the function still returns
                        ' True with an empty result.
                        If blnCancelbtnClicked = False Then
                            ' An adapter without configured DNS servers reports a null search
                            ' order, and it is skipped so LBound and UBound are not called on it.
                            If IsDBNull(objIPDNSServer.DNSServerSearchOrder) = False Then
                                For iIPDNSServerIndex2 = LBound(objIPDNSServer.DNSServerSearchOrder) To UBound(objIPDNSServer.DNSServerSearchOrder)
                                    ' Each server grows the array by exactly one slot: count 0
                                    ' runs ReDim to create bounds 0 to 0, count 1 runs ReDim
                                    ' Preserve to bounds 0 to 1, keeping the first entry.
                                    iNumIPDNSServers = iNumIPDNSServers + 1
                                    If iNumIPDNSServers = 0 Then
                                        ReDim astrIPDNSServers(iNumIPDNSServers + 1 - 1)
                                    Else
                                        ReDim Preserve astrIPDNSServers(iNumIPDNSServers + 1 - 1)
                                    End If

                                    astrIPDNSServers(iNumIPDNSServers) = objIPDNSServer.DNSServerSearchOrder(iIPDNSServerIndex2)
                                Next iIPDNSServerIndex2
                            End If
                        Else
                            Exit For
                        End If
                    Next objIPDNSServer

                    ' Success only means the query returned at least one row; the caller must
                    ' check iNumIPDNSServers to learn whether any servers were actually read.
                    GetIPDNSServers = True
                Else
                    GetIPDNSServers = False

                    ' An empty result is reported in the same two-element shape as a raised error,
                    ' with -1 as the number so callers can tell it apart from a WMI error code.
                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Adapter Configuration information available or WMI returned an error."
                End If
            End If
        End If

' Both the normal path and the error handler reach this label, so the object releases below run on
' every exit.
OpenObjectErrorExit:

        iNumIPDNSServers = iNumIPDNSServers
        GetIPDNSServers = GetIPDNSServers

        objWMIService = Nothing
        objIPDNSServerColl = Nothing

        Exit Function

' Reached through On Error GoTo for any error raised above, including a failing late-bound
' property read on a WMI object.
OpenObjectError:

        nErrorNum = Err.Number
        strErrorDesc = Err.Description

        Call SELLETOCommon.mGlob.WriteToLog(nErrorNum, strErrorDesc, "DataCom-mFunctions", "GetIPDNSServers")

        ReDim varErrorInfo(1)
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc

        GetIPDNSServers = False

        ' Resume clears the error state and jumps back to the shared exit, so the releases run and
        ' the function returns False.
        Resume OpenObjectErrorExit

    End Function


    ''' <summary>
    ''' Looks up the SettingID of the network adapter configuration with the given WMI Index and
    ''' returns it through strAdapterID. The result is True whenever the query returns rows, even if
    ''' no SettingID was set, in which case strAdapterID stays Nothing.
    ''' </summary>
    Public Function GetAdapterID(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngAdapterIndex As Integer, ByRef strAdapterID As String, ByRef varErrorInfo As Object) As Boolean

        On Error GoTo OpenObjectError

        Dim nErrorNum As Integer
        Dim strErrorDesc As String
        Dim objWMIService As Object = Nothing
        Dim objAdapterIDColl As Object

        Dim objAdapter As Object

        GetAdapterID = False

        strAdapterID = Nothing

        If (WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) = True) Then
            ' Unlike the DNS query, there is no IPEnabled filter here, so an adapter configuration
            ' is found even when IP is disabled on it.
            objAdapterIDColl = objWMIService.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE Index = " & lngAdapterIndex)
            If objAdapterIDColl IsNot Nothing Then
                If objAdapterIDColl.Count > 0 Then
                    For Each objAdapter In objAdapterIDColl
                        ' Each matching row overwrites strAdapterID, so when several rows match,
                        ' the last one with a non-null SettingID is the value returned.
                        If IsDBNull(objAdapter.SettingID) = False Then strAdapterID = CStr(objAdapter.SettingID)
                    Next objAdapter

                    GetAdapterID = True
                Else
                    GetAdapterID = False

                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Adapter Configuration information available or WMI returned an error."
                End If
            End If
        End If

OpenObjectErrorExit:


        GetAdapterID = GetAdapterID

        objWMIService = Nothing
        objAdapterIDColl = Nothing
        objAdapter = Nothing

        Exit Function

OpenObjectError:

        nErrorNum = Err.Number
        strErrorDesc = Err.Description

        Call SELLETOCommon.mGlob.WriteToLog(nErrorNum, strErrorDesc, "DataCom-mFunctions", "GetAdapterID")

        ReDim varErrorInfo(1)
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc

        GetAdapterID = False

        Resume OpenObjectErrorExit

    End Function


    ''' <summary>
    ''' Reads the Caption of the machine's Win32_TimeZone instance into strTimeZone. If several
    ''' instances come back, the last non-null Caption wins; with none, strTimeZone stays Nothing
    ''' and varErrorInfo carries -1 and a message.
    ''' </summary>
    Public Function GetTimeZoneInfo(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strTimeZone As String, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        On Error GoTo OpenObjectError

        Dim nErrorNum As Integer
        Dim strErrorDesc As String
        Dim objWMIService As Object = Nothing
        Dim objWMITimeZoneColl As Object

        Const strClassName As String = "Win32_TimeZone"
        Dim objWMITimeZone As Object

        GetTimeZoneInfo = False

        strTimeZone = Nothing

        If (WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) = True) Then
            objWMITimeZoneColl = objWMIService.ExecQuery("SELECT * FROM " & strClassName)
            If objWMITimeZoneColl IsNot Nothing Then
                If objWMITimeZoneColl.Count > 0 Then
                    For Each objWMITimeZone In objWMITimeZoneColl
                        If blnCancelbtnClicked = False Then
                            ' A null Caption leaves the value from an earlier row, or Nothing, in
                            ' place.
                            If IsDBNull(objWMITimeZone.Caption) = False Then strTimeZone = objWMITimeZone.Caption
                        Else
                            Exit For
                        End If
                    Next objWMITimeZone

                    GetTimeZoneInfo = True
                Else
                    GetTimeZoneInfo = False

                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Time Zone information available or WMI returned an error."
                End If
            End If
        End If

OpenObjectErrorExit:


        GetTimeZoneInfo = GetTimeZoneInfo

        objWMIService = Nothing
        objWMITimeZoneColl = Nothing

        Exit Function

OpenObjectError:

        nErrorNum = Err.Number
        strErrorDesc = Err.Description

        Call SELLETOCommon.mGlob.WriteToLog(nErrorNum, strErrorDesc, "DataCom-mFunctions", "GetTimeZoneInfo")

        ReDim varErrorInfo(1)
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc

        GetTimeZoneInfo = False

        Resume OpenObjectErrorExit

    End Function


    ''' <summary>
    ''' Lists the Name of every Win32_PageFile instance into astrPageFileLocations, growing the
    ''' array one slot per file in the same way as the DNS reader. iNumPageFileLocations holds the
    ''' last index used, so -1 means no named page file was returned.
    ''' </summary>
    Public Function GetPageFileLocations(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef astrPageFileLocations() As String, ByRef iNumPageFileLocations As Short, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean
        On Error GoTo OpenObjectError

        Dim nErrorNum As Integer
        Dim strErrorDesc As String
        Dim objWMIService As Object = Nothing
        Dim objPageFileColl As Object

        Const strClassName As String = "Win32_PageFile"
        Dim objPageFile As Object

        iNumPageFileLocations = -1

        GetPageFileLocations = False

        If IsNothing(astrPageFileLocations) = False Then Erase astrPageFileLocations

        If (WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) = True) Then
            objPageFileColl = objWMIService.ExecQuery("SELECT * FROM " & strClassName)
            If objPageFileColl IsNot Nothing Then
                If objPageFileColl.Count > 0 Then
                    For Each objPageFile In objPageFileColl
                        If blnCancelbtnClicked = False Then
                            ' Rows with a null Name are skipped without using an index, so the
                            ' array stays dense and its upper bound always equals the count.
                            If IsDBNull(objPageFile.Name) = False Then
                                iNumPageFileLocations = iNumPageFileLocations + 1
                                If iNumPageFileLocations = 0 Then
                                    ReDim astrPageFileLocations(iNumPageFileLocations + 1 - 1)
                                Else
                                    ReDim Preserve astrPageFileLocations(iNumPageFileLocations + 1 - 1)
                                End If

                                astrPageFileLocations(iNumPageFileLocations) = objPageFile.Name
                            End If
                        Else
                            Exit For
                        End If
                    Next objPageFile

                    GetPageFileLocations = True
                Else
                    GetPageFileLocations = False

                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Page File information available or WMI returned an error."
                End If
            End If
        End If

OpenObjectErrorExit:

        GetPageFileLocations = GetPageFileLocations


        objWMIService = Nothing
        objPageFileColl = Nothing

        Exit Function

OpenObjectError:

        nErrorNum = Err.Number
        strErrorDesc = Err.Description

        Call SELLETOCommon.mGlob.WriteToLog(nErrorNum, strErrorDesc, "DataCom-mFunctions", "GetPageFileLocations")

        ReDim varErrorInfo(1)
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc

        GetPageFileLocations = False

        Resume OpenObjectErrorExit

    End Function


    ''' <summary>
    ''' Same flow as GetPageFileLocations, but it queries Win32_PageFileUsage instead of
    ''' Win32_PageFile. The caller decides which of the two to use for a given target.
    ''' </summary>
    Public Function GetPageFileLocations_ForOtherPlatforms(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef astrPageFileLocations() As String, ByRef iNumPageFileLocations As Short, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        On Error GoTo OpenObjectError

        Dim nErrorNum As Integer
        Dim strErrorDesc As String
        Dim objWMIService As Object = Nothing
        Dim objPageFileColl As Object

        Const strClassName As String = "Win32_PageFileUsage"
        Dim objPageFile As Object

        iNumPageFileLocations = -1

        GetPageFileLocations_ForOtherPlatforms = False

        If IsNothing(astrPageFileLocations) = False Then Erase astrPageFileLocations

        If (WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) = True) Then
            objPageFileColl = objWMIService.ExecQuery("SELECT * FROM " & strClassName)
            If objPageFileColl IsNot Nothing Then
                If objPageFileColl.Count > 0 Then
                    For Each objPageFile In objPageFileColl
                        If blnCancelbtnClicked = False Then
                            If IsDBNull(objPageFile.Name) = False Then
                                iNumPageFileLocations = iNumPageFileLocations + 1
                                If iNumPageFileLocations = 0 Then
                                    ReDim astrPageFileLocations(iNumPageFileLocations + 1 - 1)
                                Else
                                    ReDim Preserve astrPageFileLocations(iNumPageFileLocations + 1 - 1)
                                End If

                                ' A row is counted when its Name is not null, and the value stored
                                ' is the row's Caption property.
                                astrPageFileLocations(iNumPageFileLocations) = objPageFile.Caption
                            End If
                        Else
                            Exit For
                        End If
                    Next objPageFile

                    GetPageFileLocations_ForOtherPlatforms = True
                Else
                    GetPageFileLocations_ForOtherPlatforms = False

                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Page File information available or WMI returned an error."
                End If
            End If
        End If

OpenObjectErrorExit:


        GetPageFileLocations_ForOtherPlatforms = GetPageFileLocations_ForOtherPlatforms

        objWMIService = Nothing
        objPageFileColl = Nothing

        Exit Function

OpenObjectError:

        nErrorNum = Err.Number
        strErrorDesc = Err.Description

        Call SELLETOCommon.mGlob.WriteToLog(nErrorNum, strErrorDesc, "DataCom-mFunctions", "GetPageFileLocations_ForOtherPlatforms")

        ReDim varErrorInfo(1)
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc

        GetPageFileLocations_ForOtherPlatforms = False

        Resume OpenObjectErrorExit

    End Function


    ''' <summary>
    ''' Reads one string value from the target's registry through the WMI StdRegProv provider and
    ''' returns it in strValueNameData. lngDefaultKeyHandle is the hive handle that StdRegProv
    ''' expects, strSubKeyName the key path and strValueName the value to read.
    ''' </summary>
    Public Function GetRegistryValueName(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngDefaultKeyHandle As Integer, ByVal strSubKeyName As String, ByVal strValueName As String, ByRef strValueNameData As String, ByRef varErrorInfo As Object) As Boolean

        On Error GoTo OpenObjectError

        Dim nErrorNum As Integer
        Dim strErrorDesc As String
        Dim nRet As Integer

        Dim objWMIService As Object = Nothing
        Dim objWMIServiceRegistryProvider As Object
        Dim strValueNameData_ As String = ""

        GetRegistryValueName = False

        strValueNameData = Nothing

        ' StdRegProv is opened from the root\default namespace rather than root\cimv2, which the
        ' other readers use.
        If (WMIOpenObjectEx(strTargetHostName, "root\default", strUserName, strPassword, objWMIService, varErrorInfo) = True) Then
            objWMIServiceRegistryProvider = objWMIService.Get("StdRegProv")
            ' The value comes back through the provider's output parameter into the local string,
            ' and strValueNameData is set only when the call succeeds.
            nRet = objWMIServiceRegistryProvider.GetStringValue(lngDefaultKeyHandle, strSubKeyName, strValueName, strValueNameData_)
            ' StdRegProv returns 0 on success; any other code is passed to the caller as the first
            ' element of varErrorInfo, with strValueNameData left as Nothing.
            If nRet = 0 Then
                strValueNameData = strValueNameData_

                GetRegistryValueName = True
            Else
                ReDim varErrorInfo(1)
                varErrorInfo(0) = nRet
                varErrorInfo(1) = "Unable to read registry key: " & strSubKeyName
            End If
        End If

OpenObjectErrorExit:

        GetRegistryValueName = GetRegistryValueName


        objWMIServiceRegistryProvider = Nothing
        objWMIService = Nothing

        Exit Function

OpenObjectError:

        nErrorNum = Err.Number
        strErrorDesc = Err.Description

        Call SELLETOCommon.mGlob.WriteToLog(nErrorNum, strErrorDesc, "DataCom-mFunctions", "GetRegistryValueName")

        ReDim varErrorInfo(1)
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc

        GetRegistryValueName = False

        Resume OpenObjectErrorExit

    End Function

    ''' <summary>
    ''' Returns True when the registry on servername can be reached. When ispowerexport is False and
    ''' the first check fails, a Windows connection dialog is shown with handle 0, and its result
    ''' decides the outcome; when ispowerexport is True, only the registry check is made and no
    ''' dialog appears.
    ''' </summary>
    Public Function Checkconenctionstatus(ByVal servername As String, ByVal ispowerexport As Boolean) As Boolean
        Dim testredisterystatus As Boolean = False

        Try
            If ispowerexport = False Then
                ' Exit Try on success skips the dialog branch and goes straight to the Return with
                ' True.
                If IsRegistryAccessAllowed(servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    testredisterystatus = True
                    Exit Try
                Else
                    ' The dialog gives the user a chance to supply a connection to the server;
                    ' returning True here is trusted without a second registry check.
                    If IxtaVik.Connectivity.ShowWindowsConnectionDialog(0, servername) = True Then
                        testredisterystatus = True
                    Else
                        testredisterystatus = False
                    End If

                End If
            Else
                If IsRegistryAccessAllowed(servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    testredisterystatus = True
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged and the function returns False, since the flag is still at
            ' its initial value or was never set to True.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "Checkconenctionstatus")
        End Try
        Return testredisterystatus
    End Function

    ''' <summary>
    ''' Same logic as Checkconenctionstatus, but the flag is a string and the sense is reversed: the
    ''' dialog fallback runs when ispowerexport equals "Y", while any other value, including
    ''' Nothing, gets only the registry check.
    ''' </summary>
    Public Function CheckSessionStatus(ByVal servername As String, ByVal ispowerexport As String) As Boolean
        Dim testredisterystatus As Boolean = False

        Try
            If ispowerexport = "Y" Then
                If IsRegistryAccessAllowed(servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    testredisterystatus = True
                    Exit Try
                Else
                    If IxtaVik.Connectivity.ShowWindowsConnectionDialog(0, servername) = True Then
                        testredisterystatus = True
                    Else
                        testredisterystatus = False
                    End If

                End If
            Else
                If IsRegistryAccessAllowed(servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    testredisterystatus = True
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "CheckSessionStatus")
        End Try
        Return testredisterystatus
    End Function

    ''' <summary>
    ''' Same as CheckSessionStatus, except that the caller's handle is passed to the connection
    ''' dialog instead of 0.
    ''' </summary>
    Public Function CheckSessionStatusWithHandle(ByVal handle As Integer, ByVal servername As String, ByVal ispowerexport As String) As Boolean
        Dim testredisterystatus As Boolean = False

        Try
            If ispowerexport = "Y" Then
                If IsRegistryAccessAllowed(servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    testredisterystatus = True
                    Exit Try
                Else
                    ' The only difference from CheckSessionStatus is this handle argument, which
                    ' the dialog call receives in place of 0.
                    If IxtaVik.Connectivity.ShowWindowsConnectionDialog(handle, servername) = True Then
                        testredisterystatus = True
                    Else
                        testredisterystatus = False
                    End If

                End If
            Else
                If IsRegistryAccessAllowed(servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    testredisterystatus = True
                End If
            End If
        Catch ex As Exception
            ' The log entry uses its own method name here, so failures from this overload can be
            ' told apart from those of CheckSessionStatus.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "CheckSessionStatus_WithHandle")
        End Try
        Return testredisterystatus

    End Function

End Module

