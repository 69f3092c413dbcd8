' Gathers a software inventory for one remote host (operating system details over WMI, Internet
' Explorer values from the remote registry, and Microsoft Office products found through the
' installed-program list and WMI) and writes it to the report database.
' GetSystemSoftwareSummaryInfoParallel drives the run. It opens an Access or SQL Server
' connection, pings the host, then calls the three collectors in turn. Each collector appends
' "Label: value" strings to a list it receives by reference. The lists are laid side by side in a
' four-column table, and each row becomes one insert. Exceptions are logged rather than thrown,
' and the connection is closed in Finally.
#Region " Imports "

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports System.Data.OleDb
Imports System.Windows.Forms
Imports ARKWECommon

#End Region

''' <summary>
''' Represents a class of reports to be collected.
''' </summary>
Partial Public Class InventoryReports
    Inherits SELLETOCommon.DataCollectionBase

#Region " Class Level Variables "

    ''' <summary>
    ''' Registry path under the remote LocalMachine hive from which CollectIEInformation reads the
    ''' Internet Explorer version and build values.
    ''' </summary>
    Private Const IE_KEY_VALUE As String = "SOFTWARE\Microsoft\Internet Explorer"

#End Region

#Region " Methods "

    ''' <summary>
    ''' Collects OS, Internet Explorer and MS Office information for specified host and stores it in the database.
    ''' </summary>
    ''' <param name="strHostName">Specifies a host name.</param>
    ''' <param name="strDomainName">Specifies a domain for the current host name.</param>
    Public Sub GetSystemSoftwareSummaryInfoParallel(ByVal strHostName As String, _
                                          ByVal strDomainName As String, _
                                          ByVal strUserName As String, _
                                          ByVal strPassword As String, _
                                          ByVal strDatabaseName As String)
        ' Only one of these two connections is opened, chosen by the back-end type; the other
        ' stays Nothing, and Finally closes only the one matching the same test.
        Dim cn As OleDbConnection = Nothing
        Dim sqlcn As SqlConnection = Nothing
        ' Passed by reference to both the OS and Office collectors; when set, it holds a
        ' two-element array of error code and message.
        Dim varErrorInfo As Object = Nothing
        Dim collOSVersion As New List(Of String)
        Dim lstIEVersion As New List(Of String)

        Dim lstMSOfcInfo As New List(Of String)
        Dim intIndex As Integer

        Dim dtInvSysSoft As DataTable
        Dim strOS As String
        Dim intRowIndex As Integer
        Dim strIEVersion As String
        Dim strMSOfcVersion As String
        Dim varDataRow As Data.DataRow
        Dim strOSInfo As String
        Dim strIEInfo As String
        Dim strOfcinfo As String
        Dim blnIsPinging As Boolean
        Dim lngPingTime As Long
        Dim intSessionError As Integer


        Try
            'Open a database connection.
            'Microsoft Access
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                DataComHelper.OpenOLEDBConnection(cn, strDatabaseName)
                'Microsoft SQL
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                DataComHelper.OpenSQLConnection(sqlcn, SELLETOCommon.ADConnectionManager.GetSQLDBName())
            End If
            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, DataComHelper.Quotes(mstrDomainName), vbNewLine, strHostName))


            ' An unreachable host skips all collection, so nothing is inserted, but the connection
            ' is still closed in Finally.
            blnIsPinging = DataComHelper.IsHostPinging(strHostName, lngPingTime)

            ' A staging table for the inserts; later code addresses its columns by index (1 = OS,
            ' 2 = IE, 3 = Office), so the column order must not change.
            dtInvSysSoft = New DataTable
            dtInvSysSoft.Columns.Add("Host Name", GetType(String))
            dtInvSysSoft.Columns.Add("OS Information", GetType(String))
            dtInvSysSoft.Columns.Add("Internet Configuration", GetType(String))
            dtInvSysSoft.Columns.Add("MS Office Information", GetType(String))

            If blnIsPinging = True Then

                'Collect OS Information.
                CollectOSInformation(strHostName, strDomainName, strDatabaseName, varErrorInfo, collOSVersion)
                ' Only two values are given, so the IE and Office columns stay DBNull until
                ' filled; ToString later turns DBNull into an empty string. One OS object yields
                ' five entries, so five rows.
                For Each strOS In collOSVersion
                    dtInvSysSoft.Rows.Add(strHostName, strOS)
                Next

                ' Both member credentials must be non-empty; the non-short-circuit And is harmless
                ' here because IsNullOrEmpty tolerates Nothing.
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                    Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, intSessionError, 0)
                End If

                ' Check whether the remote registry is accessible.
                If (DataComHelper.IsRegistryAccessAllowed(strHostName, INSTALLED_APPLICATION_REGISTRY_KEY, 0)) Then
                    'Collect IE Information.
                    CollectIEInformation(strHostName, strDomainName, strDatabaseName, lstIEVersion)

                    ' When OS collection produced no rows, each IE entry becomes its own row with
                    ' an empty OS column.
                    intRowIndex = 0
                    If dtInvSysSoft.Rows.Count = 0 Then
                        For Each strIEVersion In lstIEVersion
                            dtInvSysSoft.Rows.Add(strHostName, "", strIEVersion)
                        Next
                    Else
                        ' This walks existing rows by index. An entry beyond the last row starts a
                        ' new row with an empty OS column.
                        For Each strIEVersion In lstIEVersion
                            If intRowIndex < dtInvSysSoft.Rows.Count Then
                                ' Example: with five OS rows and three IE entries, rows 0 to 2
                                ' receive Version, Build number and Location, and rows 3 and 4
                                ' keep DBNull in column 2.
                                dtInvSysSoft.Rows(intRowIndex).Item(2) = strIEVersion
                            Else
                                dtInvSysSoft.Rows.Add(strHostName, "", strIEVersion)
                            End If
                            intRowIndex = intRowIndex + 1
                        Next
                    End If
                Else
                    ' Without registry access, no IE values are added and every row keeps an empty
                    ' IE column; the failure is recorded as an error entry instead.
                    DataComHelper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "GetIESummaryRegistryAccess", -1, _
                                 "No Access to the Remote Registry", "InventoryReports", "GetIESummary", "IEConfigurations", TimeStamp)
                End If

                'Collect MS Office Information.
                CollectMSOfficeInformation(strHostName, strDomainName, strDatabaseName, varErrorInfo, lstMSOfcInfo)

                intIndex = 0
                ' Office entries are merged the same way as IE entries. Example: five rows and six
                ' Office entries fill column 3 of rows 0 to 4 and add a sixth row with empty OS
                ' and IE columns.
                If dtInvSysSoft.Rows.Count = 0 Then
                    For Each strMSOfcVersion In lstMSOfcInfo
                        dtInvSysSoft.Rows.Add(strHostName, "", "", strMSOfcVersion)
                    Next
                Else
                    ' Office entries also go into existing rows by index. An entry beyond the last
                    ' row starts a new row with empty OS and IE columns.
                    For Each strMSOfcVersion In lstMSOfcInfo
                        If intIndex < dtInvSysSoft.Rows.Count Then
                            dtInvSysSoft.Rows(intIndex).Item(3) = strMSOfcVersion
                        Else
                            dtInvSysSoft.Rows.Add(strHostName, "", "", strMSOfcVersion)
                        End If
                        intIndex = intIndex + 1
                    Next

                End If

                ' One insert per staged row; five rows mean five inserts, each carrying the same
                ' domain and host name.
                If dtInvSysSoft.Rows.Count > 0 Then
                    For Each varDataRow In dtInvSysSoft.Rows
                        strOSInfo = varDataRow.Item(1).ToString
                        strIEInfo = varDataRow.Item(2).ToString
                        strOfcinfo = varDataRow.Item(3).ToString
                        'Insert a record to the database.
                        'Microsoft Access
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                            ' OleDb binds "?" placeholders by position, so the five AddWithValue
                            ' calls must stay in the same order as the column list.
                            Using cmd As New OleDbCommand("Insert into tblInventorySoftwareReports (DomainName, [Host Name], [Operating System information], [Internet Explorer information], [MS Office information]) " & "values(?,?,?,?,?)", cn)
                                cmd.Parameters.AddWithValue("?", strDomainName)
                                cmd.Parameters.AddWithValue("?", strHostName)
                                cmd.Parameters.AddWithValue("?", strOSInfo)
                                cmd.Parameters.AddWithValue("?", strIEInfo)
                                cmd.Parameters.AddWithValue("?", strOfcinfo)
                                ' A failing row is logged inside ExecuteSoftwareInsert, so the
                                ' loop still goes on to the next row.
                                ExecuteSoftwareInsert(cmd)
                            End Using
                            'Microsoft SQL
                        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                            ' Only the table name, prefixed by GetSQLTablesPrefixName for
                            ' "Inventory Summary" and TimeStamp, is concatenated into the SQL; all
                            ' values are passed as named parameters.
                            Using cmd As New SqlCommand("Insert into [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblInventorySoftwareReports] (DomainName, [Host Name], [Operating System information], [Internet Explorer information], [MS Office information]) " & "values(@DomainName,@HostName,@OSInfo,@IEInfo,@OfcInfo)", sqlcn)
                                cmd.Parameters.AddWithValue("@DomainName", strDomainName)
                                cmd.Parameters.AddWithValue("@HostName", strHostName)
                                cmd.Parameters.AddWithValue("@OSInfo", strOSInfo)
                                cmd.Parameters.AddWithValue("@IEInfo", strIEInfo)
                                cmd.Parameters.AddWithValue("@OfcInfo", strOfcinfo)
                                ExecuteSoftwareInsert(cmd)
                            End Using
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any other exception ends the collection for this host; rows inserted before it stay
            ' in the database.
            mGlob.WriteToLog(Err.Number, ex.Message, "InventoryReports", "GetSystemSoftwareSummaryInfoParallel")
        Finally
            ' Mirrors the open step, so the same back-end test decides which connection is closed.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                DataComHelper.CloseOLEDBConnection(cn)
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                DataComHelper.CloseSQLConnection(sqlcn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Takes IDbCommand so the OleDb and SQL Server commands share one executor; an exception is
    ''' logged under "InsertRecord" and not rethrown.
    ''' </summary>
    Private Sub ExecuteSoftwareInsert(ByVal cmd As IDbCommand)
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "InventoryReports", "InsertRecord")
        End Try
    End Sub

    '''' <summary>
    '''' Gets OS information for specified host.
    '''' </summary>
    '''' <param name="strHostName">Specifies a host name.</param>
    '''' <param name="strDomainName">Specifies a domain for the current host name.</param>
    Public Function CollectOSInformation(ByVal strHostName As String, _
                                          ByVal strDomainName As String, _
                                          ByVal strDBName As String, _
                                          ByRef varErrorInfo As Object, _
                                          ByRef lstOSCollection As List(Of String)) As String
        ' Stays False unless the WMI query returns at least one operating system object; a
        ' connection failure or an exception leaves it False.
        Dim IsOSQuerySucceeded As Boolean
        'Declare variable for Operating system properties.
        Dim objWMIService As Object = Nothing
        Dim objItems As Object = Nothing
        Dim objItem As Object

        Dim strOSVersion As String = String.Empty
        Dim strOSName As String
        Dim strOSSP As String
        Dim strOSProductID As String
        Dim strOSSystemType As String

        strOSSP = ""
        strOSProductID = ""
        strOSSystemType = ""


        Try
            IsOSQuerySucceeded = False
            ' When the WMI connection cannot be opened, the Else branch reports whatever error
            ' information varErrorInfo holds at that point.
            If (DataComHelper.WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, _
                                objWMIService, varErrorInfo)) Then

                'Query the Win32_OperatingSystem class for all objects.
                objItems = objWMIService.ExecQuery("SELECT * FROM Win32_OperatingSystem")

                objProcessingDlg.SetReportDescription(String.Format("Collecting Operating System Information for {0}... {1}Processing: {2}", DataComHelper.Quotes(mstrDomainName), vbNewLine, strHostName))
                'Enumerate the resulting collection.
                If objItems IsNot Nothing Then
                    If objItems.Count > 0 Then
                        ' Each operating system object adds exactly five entries in a fixed order
                        ' (Name, Version, Service pack, Product ID, System type), which the caller
                        ' stacks into consecutive rows.
                        For Each objItem In objItems
                            'Get the caption of the OS.
                            strOSVersion = objItem.Caption
                            lstOSCollection.Add("Name: " & strOSVersion)
                            'Get the version of OS.
                            strOSName = objItem.Version
                            lstOSCollection.Add("Version: " & strOSName)
                            'Get the service pack.
                            If Not IsDBNull(objItem.CSDVersion) Then
                                strOSSP = objItem.CSDVersion
                            End If
                            lstOSCollection.Add("Service pack: " & strOSSP)
                            'Get the registered OS production ID.
                            strOSProductID = objItem.SerialNumber
                            lstOSCollection.Add("Product ID: " & strOSProductID)
                            'Get the OS system type.
                            If Not IsDBNull(objItem.OSArchitecture) Then
                                strOSSystemType = objItem.OSArchitecture
                            End If
                            lstOSCollection.Add("System type: " & strOSSystemType)
                        Next

                        IsOSQuerySucceeded = True
                    Else
                        IsOSQuerySucceeded = False
                        ' Object(1) makes two elements: index 0 holds the code -1 and index 1 the
                        ' message. Nothing is logged here; the array goes back to the caller by
                        ' reference.
                        varErrorInfo = New Object(1) {}
                        varErrorInfo(0) = -1
                        varErrorInfo(1) = "No Operating System Information available or WMI returned an error."
                    End If
                End If
            Else    'There is a connection error 
                ' After logging, the variable is cleared so a later collector sharing it does not
                ' report the same error again.
                If Not IsNothing(varErrorInfo) Then
                    DataComHelper.SetErrorInfo(strDBName, strHostName, mstrTabName, "Connect to computer", varErrorInfo(0), _
                                 varErrorInfo(1), "InventoryReports", "InsertOSInformation", "System software info", TimeStamp)
                    varErrorInfo = Nothing
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "InventoryReports", "CollectOSInformation")
        End Try

        ' The caller above ignores this result and uses only the filled list.
        CollectOSInformation = IsOSQuerySucceeded

        ' Drops the late-bound WMI references once the result is set.
        objWMIService = Nothing
        objItems = Nothing
        objItem = Nothing

    End Function


    '''' <summary>
    '''' Gets IE information for specified host.
    '''' </summary>
    '''' <param name="strHostName">Specifies a host name.</param>
    '''' <param name="strDomainName">Specifies a domain for the current host name.</param>
    Public Sub CollectIEInformation(ByVal strHostName As String, _
                                     ByVal strDomainName As String, _
                                     ByVal strDBName As String, _
                                     ByRef lstIECollection As List(Of String))
        Dim objSubKey As Object
        Dim strIEVersion As String
        Dim strSubKey As String = String.Empty

        Dim strIEBuildNumber As String
        Dim strIEFilePath As String

        strIEVersion = String.Empty
        strIEBuildNumber = String.Empty
        strIEFilePath = ""
        objSubKey = Nothing

        Try
            objProcessingDlg.SetReportDescription(String.Format("Collecting Internet Explorer Information for {0}... {1}Processing: {2}", DataComHelper.Quotes(mstrDomainName), vbNewLine, strHostName))

            ' Prefers svcVersion and falls back to Version when svcVersion is empty; when
            ' svcVersion is present, it is read from the registry twice.
            If (DataComHelper.ISEmpty(GetRegistryKeyValue(strHostName, IE_KEY_VALUE, "svcVersion"))) Then
                strIEVersion = GetRegistryKeyValue(strHostName, IE_KEY_VALUE, "Version")
            Else
                strIEVersion = GetRegistryKeyValue(strHostName, IE_KEY_VALUE, "svcVersion")
            End If

            ' Three entries are added in this order even when a value is empty, for example "Build
            ' number: ", unless an exception stops the method part-way.
            lstIECollection.Add("Version: " & strIEVersion)

            strIEBuildNumber = GetRegistryKeyValue(strHostName, IE_KEY_VALUE, "Build")
            lstIECollection.Add("Build number: " & strIEBuildNumber)

            ' The install folder comes from the App Paths entry for IEXPLORE.EXE, not from the
            ' Internet Explorer key.
            strIEFilePath = GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\App paths\IEXPLORE.EXE", "Path")
            lstIECollection.Add("Location: " & strIEFilePath)

        Catch ex As Exception
            ' Entries added before an exception stay in the caller's list.
            mGlob.WriteToLog(Err.Number, ex.Message, "InventoryReports", "CollectIEInformation")
        End Try

    End Sub


    '''' <summary>
    '''' Gets MS Office information for specified host.
    '''' </summary>
    '''' <param name="strHostName">Specifies a host name.</param>
    '''' <param name="strDomainName">Specifies a domain for the current host name.</param>
    Public Function CollectMSOfficeInformation(ByVal strHostName As String, _
                                               ByVal strDomainName As String, _
                                               ByVal strDBName As String, _
                                               ByRef varErrorInfo As Object, _
                                               ByRef lstMSOfcInfo As List(Of String)) As Boolean
        'Declare variable for Microsoft Office properties.
        Dim IsMSOfficeQuerySucceeded As Boolean
        Dim objWMIService As Object = Nothing
        Dim objItems As Object
        Dim objItem As Object

        Dim strMSOfcDescr As String = String.Empty
        Dim strMSOfcVersion As String = String.Empty
        Dim strMSOfcLocation As String = String.Empty

        Dim objInstalledWindowsProgramsAL As New List(Of InstalledProgram)
        ' Holds installed-program display names that contain "Microsoft Office"; each name drives
        ' one WMI lookup.
        Dim lstMSOffice As New List(Of String)

        Try
            objProcessingDlg.SetReportDescription(String.Format("Collecting MS Office Information for {0}... {1}Processing: {2}", DataComHelper.Quotes(mstrDomainName), vbNewLine, strHostName))

            ' Without registry access this list stays empty, so no WMI query runs and the function
            ' returns False with lstMSOfcInfo unchanged.
            If (DataComHelper.IsRegistryAccessAllowed(strHostName, INSTALLED_APPLICATION_REGISTRY_KEY, 0)) Then

                ' The remote LocalMachine hive is opened in a Using block, so its handle is
                ' released as soon as the program list is built.
                Using regLocalMachine As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName)
                    objInstalledWindowsProgramsAL = InstalledProgram.InternalGetInstalledPrograms(False, regLocalMachine)
                End Using

                For Each oInstalledProgram As InstalledProgram In objInstalledWindowsProgramsAL
                    ' String.Contains is case-sensitive and ordinal, so only names with exactly
                    ' "Microsoft Office" in them are kept.
                    If (oInstalledProgram.DisplayName.Contains("Microsoft Office")) Then
                        lstMSOffice.Add(oInstalledProgram.DisplayName)
                    End If
                Next
            End If

            'Enumerate the resulting collection.
            If Not lstMSOffice.Count = 0 Then

                For Each strMSOffice As String In lstMSOffice
                    ' A fresh WMI connection is opened for every matching display name.
                    If (DataComHelper.WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, _
                                                     objWMIService, varErrorInfo)) Then

                        'Query the Win32_Product class for the installed MS Office product.
                        objItems = objWMIService.ExecQuery("SELECT Caption, Version, InstallLocation FROM Win32_Product where Caption like " & DataComHelper.Quotes(strMSOffice) & "And InstallLocation like '%Microsoft Office%'")


                        objProcessingDlg.SetReportDescription(String.Format("Collecting MS Office Information for {0}... {1}Processing: {2}", DataComHelper.Quotes(mstrDomainName), vbNewLine, strHostName))

                        'Enumerate the resulting collection.
                        If objItems IsNot Nothing Then
                            If objItems.Count > 0 Then
                                ' Each WMI product adds up to three entries, each only when its
                                ' value is not null. The entry count therefore varies, which
                                ' changes how the caller's row merge lines up.
                                For Each objItem In objItems
                                    'Get the name of MS office.
                                    If Not IsDBNull(objItem.Name) Then
                                        strMSOfcDescr = objItem.Name
                                        lstMSOfcInfo.Add("Name: " & strMSOfcDescr)
                                    End If
                                    'Get the version of MS office.
                                    If Not IsDBNull(objItem.Version) Then
                                        strMSOfcVersion = objItem.Version
                                        lstMSOfcInfo.Add("Version: " & strMSOfcVersion)
                                    End If
                                    'Get the location of MS office.
                                    If Not IsDBNull(objItem.InstallLocation) Then
                                        strMSOfcLocation = objItem.InstallLocation
                                        lstMSOfcInfo.Add("Location: " & strMSOfcLocation)
                                    End If
                                Next
                                ' The flag is overwritten on each pass, so the result reflects
                                ' only the last display name queried.
                                IsMSOfficeQuerySucceeded = True
                            Else
                                IsMSOfficeQuerySucceeded = False
                                varErrorInfo = New Object(1) {}
                                varErrorInfo(0) = -1
                                varErrorInfo(1) = "No Microsoft Office Information available or WMI returned an error."
                            End If
                        End If
                    Else
                        ' Connection errors are logged per display name and then cleared, so one
                        ' failure is not recorded twice.
                        If Not IsNothing(varErrorInfo) Then

                            DataComHelper.SetErrorInfo(strDBName, strHostName, mstrTabName, "Connect to computer", varErrorInfo(0), _
                                         varErrorInfo(1), "InventoryReports", "GetOSInfo", "OSInfos", TimeStamp)
                            varErrorInfo = Nothing
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' An exception stops the remaining names; entries already added stay in lstMSOfcInfo.
            mGlob.WriteToLog(Err.Number, ex.Message, "InventoryReports", "InsertMSOfficeInformation")
        End Try

        ' False when no Office name was found, registry access was denied, or the last query
        ' returned nothing.
        CollectMSOfficeInformation = IsMSOfficeQuerySucceeded

        objWMIService = Nothing
        objItems = Nothing
        objItem = Nothing

    End Function

#End Region

End Class
