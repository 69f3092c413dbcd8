' Collects Microsoft Office product details and operating system details from one remote host over
' WMI and appends them as report rows, and reads single values from a remote machine's
' LocalMachine registry. GetComputerInformation pings the host first and then opens a WMI
' connection with the stored credentials. For Office products it also browses each install
' location through the host's administrative share to match executable file versions to the
' product. Ping and connection failures are recorded through objCommon.SetErrorInfo rather than
' raised, and other exceptions are logged. Each section writes a title row, a heading row and then
' one row per WMI item, all tagged with the domain name.
Imports ARKWECommon
Imports System.Management
Imports System.IO
Imports System.DirectoryServices
Imports System.ServiceProcess
Imports System.DirectoryServices.AccountManagement
Imports System.Net.NetworkInformation
Imports Microsoft.Win32

Partial Public Class InventoryReports
    Inherits DataCollectionBase


    ''' <summary>
    ''' Reads the "Host Name" and "Domain Name" fields of objComputerInformation through their value
    ''' property; strDatabaseName is used only to file error records, and the progress step and
    ''' MoveNext at the end run only when nothing throws.
    ''' </summary>
    Public Sub GetComputerInformation(ByVal objComputerInformation As Object, ByVal strDatabaseName As String)

        Dim lngPosStart As Integer
        Dim lngBytes As Long
        Dim lngItemCount As Integer
        Dim blnHostPings As Boolean

        Dim objWMIService As Object = Nothing
        Dim objItems As Object
        Dim objItem As Object
        Dim objRsComputerInformation As Object = Nothing
        Dim objRs1 As Object = Nothing
        Dim objErrRs As Object = Nothing
        Dim objCol As Object = Nothing
        Dim objInfo As Object = Nothing
        Dim objRow As Object = Nothing

        Dim strHostNameText As String
        Dim strDomainNameText As String
        Dim strMsOfficeArray As String = ""
        ' Executable names are matched by exact, case-sensitive file name through List.Contains,
        ' so "Excel.exe" would not match "EXCEL.EXE".
        Dim lstOfficeAppList As List(Of String) = New List(Of String)
        '**********************Set up OfficeList
        lstOfficeAppList.Add("MSACCESS.EXE")
        lstOfficeAppList.Add("EXCEL.EXE")
        lstOfficeAppList.Add("ONENOTE.EXE")
        lstOfficeAppList.Add("OUTLOOK.EXE")
        lstOfficeAppList.Add("POWERPNT.EXE")
        lstOfficeAppList.Add("WINWORD.EXE")
        lstOfficeAppList.Add("GROOVE.EXE")
        lstOfficeAppList.Add("INFOPATH.EXE")
        lstOfficeAppList.Add("LYNC.EXE")


        Dim objDInfo As DirectoryInfo
        Dim strMsOfficeLoc As String
        Dim objFInfo As FileInfo
        Dim strMSOfficeFileName As String
        Dim objFileInfo As FileVersionInfo


        Try

            strHostNameText = objComputerInformation("Host Name").value
            strDomainNameText = objComputerInformation("Domain Name").value
            ' The progress text spans two lines: the tab and quoted domain, then the host being
            ' processed.
            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}" & "Processing: {3}", mstrTabName, objCommon.Quotes(mstrDomainName), vbCrLf, strHostNameText))

            ' IsHostPinging also fills lngBytes, which becomes the error number recorded when the
            ' ping fails.
            blnHostPings = objCommon.IsHostPinging(strHostNameText, lngBytes)

            If blnHostPings Then

                ' Clears any earlier error set so the connection-failure branch reports only an
                ' error from this WMI open.
                If Not IsNothing(objErrRs) Then
                    objErrRs = Nothing
                End If

                ' On failure objErrRs may carry the error number at index 0 and its description at
                ' index 1.
                If objCommon.WMIOpenObjectEx(strHostNameText, "root\cimv2", mstrUserName,
                                mstrPassword, objWMIService, objErrRs) Then

                    ' The WQL LIKE with % on both sides selects every installed product whose
                    ' install location contains "Microsoft Office" anywhere.
                    objItems = objWMIService.ExecQuery("SELECT * FROM Win32_Product where InstallLocation like '%Microsoft Office%'")


                    If objItems IsNot Nothing Then

                        If objItems.Count > 0 Then

                            objRs1.AddNew   'add a row for host and domain                    
                            objRs1("Domain Name") = strDomainNameText
                            objRs1("InventorySoftwareReports1") = "MS Office Information"
                            objRs1.Update()

                            objRs1.AddNew   'add heading
                            objRs1("Domain Name") = strDomainNameText
                            objRs1("InventorySoftwareReports1") = "Host Name"
                            objRs1("InventorySoftwareReports2") = "Office/Module Name"
                            objRs1("InventorySoftwareReports3") = "Office version"
                            objRs1("InventorySoftwareReports4") = "Module version"
                            objRs1("InventorySoftwareReports5") = "Office install location"
                            objRs1("InventorySoftwareReports6") = "Module install location"

                            Err.Clear()
                            objRs1.Update()

                            For Each objItem In objItems

                                objRs1.AddNew()
                                objRs1("Domain Name") = strDomainNameText
                                objRs1("InventorySoftwareReports1") = strHostNameText

                                If Not IsDBNull(objItem.Name) Then objRs1("InventorySoftwareReports2") = objItem.Name
                                If Err.Number Then WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetMSOfficeInformation")

                                If Not IsDBNull(objItem.Version) Then objRs1("InventorySoftwareReports3") = objItem.Version
                                If Err.Number Then WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetMSOfficeInformation")

                                If Not IsDBNull(objItem.InstallLocation) Then objRs1("InventorySoftwareReports4") = objItem.InstallLocation
                                If Err.Number Then WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetMSOfficeInformation")

                                ' Maps the local install path onto the administrative share, e.g.
                                ' host "PC01 " and "C:\Program Files\Microsoft Office\" give
                                ' "\\PC01\C$\Program Files\Microsoft Office\"; this runs under the
                                ' process's own identity, not mstrUserName, and a null
                                ' InstallLocation throws here, which ends the whole host in the
                                ' outer Catch.
                                Dim objDirectories() As String = IO.Directory.GetDirectories("\\" & strHostNameText.Trim() & "\" & objItem.InstallLocation.ToString().Replace(":", "$"))
                                For Each objDir As String In objDirectories
                                    objDInfo = New System.IO.DirectoryInfo(objDir)

                                    ' Only subfolders whose name contains "Office"
                                    ' (case-sensitive), such as "Office16", are searched for
                                    ' executables.
                                    If objDInfo.Name.Contains("Office") Then
                                        Dim objFiles() As String = IO.Directory.GetFiles(objDir, "*.exe")

                                        For Each objFile As String In objFiles
                                            objFInfo = New System.IO.FileInfo(objFile)
                                            If (lstOfficeAppList.Contains(objFInfo.Name)) Then
                                                objFileInfo = FileVersionInfo.GetVersionInfo(objFile)
                                                ' A file counts when the product name contains its
                                                ' file description; if several executables match,
                                                ' the last one found overwrites columns 5 and 6.
                                                If (objItem.Name.ToString().Contains(objFileInfo.FileDescription)) Then

                                                    objRs1("InventorySoftwareReports5") = objFileInfo.FileVersion
                                                    ' Joined without a separator, so "...\Microsoft
                                                    ' Office\" plus "Office16" gives a valid path only
                                                    ' when the install location ends in a backslash.
                                                    objRs1("InventorySoftwareReports6") = objItem.InstallLocation & objDInfo.Name

                                                End If
                                            End If
                                        Next
                                    End If
                                Next

                                ' Err is cleared so the check below reflects only this Update; a
                                ' failed row is cancelled rather than left pending.
                                Err.Clear()
                                objRs1.Update()

                                If Err.Number Then
                                    WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetOSInfo")
                                    objRs1.CancelUpdate()
                                End If

                            Next

                        Else
                            ' Reached when the Office query returns an empty collection; the error
                            ' is filed with number -1 and the host's processing continues with the
                            ' OS section.
                            objCommon.SetErrorInfo(strDatabaseName, strHostNameText, mstrTabName, "MS Office Information", -1,
                                                   "No Operating System information available or WMI returned an error.", "InventoryReports", "GetOSInfo", "OSInfos", TimeStamp)
                        End If

                    End If


                    ' The OS section is written whenever the WMI connection succeeded, whether or
                    ' not any Office product was found.
                    objRs1.AddNew()   'add a row for host and domain
                    objRs1("Domain Name") = strDomainNameText
                    objRs1("InventorySoftwareReports1") = "Operating system Information"
                    objRs1.Update()


                    objItems = objWMIService.ExecQuery("SELECT * FROM Win32_OperatingSystem")


                    If objItems IsNot Nothing Then
                        If objItems.Count > 0 Then

                            objRs1.AddNew   'add a row for host and domain                    
                            objRs1("Domain Name") = strDomainNameText
                            objRs1("InventorySoftwareReports1") = "Host Name"
                            objRs1("InventorySoftwareReports2") = "Name"
                            objRs1("InventorySoftwareReports3") = "Version"
                            objRs1("InventorySoftwareReports4") = "Service Pack"
                            objRs1("InventorySoftwareReports5") = "Product ID"
                            objRs1("InventorySoftwareReports6") = "System Type"

                            Err.Clear()
                            objRs1.Update()

                            For Each objItem In objItems
                                objRs1.AddNew()
                                objRs1("Domain Name") = strDomainNameText
                                objRs1("InventorySoftwareReports1") = strHostNameText

                                ' Caption is the OS name, CSDVersion the service pack text (empty
                                ' when none is installed), SerialNumber is shown under the
                                ' "Product ID" heading, and OSArchitecture gives values such as
                                ' "64-bit".
                                objRs1("InventorySoftwareReports2") = objItem.Caption
                                objRs1("InventorySoftwareReports3") = objItem.Version
                                objRs1("InventorySoftwareReports4") = objItem.CSDVersion
                                objRs1("InventorySoftwareReports5") = objItem.SerialNumber
                                objRs1("InventorySoftwareReports6") = objItem.OSArchitecture

                            Next

                            Err.Clear()
                            objRs1.Update()

                        End If
                    End If

                ElseIf Not IsNothing(objErrRs) Then                             'error occurred connecting to computer

                    ' Uses the number and description returned by the failed WMI open, then drops
                    ' the set so it cannot be reported twice.
                    objCommon.SetErrorInfo(strDatabaseName, strHostNameText, mstrTabName, "Connect to computer",
                                        objErrRs(0), objErrRs(1), "InventoryReports", "GetOSInfo", "OSInfos", TimeStamp)
                    objErrRs = Nothing

                End If


            Else    'Host can not be pinged
                ' Reached only when the ping fails, in which case no WMI connection is attempted
                ' at all.
                objCommon.SetErrorInfo(strDatabaseName, strHostNameText, mstrTabName, "Connect to computer",
                                    lngBytes, "Unable to bind to computer", "InventoryReports", "GetOSInfo", "OSInfos", TimeStamp)
            End If


            lngPosStart += 1

            objProcessingDlg.SetProgress(lngPosStart, lngItemCount)
            objRsComputerInformation.MoveNext()

        Catch ex As Exception
            ' Any exception, including one from share browsing, ends processing for this host; the
            ' progress step and MoveNext above are skipped.
            WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetComputerInformation")

        End Try

    End Sub

    ''' <summary>
    ''' Returns the value named keyname under HKEY_LOCAL_MACHINE\keypath on servername, opened
    ''' read-only through the remote registry. Returns an empty string when the subkey is missing or
    ''' any exception occurs (the exception is logged). Returns Nothing when the subkey exists but
    ''' has no such value.
    ''' </summary>
    Public Function GetRegistryKeyValue(ByVal servername As String, ByVal keypath As String, ByVal keyname As String) As String

        Dim RetVal As String = String.Empty
        Try

            ' The Using blocks close both registry handles even when opening the subkey or reading
            ' the value throws.
            Using rk As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, servername)
                Using asubkey As RegistryKey = rk.OpenSubKey(keypath, False)
                    If Not IsNothing(asubkey) Then

                        ' Non-string values are converted implicitly on assignment; a multi-string
                        ' value cannot convert, so it throws and the function returns an empty
                        ' string.
                        RetVal = asubkey.GetValue(keyname)

                    End If
                End Using
            End Using

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "InventoryReports", "GetRegistryKeyValue")

        End Try

        Return RetVal


    End Function

End Class
