' Gathers a hardware summary for one remote host and writes it as rows of a report recordset, and
' lists installed programs and updates from registry uninstall keys. GetHardwareSummary connects
' to the host's root\cimv2 namespace, then calls a chain of helpers that fill ByRef outputs; each
' helper that fails leaves error details in the shared rsHostInfo, which is passed to SetErrorInfo
' and cleared before the next call. GetInstalledProgramsFromKey sorts uninstall entries into
' programs and updates, and resolves Windows Installer entries through a products key. It finds
' that key by converting the product code with GetInstallerProductKey and ReverseString, and it
' uses IsProgramInList to drop repeated names.
Option Strict Off
Option Explicit On

Imports System.Management
Imports System.Text
Imports Microsoft.Win32
Imports ARKWECommon.mGlob
Imports ARKWECommon.clsADO
Imports ARKWECommon.mDBTypeConversion
Imports IxtaVik.mGeneral
Imports System.Text.RegularExpressions
Imports System.ServiceProcess

Partial Public Class InventoryReports
    Inherits SELLETOCommon.DataCollectionBase

#Region "Private Events"

    ''' <summary>
    ''' Builds report rows in two phases: first every helper runs once and stores its results in
    ''' local arrays and strings, then nested loops flatten those results into rows. Each row
    ''' repeats the host-wide fields such as locale, directories, model and memory, while the
    ''' adapter, IP address, processor and disk columns differ from row to row.
    ''' </summary>
    Private Sub GetHardwareSummary(ByVal strHostName As String, _
                                   ByVal strDomainName As String, _
                                   ByVal strUserName As String, _
                                   ByVal strPassword As String, _
                                   ByVal strCollectionName As String, _
                                   ByRef rstReport As Object)
        ' Any statement that raises an error is skipped and execution continues, so a failed
        ' helper only leaves its outputs empty; the Err.Clear calls below reset this state so
        ' later Err.Number checks see only the newest failure.
        On Error Resume Next

        Dim rsResults As Object
        Dim rsHostInfo As Object
        Dim rsCompSys As Object
        Dim rsThisCollection As Object

        Dim objConnectTo As Object
        Dim objComputerSysInfo As Object

        Dim lngField1 As Short
        Dim lngDiskDriveCount As Short
        Dim lngAdapterCount As Short
        Dim lngProcessorCount As Short
        Dim lngAdapterIndex As Short
        Dim lngRow As Short

        Dim lngField2 As Short
        Dim lngIPAddressCount As Short
        Dim lngIPIndex As Short

        Dim lngNoOfProcessors As Short
        Dim dblPhyMemory As Double

        Dim strDiskSize As String = ""
        Dim strPhyMemory As String = ""

        Dim strSystemType As String = ""
        Dim strModel As String = ""
        Dim strManufacturer As String = ""
        Dim strBIOSVersion As String = ""
        Dim strWinDir As String = ""
        Dim strSysDir As String = ""
        Dim strBootDevice As String = ""
        Dim strSysLocale As String = ""
        Dim strAdapterType() As String
        Dim strIPAddresses() As String
        Dim strProcess() As String
        Dim strDiskDrives() As String
        Dim lngDiskPartitions() As Short
        Dim lngBytes() As Double
        Dim lngDeviceId() As Integer
        Dim rsBIOSes As Object
        Dim lngRecordCount As Integer
        Dim lngCount As Integer
        Dim blnExecuted As Boolean
        Dim blnAccessible As Boolean
        Dim blnConnected As Boolean

        rsThisCollection = Nothing
        rsResults = Nothing
        rsHostInfo = Nothing
        objConnectTo = Nothing
        rsCompSys = Nothing
        objComputerSysInfo = Nothing
        rsBIOSes = Nothing
        blnExecuted = Nothing

        strHostName = rsCompSys("Host Name").value
        strDomainName = rsCompSys("Domain Name").value

        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

        ' Connects with the module-level mstrUserName and mstrPassword; when this returns False,
        ' rsHostInfo holds the details that are logged in the Else branch.
        blnConnected = ConnectToComputer(objConnMGR, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, rsThisCollection, blnAccessible, mClientWndHandle, objConnectTo, blnExecuted, rsHostInfo)

        If blnConnected Then

            ' Clears whatever the connection left in rsHostInfo, so that after each helper call it
            ' holds only that helper's error details.
            If Not IsNothing(rsHostInfo) Then rsHostInfo = Nothing

            Call Err.Clear()

            ' Fills the processor count, manufacturer, model, system type and physical memory; on
            ' failure, the first two elements of rsHostInfo are forwarded to SetErrorInfo along
            ' with the section name.
            If Not GetComputerSystemProperties(strHostName, mstrUserName, mstrPassword, rsHostInfo, lngNoOfProcessors, strManufacturer, strModel, strSystemType, dblPhyMemory) Then

                If Not IsNothing(rsHostInfo) Then
                    Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "Computer System Information", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    rsHostInfo = Nothing
                End If

            End If

            Call Err.Clear()

            If Not GetProcessorsInComputer(strHostName, mstrUserName, mstrPassword, strProcess, lngProcessorCount, rsHostInfo) Then

                If Not IsNothing(rsHostInfo) Then
                    Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "Processor Information", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    rsHostInfo = Nothing
                End If

            End If

            Call Err.Clear()

            If Not GetBIOSInformationofComputer(strHostName, mstrUserName, mstrPassword, strBIOSVersion, rsHostInfo) Then

                If Not IsNothing(rsHostInfo) Then
                    Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "BIOS Information", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    rsHostInfo = Nothing
                End If

            End If

            Call Err.Clear()

            If Not GetOSInfoOfComputer(strHostName, mstrUserName, mstrPassword, rsHostInfo, strSysDir, strWinDir, strSysLocale, strBootDevice) Then

                If Not IsNothing(rsHostInfo) Then
                    Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "Operating System Information", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    rsHostInfo = Nothing
                End If

            End If

            ' Disk names, partition counts and sizes come back as parallel arrays indexed by the
            ' same position, and the row loop below reads them together.
            If Not GetDiskInfoOfComputer(strHostName, mstrUserName, mstrPassword, strDiskDrives, lngDiskPartitions, lngBytes, lngDiskDriveCount, rsHostInfo) Then

                If Not IsNothing(rsHostInfo) Then
                    Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "Disk Information", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    rsHostInfo = Nothing
                End If

            End If

            ' Adapter types and device IDs are parallel arrays; each device ID is later used to
            ' look up that adapter's IP addresses.
            If Not GetAdapterInfoOfComputer(strHostName, mstrUserName, mstrPassword, strAdapterType, lngDeviceId, lngAdapterCount, rsHostInfo) Then

                If Not IsNothing(rsHostInfo) Then
                    Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "Adapter Information", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    rsHostInfo = Nothing
                End If

            End If

            'Make sure we loop once for Network Adapter
            'Even if the array's UBound is NULL
            If lngAdapterCount = -1 Then lngField1 = 0 Else lngField1 = lngAdapterCount
            ' lngField1 becomes the largest of the last adapter index, the last disk index and the
            ' last processor index, so the outer loop runs long enough to show the longest list.
            ' Example: adapter count 0, disks UBound 2 and processors UBound 1 give lngField1 = 2,
            ' which means three outer passes.
            If lngField1 < UBound(strDiskDrives) Then lngField1 = UBound(strDiskDrives)
            If lngField1 < UBound(strProcess) Then lngField1 = UBound(strProcess)

            ' lngRow counts every row written across both loops and indexes the processor and disk
            ' arrays, so the first row shows the first processor and disk whichever adapter or IP
            ' address it carries.
            lngRow = 0
            For lngAdapterIndex = 0 To lngField1
                'Get IP Address
                If IsNothing(strIPAddresses) = False Then strIPAddresses = Nothing
                ' An IP lookup happens only for indexes that have an adapter; extra passes added
                ' for disks or processors set the count to -1 and produce a single row with no
                ' address.
                If lngAdapterCount >= 0 And lngAdapterIndex <= lngAdapterCount Then
                    If Not GetIPAddressOfComputer(strHostName, mstrUserName, mstrPassword, lngDeviceId(lngAdapterIndex), strIPAddresses, lngIPAddressCount, rsHostInfo) Then
                        If Not IsNothing(rsHostInfo) Then
                            Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "IP Address", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                            rsHostInfo = Nothing
                        End If
                    End If
                Else
                    lngIPAddressCount = -1
                End If

                ' A count of -1 still gives one inner pass, so the adapter row is written. A count
                ' of 1 gives two passes, which means two rows for that adapter, one per address.
                If lngIPAddressCount = -1 Then lngField2 = 0 Else lngField2 = lngIPAddressCount

                For lngIPIndex = 0 To lngField2

                    Call Err.Clear()

                    ' Starts a pending row; it only becomes permanent at the Update below, once
                    ' all columns are set.
                    rstReport.AddNew()

                    'Write IP Address
                    If lngIPIndex > UBound(strIPAddresses) Then
                        rstReport("IP Address") = Nothing
                    Else
                        rstReport("IP Address") = strIPAddresses(lngIPIndex)
                    End If

                    'Write Network Adapter
                    rstReport("Network Adapter(s)") = strAdapterType(lngAdapterIndex)

                    ' Processor and disk columns are filled only while lngRow is still inside
                    ' their arrays; later rows leave those columns empty.
                    If lngRow <= UBound(strProcess) Then
                        'Write Processor
                        rstReport("Processor(s)") = strProcess(lngRow)
                    End If

                    'Write disk
                    If lngRow <= UBound(strDiskDrives) Then
                        rstReport("Disk(s)") = strDiskDrives(lngRow)
                        rstReport("Number Of Partitions in Disk") = lngDiskPartitions(lngRow)
                        ' The size is rounded to two decimals and stored through a string, which
                        ' Option Strict Off allows; for example 465.7612 becomes 465.76.
                        strDiskSize = System.Math.Round(lngBytes(lngRow), 2)
                        rstReport("Disk Capacity (GB)") = strDiskSize
                    End If

                    rstReport("System Locale") = strSysLocale
                    rstReport("Domain Name") = strDomainName
                    rstReport("Host Name") = strHostName
                    rstReport("Boot Device") = strBootDevice
                    rstReport("Windows Directory") = strWinDir
                    rstReport("System Directory") = strSysDir
                    rstReport("System Manufacturer") = strManufacturer
                    rstReport("System Model") = strModel
                    rstReport("System Type") = strSystemType
                    rstReport("BIOS Version") = strBIOSVersion

                    ' The processor count is written only when it is positive, so a failed
                    ' computer-system lookup leaves the column empty instead of showing zero.
                    If lngNoOfProcessors > 0 Then
                        rstReport("Number Of Processor(s)") = lngNoOfProcessors
                    End If

                    strPhyMemory = System.Math.Round(dblPhyMemory, 2)
                    rstReport("Total Physical Memory (MB)") = strPhyMemory

                    Call Err.Clear()
                    ' Err is cleared just before Update, so a nonzero Err.Number afterwards comes
                    ' from the Update alone; in that case the error is logged and CancelUpdate
                    ' discards the pending row.
                    rstReport.Update()

                    If Err.Number <> 0 Then
                        Call WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetHardwareSummary")
                        rstReport.CancelUpdate()
                    End If

                    ' Advances once per written row, not once per adapter, which is how processors
                    ' and disks spread across rows for different adapters and addresses.
                    lngRow = lngRow + 1
                Next
            Next
        Else
            If Not IsNothing(rsHostInfo) Then
                ' Logs the connection failure under the "Connect to computer" section; no rows are
                ' added for this host.
                Call SetErrorInfo(strCollectionName, strHostName, mstrTabName, "Connect to computer", rsHostInfo(0), CStr(rsHostInfo(1)), "InventoryReports", "GetBIOSProps", "HardwareInfos", TimeStamp)
                rsHostInfo = Nothing
            End If
        End If

        lngRecordCount = lngRecordCount + 1
        objProcessingDlg.SetProgress(lngRecordCount, lngCount)

        ' Releases the per-host arrays once the rows are written.
        If IsNothing(strProcess) = False Then strProcess = Nothing
        If IsNothing(lngDiskPartitions) = False Then lngDiskPartitions = Nothing
        If IsNothing(lngBytes) = False Then lngBytes = Nothing
        If IsNothing(strAdapterType) = False Then strAdapterType = Nothing
        If IsNothing(lngDeviceId) = False Then lngDeviceId = Nothing
        If IsNothing(strIPAddresses) = False Then strIPAddresses = Nothing
        If IsNothing(strDiskDrives) = False Then strDiskDrives = Nothing

        'Clear BIOS variable
        rsBIOSes = Nothing

    End Sub

    ''' <summary>
    ''' Walks every subkey of regUninstallKey, adds each qualifying entry to lstPrograms and returns
    ''' that same list, so calling it with several keys collects into one list without repeating a
    ''' name. A null uninstall key returns the list unchanged. The key is closed at the end, so the
    ''' caller must not use it afterwards.
    ''' </summary>
    Friend Shared Function GetInstalledProgramsFromKey(ByVal regUninstallKey As RegistryKey, _
                                                 ByVal regProductsKey As RegistryKey, _
                                                 ByVal lstPrograms As List(Of InstalledProgram), _
                                                 ByVal blnIncludeUpdates As Boolean) As List(Of InstalledProgram)
        If regUninstallKey IsNot Nothing Then
            For Each strSubKeyName As String In regUninstallKey.GetSubKeyNames()
                ' Each subkey has its own Try, so one unreadable or malformed entry is skipped
                ' without stopping the enumeration.
                Try
                    Using regSubKey As RegistryKey = regUninstallKey.OpenSubKey(strSubKeyName)
                    Dim intSystemComponent As Integer = 0
                    Try
                        ' Entries marked SystemComponent = 1 are left out; if the value cannot be
                        ' converted, the default of 0 keeps the entry.
                        intSystemComponent = CInt(regSubKey.GetValue("SystemComponent", 0))
                    Catch ex As Exception
                    End Try

                    If intSystemComponent <> 1 Then
                        ' Entries not installed by Windows Installer are classified here; those
                        ' marked WindowsInstaller = 1 get their name from the products key in the
                        ' Else branch.
                        If CInt(regSubKey.GetValue("WindowsInstaller", 0)) <> 1 Then
                            ' Matches subkey names that end in KB followed by exactly six digits,
                            ' such as one ending in KB123456; a name ending in KB1234567 does not
                            ' match, because seven digits follow KB.
                            Dim rgxKB As New Regex("KB[0-9]{6}$")
                            Dim strReleaseType As String = CStr(regSubKey.GetValue("ReleaseType", String.Empty))
                            Dim strDisplayVersion As String = String.Empty
                            Try
                                strDisplayVersion = CStr(regSubKey.GetValue("DisplayVersion", String.Empty))
                            Catch ex As Exception
                            End Try

                            ' An entry counts as an update if any one of these holds: a KB-style
                            ' name, a non-empty ParentKeyName, or one of the three listed release
                            ' types.
                            If rgxKB.Match(strSubKeyName).Success _
                                OrElse CStr(regSubKey.GetValue("ParentKeyName", String.Empty)) <> String.Empty _
                                OrElse strReleaseType = "Security Update" _
                                OrElse strReleaseType = "Update Rollup" _
                                OrElse strReleaseType = "Hotfix" Then
                                'Update or hotfix
                                If blnIncludeUpdates Then
                                    ' Updates are added only when blnIncludeUpdates is set; they
                                    ' are flagged True and carry their parent's display name.
                                    Dim strUpdateName As String = CStr(regSubKey.GetValue("DisplayName", String.Empty))
                                    If strUpdateName <> String.Empty AndAlso Not IsProgramInList(strUpdateName, lstPrograms) Then
                                        lstPrograms.Add(New InstalledProgram(strUpdateName, CStr(regSubKey.GetValue("ParentDisplayName", String.Empty)), True, strDisplayVersion))
                                    End If
                                End If
                            Else
                                ' An ordinary program is listed only if it has a value named
                                ' UninstallString, compared without regard to case, and a
                                ' non-empty DisplayName.
                                Dim blnHasUninstallString As Boolean = False
                                For Each strValueName As String In regSubKey.GetValueNames()
                                    If String.Equals("UninstallString", strValueName, StringComparison.CurrentCultureIgnoreCase) Then
                                        blnHasUninstallString = True
                                        Exit For
                                    End If
                                Next

                                If blnHasUninstallString Then
                                    Dim strProgramName As String = CStr(regSubKey.GetValue("DisplayName", String.Empty))
                                    If strProgramName <> String.Empty AndAlso Not IsProgramInList(strProgramName, lstPrograms) Then
                                        lstPrograms.Add(New InstalledProgram(strProgramName, CStr(regSubKey.GetValue("ParentDisplayName", String.Empty)), False, strDisplayVersion))
                                    End If
                                End If
                            End If
                        Else
                            'Installed by Windows Installer
                            Dim strProductVersion As String = String.Empty
                            Dim strProductName As String = String.Empty
                            Try
                                ' The subkey name is taken as the product code and converted to
                                ' the packed form used under the products key; if the conversion
                                ' or the open fails, the name stays empty and the entry is
                                ' skipped.
                                Dim strProductKey As String = GetInstallerProductKey(strSubKeyName)
                                Using regProductKey As RegistryKey = regProductsKey.OpenSubKey(strProductKey)
                                    If regProductKey IsNot Nothing Then
                                        strProductName = CStr(regProductKey.GetValue("ProductName", String.Empty))
                                    End If
                                End Using
                            Catch ex As Exception
                            End Try

                            Try
                                strProductVersion = CStr(regSubKey.GetValue("DisplayVersion", String.Empty))
                            Catch ex As Exception
                            End Try

                            ' The display name comes from ProductName in the products key, not
                            ' from the uninstall entry, while the version still comes from the
                            ' uninstall entry's DisplayVersion.
                            If strProductName <> String.Empty AndAlso Not IsProgramInList(strProductName, lstPrograms) Then
                                lstPrograms.Add(New InstalledProgram(strProductName, CStr(regSubKey.GetValue("ParentDisplayName", String.Empty)), False, strProductVersion))
                            End If
                        End If
                    End If
                    End Using
                Catch ex As Exception
                End Try
            Next

            ' Closing happens in its own Try, so a failure here still lets the list be returned.
            Try
                regUninstallKey.Close()
            Catch ex As Exception
            End Try
        End If

        Return lstPrograms
    End Function

    Private Shared Function IsProgramInList(ByVal strProgramName As String, ByVal lstPrograms As List(Of InstalledProgram)) As Boolean
        ' Relies on InstalledProgram's equality to match an instance built from the name alone
        ' against the stored entries.
        Return lstPrograms.Contains(New InstalledProgram(strProgramName))
    End Function

    ''' <summary>
    ''' Removes the braces, splits on hyphens, reverses each of the first three groups whole and
    ''' swaps each character pair in the last two groups. Example:
    ''' {12345678-ABCD-EF01-2345-6789ABCDEF01} gives 87654321 DCBA 10FE 3254 7698BADCFE10 joined
    ''' without spaces. Input with fewer than five groups raises an index error, which the caller's
    ''' Try absorbs.
    ''' </summary>
    Private Shared Function GetInstallerProductKey(ByVal strProductCode As String) As String
        Dim strGuid As String = strProductCode.Replace("{", "").Replace("}", "")
        Dim sbKey As StringBuilder
        Dim strParts() As String
        Dim intPart As Integer
        Dim intGroup As Integer
        Dim intChar As Integer

        strParts = strGuid.Split(New Char() {"-"c})
        sbKey = New StringBuilder()

        For intPart = 0 To 2
            sbKey.Append(ReverseString(strParts(intPart)))
        Next

        For intGroup = 3 To 4
            For intChar = 0 To strParts(intGroup).Length - 1
                sbKey.Append(strParts(intGroup)(intChar + 1))
                sbKey.Append(strParts(intGroup)(intChar))
                ' This increment plus the loop's own step moves two characters per pass, so each
                ' pass writes one swapped pair.
                intChar += 1
            Next
        Next

        Return sbKey.ToString()
    End Function

    ''' <summary>
    ''' Records the cancellation from the processing dialog in mblnReportCollectionCanceled.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Returns the characters of strValue in reverse order, for example "ABCD" becomes "DCBA".
    ''' </summary>
    Private Shared Function ReverseString(ByVal strValue As String) As String
        Dim chrValue() As Char = strValue.ToCharArray()
        Array.Reverse(chrValue)
        Return New String(chrValue)
    End Function

#End Region

End Class
