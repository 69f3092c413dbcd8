' Gathers hardware and network details from a remote Windows computer, mostly through WMI queries
' on root\cimv2 and partly through the NetServerGetInfo network API. Each WMI function follows the
' same pattern. It resets its ByRef output arrays and opens the WMI service through
' WMIOpenObjectEx with the given credentials. It then runs one query and grows the arrays by one
' slot per item, reporting the highest filled index through a count parameter that stays -1 when
' nothing was read. Failures are logged with WriteToLog and returned in varErrorInfo as a
' two-element array of number and description. The adapter Index values from
' GetAdapterInfoOfComputer are the input GetIPSubnetMasks and GetIPDefaultGateways need to query
' one adapter at a time.
Imports IxtaVik
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports ARKWECommon

Imports System.Management

Partial Module mFunctions

    ''' <summary>
    ''' Returns True once the Win32_DiskDrive query yields at least one item. It fills three
    ''' parallel arrays so that index i of each describes the same disk. Callers should read
    ''' iNumDisks as the last valid index, not as a count: three disks give 2, and none give -1.
    ''' </summary>
    Public Function GetDiskInfoOfComputer(ByVal strTargetHostName As String, ByVal strUserName As String, _
                                       ByVal strPassword As String, ByRef astrDisks() As String, _
                                       ByRef aiNumberOfDiskPartitions() As Short, ByRef adblDiskCapacity() As Double, _
                                       ByRef iNumDisks As Short, ByRef varErrorInfo As Object, _
                                       Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        ' Unstructured handling sends any unexpected runtime error to ERROR_TRAP. From there it
        ' resumes at EXIT_FUNCTION, so iNumDisks is still written on the failure path.
        On Error GoTo ERROR_TRAP

        Dim lngErrNum As Integer
        Dim strErrDesc As String

        Dim iCount As Short

        Dim objWMIService As Object = Nothing 'WMI Service Object
        Dim objItems As Object 'Object representing a collection of WMI objects. 
        Dim objItem As Object 'Object representing one of the items from the collection of items.

        ' Both start at -1 so the first increment in the loop produces index 0.
        iNumDisks = -1
        iCount = -1

        ' Clears arrays left over from an earlier call, so a failed or empty query cannot hand
        ' back stale disk entries.
        If Not IsNothing(astrDisks) Then
            astrDisks = Nothing
        End If

        If Not IsNothing(adblDiskCapacity) Then
            adblDiskCapacity = Nothing
        End If

        If Not IsNothing(aiNumberOfDiskPartitions) Then
            aiNumberOfDiskPartitions = Nothing
        End If

        GetDiskInfoOfComputer = False

        ' When the connection fails, the function returns False and varErrorInfo keeps whatever
        ' WMIOpenObjectEx placed in it.
        If WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, _
                           varErrorInfo) Then

            objItems = objWMIService.ExecQuery("SELECT * FROM Win32_DiskDrive")

            If Not IsNothing(objItems) Then
                If objItems.Count > 0 Then
                    For Each objItem In objItems

                        ' The flag is passed ByVal and read only here, so its value at call time
                        ' decides the whole run. False lets every drive be read, and True stops at
                        ' the first item with empty arrays yet still returns True.
                        If blnCancelbtnClicked = False Then

                            iCount = iCount + 1

                            ' The first item needs a plain ReDim because the arrays were set to
                            ' Nothing above. Later items use ReDim Preserve to keep earlier
                            ' entries while adding one slot.
                            If iCount = 0 Then

                                ReDim astrDisks(iCount)
                                ReDim adblDiskCapacity(iCount)
                                ReDim aiNumberOfDiskPartitions(iCount)

                            Else
                                ReDim Preserve astrDisks(iCount)
                                ReDim Preserve adblDiskCapacity(iCount)
                                ReDim Preserve aiNumberOfDiskPartitions(iCount)
                            End If

                            '----------------------------------------------------------------
                            'Disk Unit
                            '----------------------------------------------------------------
                            Err.Clear()
                            ' Each property is checked for DBNull before assignment, so a missing
                            ' value leaves that slot at its default: Nothing for the caption, 0
                            ' for partitions and capacity.
                            If Not IsDBNull(objItem.Caption) Then

                                astrDisks(iCount) = objItem.Caption
                            End If

                            If Err.Number <> 0 Then
                                Call WriteToLog(Err.Number, Err.Description, _
                                 "DataCom-mFunctions", "GetDiskInfoOfComputer")
                            End If

                            '---------------------------------------
                            'Disk Number of Partition
                            '---------------------------------------
                            Err.Clear()
                            If Not IsDBNull(objItem.Partitions) Then

                                aiNumberOfDiskPartitions(iCount) = objItem.Partitions
                            End If

                            If Err.Number <> 0 Then
                                Call WriteToLog(Err.Number, Err.Description, _
                                 "DataCom-mFunctions", "GetDiskInfoOfComputer")
                            End If

                            '-------------------------------------------------------------
                            'Hard Disk Capacity In GBytes. Dividing by the following
                            'to get the value in GBytes- 1073741824
                            '-------------------------------------------------------------
                            Err.Clear()
                            If Not IsDBNull(objItem.Size) Then

                                ' Dividing by 1073741824 (2^30) converts bytes to binary
                                ' gigabytes. For example, a Size of 500107862016 gives about
                                ' 465.76.
                                adblDiskCapacity(iCount) = objItem.Size / 1073741824
                            End If

                            If Err.Number <> 0 Then
                                Call WriteToLog(Err.Number, Err.Description, _
                                 "DataCom-mFunctions", "GetDiskInfoOfComputer")
                            End If
                        Else
                            Exit For
                        End If
                    Next objItem
                    ' Reaching this point means the query returned items, so True is reported even
                    ' if the loop was cut short.
                    GetDiskInfoOfComputer = True
                Else
                    ' An empty result set is treated as an error: varErrorInfo gets -1 and a
                    ' message even though no exception occurred.
                    GetDiskInfoOfComputer = False
                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Disk Information available or WMI returned an error."
                End If
            End If
        End If

EXIT_FUNCTION:

        ' Copies the last used index to the caller on every exit path, including after ERROR_TRAP
        ' resumes here.
        iNumDisks = iCount

        objWMIService = Nothing
        objItems = Nothing
        objItem = Nothing
        Exit Function

ERROR_TRAP:
        lngErrNum = Err.Number
        strErrDesc = Err.Description
        Call WriteToLog(lngErrNum, strErrDesc, "DataCom-mFunctions", "GetDiskInfoOfComputer")
        ' Replaces any earlier varErrorInfo contents with element 0 holding the error number and
        ' element 1 holding its description.
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNum
        varErrorInfo(1) = strErrDesc
        GetDiskInfoOfComputer = False
        Resume EXIT_FUNCTION
    End Function

    ''' <summary>
    ''' Lists IP-enabled network adapters as two parallel arrays of caption and WMI Index. The Index
    ''' values are what GetIPSubnetMasks and GetIPDefaultGateways expect as lngAdapterIndex.
    ''' iNumAdapters is the last filled index, so two adapters give 1 and none give -1.
    ''' </summary>
    Public Function GetAdapterInfoOfComputer(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef astradapterNames() As String, ByRef alngAdapterIndexes() As Integer, ByRef iNumAdapters As Short, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean
        On Error GoTo ERROR_TRAP

        Dim lngErrNum As Integer
        Dim strErrDesc As String
        Dim lngCount As Short
        Dim objWMIService As Object = Nothing 'WMI Service Object
        Dim objItems As Object 'Object representing a collection of WMI objects. 
        Dim objItem As Object 'Object representing one of the items from the collection of items.

        iNumAdapters = -1
        lngCount = -1

        If Not IsNothing(astradapterNames) Then
            astradapterNames = Nothing
        End If

        If Not IsNothing(alngAdapterIndexes) Then
            alngAdapterIndexes = Nothing
        End If

        GetAdapterInfoOfComputer = False

        If WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) Then
            ' The IPEnabled=True filter leaves out adapters with no IP binding, so only configured
            ' interfaces are counted.
            objItems = objWMIService.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled=True")

            If Not IsNothing(objItems) Then
                If objItems.Count > 0 Then
                    For Each objItem In objItems

                        If blnCancelbtnClicked = False Then

                            lngCount = lngCount + 1

                            ' Mirrors the disk routine: a fresh ReDim for index 0 and ReDim
                            ' Preserve for each further adapter, keeping both arrays the same
                            ' length.
                            If lngCount = 0 Then
                                ReDim astradapterNames(lngCount)
                                ReDim alngAdapterIndexes(lngCount)
                            Else
                                ReDim Preserve astradapterNames(lngCount)
                                ReDim Preserve alngAdapterIndexes(lngCount)
                            End If

                            '----------------------------------------------------------------
                            'Retrieve the Adapter Name
                            '----------------------------------------------------------------
                            Err.Clear()
                            If Not IsDBNull(objItem.Caption) Then
                                astradapterNames(lngCount) = objItem.Caption
                            End If

                            If Err.Number <> 0 Then
                                Call WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetAdapterInfoOfComputer-Adapter Name")
                            End If

                            '----------------------------------------------------------------
                            'Adapter Index value for the Network Adapter
                            '----------------------------------------------------------------
                            Err.Clear()
                            ' Index is the key for the per-adapter queries in the functions below.
                            ' A DBNull value leaves 0 in this slot.
                            If Not IsDBNull(objItem.Index) Then
                                alngAdapterIndexes(lngCount) = objItem.Index
                            End If

                            If Err.Number <> 0 Then
                                Call WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetAdapterInfoOfComputer-Adapter Index")
                            End If

                        Else
                            Exit For
                        End If

                    Next objItem
                    GetAdapterInfoOfComputer = True

                Else
                    ' No matching adapters is reported as -1 with a message, the same convention
                    ' as the disk query.
                    GetAdapterInfoOfComputer = False
                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Adapter Configuration information available or WMI returned an error."
                End If

            End If
        End If

EXIT_FUNCTION:

        ' Written on every exit path, so callers always get -1 or the highest valid index.
        iNumAdapters = lngCount

        objWMIService = Nothing
        objItems = Nothing
        objItem = Nothing
        Exit Function

ERROR_TRAP:
        lngErrNum = Err.Number
        strErrDesc = Err.Description
        Call WriteToLog(lngErrNum, strErrDesc, "DataCom-mFunctions", "GetAdapterInfoOfComputer")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNum
        varErrorInfo(1) = strErrDesc
        GetAdapterInfoOfComputer = False
        Resume EXIT_FUNCTION
    End Function

    ''' <summary>
    ''' Reads the major OS version of a server through NetServerGetInfo at level 101. It returns
    ''' True only when the call reports 0, and otherwise keeps the default False. Failures inside
    ''' the Try are logged but not passed to the caller.
    ''' </summary>
    Function GetServerInfo(ByVal servername As String, ByVal isPowerExport As String, ByRef serverOSMajorVersion As String) As Boolean

        Dim lngRetVal As Integer
        Dim pTmpBuf As IntPtr = Nothing
        Dim pi100 As SERVER_INFO_101 = Nothing
        Dim tmpStr As String
        Try
            ' A return of 0 means success, and pTmpBuf then points to an API-allocated
            ' SERVER_INFO_101 that must be released with NetApiBufferFree.
            lngRetVal = NetServerGetInfo(servername, 101, pTmpBuf)

            If lngRetVal = 0 Then

                pi100 = New SERVER_INFO_101
                ' Copies the unmanaged structure into a managed value, so the fields stay readable
                ' after the buffer is freed in Finally.
                pi100 = CType(Marshal.PtrToStructure(pTmpBuf, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                tmpStr = String.Empty
                ' The numeric field is stored in the ByRef String parameter, so the caller
                ' receives its text form.
                serverOSMajorVersion = pi100.sv101_version_major
                GetServerInfo = True
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetServerInfo")

        Finally
            ' Frees the API buffer only when one was allocated, whether the call succeeded or an
            ' exception was caught.
            If IntPtr.Zero <> pTmpBuf Then Utilities.NetApiBufferFree(pTmpBuf)
        End Try


    End Function

    '------------------------------------------------------------------------
    'Check is the DataServer is Primary Domain Controler or BackupDomain Controler
    '------------------------------------------------------------------------
    Public Function CheckIsDC(ByVal servername As String, ByVal strUserName As String, _
                                ByVal strPassword As String, ByRef blnResult As Boolean) As Boolean

        ' The result of a successful query comes back through blnResult. The return value only
        ' reports whether the lookup itself worked.
        Dim lngRetVal As Integer
        Dim pi101 As SERVER_INFO_101 = Nothing
        Dim pTmpBuf As IntPtr = Nothing

        CheckIsDC = False
        Try
            ' Opens an authenticated session only when both user name and password are supplied.
            ' Otherwise NetServerGetInfo runs under the current security context.
            If Not String.IsNullOrEmpty(strPassword) AndAlso Not String.IsNullOrEmpty(strUserName) Then
                Utilities.EstablishSession(servername, strUserName, strPassword, lngRetVal, 0)
            End If
            lngRetVal = NetServerGetInfo(servername, 101, pTmpBuf)

            If lngRetVal = 0 Then
                pi101 = CType(Marshal.PtrToStructure(pTmpBuf, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                ' Bit 8 in sv101_type marks a primary domain controller and bit 16 a backup domain
                ' controller, so either bit makes blnResult True. For example, a type of 24 sets
                ' both and gives True, while 4099 sets neither and gives False.
                If (pi101.sv101_type And 8) <> 0 OrElse (pi101.sv101_type And 16) <> 0 Then
                    blnResult = True
                Else
                    blnResult = False
                End If
                pi101 = Nothing
                CheckIsDC = True
            Else
                ' A non-zero return is a Win32 error code. Wrapping it in Win32Exception turns it
                ' into readable message text for the log without throwing.
                Dim oErr As New System.ComponentModel.Win32Exception(lngRetVal)
                Call WriteToLog(oErr.ErrorCode, servername & Space(3) & oErr.Message, "DataCom-mFunctions", "CheckIsDC1")
                oErr = Nothing
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, servername & Space(3) & Err.Description, "DataCom-mFunctions", "CheckIsDC")
        Finally
            ' Called on every exit so the session opened above is torn down before the buffer is
            ' freed.
            Utilities.RemoveSession(servername, lngRetVal)
            If IntPtr.Zero <> pTmpBuf Then Utilities.NetApiBufferFree(pTmpBuf)
            pTmpBuf = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every subnet mask configured on the one adapter whose WMI Index equals
    ''' lngAdapterIndex. The masks from all matching items go into a single flat array, and
    ''' iNumIPSubnetMasks is the last filled index.
    ''' </summary>
    Public Function GetIPSubnetMasks(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngAdapterIndex As Integer, ByRef astrIPSubnetMasks() As String, ByRef iNumIPSubnetMasks As Short, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        On Error GoTo ERROR_TRAP

        Dim lngErrNum As Integer
        Dim strErrDesc As String
        Dim iNetworkAdapterCounter As Short
        Dim iCount As Short
        Dim objWMIService As Object = Nothing 'WMI Service Object
        Dim objItems As Object 'Object representing a collection of WMI objects. 
        Dim objItem As Object 'Object representing one of the items from the collection of items.

        iCount = -1
        iNumIPSubnetMasks = -1
        GetIPSubnetMasks = False

        If Not IsNothing(astrIPSubnetMasks) Then
            astrIPSubnetMasks = Nothing
        End If

        If WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) Then
            ' The adapter index is an Integer converted with CStr, so the WQL filter always
            ' receives a plain number.
            objItems = objWMIService.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True and Index=" & CStr(lngAdapterIndex)) 'Get Network Adapter Configuration attributes for one Network Adapter only

            If Not IsNothing(objItems) Then
                If objItems.Count > 0 Then
                    For Each objItem In objItems

                        If blnCancelbtnClicked = False Then

                            '-----------------------------------------------
                            'Retrieve IP subnet masks
                            '-----------------------------------------------
                            If Not IsDBNull(objItem.IPSubnet) Then

                                For iNetworkAdapterCounter = LBound(objItem.IPSubnet) To UBound(objItem.IPSubnet)

                                    iCount = iCount + 1

                                    ' The running count is kept across items rather than per item,
                                    ' so masks from several matching items are appended one after
                                    ' another.
                                    If iCount = 0 Then
                                        ReDim astrIPSubnetMasks(iCount)
                                    Else
                                        ReDim Preserve astrIPSubnetMasks(iCount)
                                    End If

                                    astrIPSubnetMasks(iCount) = objItem.IPSubnet(iNetworkAdapterCounter)
                                Next
                            End If
                        Else
                            Exit For
                        End If
                    Next objItem

                    ' True is returned even when IPSubnet was DBNull. In that case the array stays
                    ' Nothing and the count stays -1.
                    GetIPSubnetMasks = True
                Else
                    ' An adapter index that does not match an IP-enabled adapter lands here, with
                    ' -1 and a message in varErrorInfo.
                    GetIPSubnetMasks = False
                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Adapter Configuration information available or WMI returned an error."
                End If

            End If
        End If

EXIT_FUNCTION:

        ' Copies the last used index to the caller on both the normal and the error path.
        iNumIPSubnetMasks = iCount

        objWMIService = Nothing
        objItems = Nothing
        Exit Function

ERROR_TRAP:
        lngErrNum = Err.Number
        strErrDesc = Err.Description
        Call WriteToLog(lngErrNum, strErrDesc, "DataCom-mFunctions", "GetIPSubnetMasks")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNum
        varErrorInfo(1) = strErrDesc
        GetIPSubnetMasks = False
        Resume EXIT_FUNCTION
    End Function

    ''' <summary>
    ''' Returns the default gateways of the adapter with the given WMI Index, following the same
    ''' flat-array pattern as GetIPSubnetMasks.
    ''' </summary>
    Public Function GetIPDefaultGateways(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal lngAdapterIndex As Integer, ByRef astrIPGateways() As String, ByRef iNumIPGateways As Short, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean

        On Error GoTo ERROR_TRAP

        Dim lngErrNum As Integer
        Dim strErrDesc As String
        Dim iCount As Short
        Dim iNetworkAdapterCounter As Short
        Dim objWMIService As Object = Nothing 'WMI Service Object
        Dim objItems As Object 'Object representing a collection of WMI objects. 
        Dim objItem As Object 'Object representing one of the items from the collection of items.

        iCount = -1
        iNumIPGateways = -1
        GetIPDefaultGateways = False

        If Not IsNothing(astrIPGateways) Then
            astrIPGateways = Nothing
        End If

        If WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) Then
            objItems = objWMIService.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True and Index=" & CStr(lngAdapterIndex))  'Win32_NetworkAdapterConfiguration

            If Not IsNothing(objItems) Then
                If objItems.Count > 0 Then
                    For Each objItem In objItems

                        If blnCancelbtnClicked = False Then

                            '-----------------------------------------------
                            'Retrieve the Gateway numbers
                            '-----------------------------------------------
                            If Not IsDBNull(objItem.DefaultIPGateway) Then

                                ' DefaultIPGateway is an array of gateway addresses, and each
                                ' entry becomes one element of astrIPGateways. An adapter with no
                                ' gateway reports DBNull, which skips this loop, leaves the array
                                ' as Nothing and returns True with a count of -1.
                                For iNetworkAdapterCounter = LBound(objItem.DefaultIPGateway) To UBound(objItem.DefaultIPGateway)

                                    iCount = iCount + 1

                                    If iCount = 0 Then
                                        ReDim astrIPGateways(iCount)
                                    Else
                                        ReDim Preserve astrIPGateways(iCount)
                                    End If

                                    astrIPGateways(iCount) = objItem.DefaultIPGateway(iNetworkAdapterCounter)
                                Next
                            End If
                        Else
                            Exit For
                        End If
                    Next objItem
                    GetIPDefaultGateways = True
                Else
                    ' A missing or non-IP-enabled adapter index is reported as -1 with a message
                    ' rather than as an empty success.
                    GetIPDefaultGateways = False
                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Adapter Configuration information available or WMI returned an error."
                End If
            End If
        End If

EXIT_FUNCTION:

        ' Reports the last filled gateway index, so one gateway gives 0.
        iNumIPGateways = iCount
        objWMIService = Nothing
        objItems = Nothing
        Exit Function

' Logs the error, fills varErrorInfo with its number and description and returns False, then
' resumes at EXIT_FUNCTION so the count output is still set.
ERROR_TRAP:
        lngErrNum = Err.Number
        strErrDesc = Err.Description
        Call WriteToLog(lngErrNum, strErrDesc, "DataCom-mFunctions", "GetIPDefaultGateways")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNum
        varErrorInfo(1) = strErrDesc
        GetIPDefaultGateways = False
        Resume EXIT_FUNCTION
    End Function


End Module
