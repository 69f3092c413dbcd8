' Builds and handles a WPF host-selection page. Hosts recorded for a domain in the back-end
' database (Access through ADODB, or SQL) become checkbox nodes in a tree, and checking or
' unchecking them keeps dictSelectedHosts in step, keyed by host name. A connection check
' validates the entered details, confirms the machine with IsHostingComputerSystem, records it in
' the connection table, the database and ConnectionDetails.xml, and reports back to the UI thread
' through the Dispatcher. Credentials for the selected hosts can be written out. Performance
' counters for a host or VM are read from and rewritten into the shared CounterTable, where rows
' with an empty VMName belong to the host itself.
#Region "Imports"

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common

#End Region
Partial Public Class PgHostSelection

    Inherits Page

    ''' <summary>
    ''' Selected hosts keyed by the checkbox text (the host name); each value is the four-item Tag
    ''' array built in AddNodesForAD. Host_Checked adds entries and Host_UnChecked removes them, so
    ''' the dictionary mirrors the checked boxes.
    ''' </summary>
    Private dictSelectedHosts As Dictionary(Of String, String())
    ''' <summary>
    ''' Tree item that LoadServers fills with the computers of the selected domain.
    ''' </summary>
    Private DomainItem As TreeViewItem
    ''' <summary>
    ''' Connection inputs read by CheckConnection; _GroupName is handed on as the server name and
    ''' _IsLocalBinding as the use-login-details flag.
    ''' </summary>
    Private _ServerName As String
    Private _DomainName As String
    Private _GroupName As String
    Private _IsNTLoginSelected As Boolean
    Private _IsLocalBinding As Boolean

    ''' <summary>
    ''' Hosts saved successfully, mapping host name to the address found for it;
    ''' AddHostIntoConnectionTable keeps at most one entry per name regardless of letter case.
    ''' </summary>
    Private dictSuccesHost As New Dictionary(Of String, String)

    '' <summary> 
    '' Function: AddNodesForAD 
    '' Description: Function for add all windows host 
    '' Parameter:  ATTree as TreeViewItem,ServerName as String
    '' Return value : 
    '' Created On : 06/24/2010

    Public Function AddNodesForAD(ByRef ATTree As TreeViewItem, ByRef strDomainName As String, ByVal blnLocalCred As Boolean)

        ' Reads the hosts stored for strDomainName and appends one checkbox node per row to
        ' ATTree; any failure is logged rather than raised, and the Finally block still runs.
        Dim blnAdodbConnBackEnd As Boolean
        Dim objAdodbConnBackEnd As Object = Nothing

        Dim objAdodbRSBackEnd As Object = Nothing
        Dim ChildFoldernode As System.Windows.Controls.TreeViewItem
        Dim strServerURN As String = String.Empty
        Dim blnIsHostExist As Boolean = False

        Try
            ChildFoldernode = New System.Windows.Controls.TreeViewItem
            strServerURN = strDomainName
            strDomainName = strServerURN

            ' The Access back end is opened through ADODB on the HyperVMain.lst file; otherwise
            ' the SQL database named by ADConnectionManager is used.
            If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.AccessDB Then

                objAdodbConnBackEnd = CreateObject("ADODB.Connection")
                objAdodbRSBackEnd = CreateObject("ADODB.Recordset")

                blnAdodbConnBackEnd = mGloblive.OpenConnection(objAdodbConnBackEnd, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
            Else
                blnAdodbConnBackEnd = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objAdodbConnBackEnd, ADConnectionManager.GetSQLDBName)
            End If

            If blnAdodbConnBackEnd = True Then
                If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.AccessDB Then
                    ' Apostrophes in the domain are doubled so the name stays one SQL literal,
                    ' e.g. O'Neil becomes 'O''Neil'. The SQL branch reads the same table under the
                    ' configured prefix plus MainDBtblADServers.
                    blnIsHostExist = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objAdodbRSBackEnd, "Select distinct * from tblADServers where DomainName='" + Replace(strDomainName, "'", "''") + "'", objAdodbConnBackEnd, 0, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnIsHostExist = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objAdodbConnBackEnd, objAdodbRSBackEnd, "Select distinct * from [" + ADConnectionManager.GetSQLTablesName + "MainDBtblADServers] where DomainName='" + Replace(strDomainName, "'", "''") + "'")
                End If
                If blnIsHostExist Then
                    ' Each row becomes a TreeViewItem tagged HOST whose header is a horizontal
                    ' StackPanel holding a checkbox labelled with the Host Name column.
                    Do While Not objAdodbRSBackEnd.EOF
                        Dim newchildnode As New System.Windows.Controls.CheckBox
                        Dim chkImgStack As StackPanel
                        chkImgStack = New System.Windows.Controls.StackPanel()
                        chkImgStack.Orientation = Orientation.Horizontal

                        Dim HostImage As New System.Windows.Controls.TextBlock
                        chkImgStack = New System.Windows.Controls.StackPanel()
                        chkImgStack.Orientation = Orientation.Horizontal
                        HostImage = New System.Windows.Controls.TextBlock()
                        newchildnode = New System.Windows.Controls.CheckBox()
                        newchildnode.Height = 15

                        ' Both handlers read the checkbox Content as the dictionary key, so the
                        ' label must stay the bare host name.
                        AddHandler newchildnode.Checked, AddressOf Host_Checked
                        AddHandler newchildnode.Unchecked, AddressOf Host_UnChecked

                        newchildnode.Content = objAdodbRSBackEnd("Host Name").value
                        newchildnode.Margin = New Thickness(5, 0, 0, 0)

                        ' Tag layout read back by the check handlers: domain, Username, Password
                        ' as they stand when the row is read, and the local-credential flag as the
                        ' text True or False.
                        Dim strValues() As String = {strDomainName, Username, Password, CStr(blnLocalCred)}

                        newchildnode.Tag = strValues
                        chkImgStack.Children.Add(newchildnode)

                        ChildFoldernode = New System.Windows.Controls.TreeViewItem()
                        Dim sitenodechildnode As New System.Windows.Controls.TreeViewItem()
                        ChildFoldernode.Header = chkImgStack
                        ChildFoldernode.Tag = "HOST"
                        ChildFoldernode.Margin = New Thickness(4)

                        ATTree.Items.Add(ChildFoldernode)
                        chkImgStack = Nothing
                        objAdodbRSBackEnd.MoveNext()
                    Loop
                End If
                If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.AccessDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(objAdodbRSBackEnd, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objAdodbRSBackEnd)
                End If
                If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.AccessDB Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objAdodbConnBackEnd)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objAdodbConnBackEnd)
                End If
            End If
        Catch ex As Exception

            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        Finally
            ' Runs on success and failure alike: drops the item at index 0, which comes before
            ' every host node appended above, and if nothing is left UpdateEmptyNode is called on
            ' the tree.
            ATTree.Items.RemoveAt(0)
            If ATTree.Items.Count = 0 Then
                UpdateEmptyNode(ATTree)
            End If

            If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.AccessDB Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objAdodbRSBackEnd, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objAdodbRSBackEnd)
            End If
            If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.AccessDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objAdodbConnBackEnd)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objAdodbConnBackEnd)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Fills DomainItem with the computers of SelectedDomain, then queues UpdateStatus on the UI
    ''' thread with BeginInvoke, which returns without waiting for it.
    ''' </summary>
    Sub LoadServers()
        Try
            GetComputerinDomainAD(Me.DomainItem, Me.SelectedDomain, "Computers")

            Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateStatus), New Object() {})
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Sub

    '' <summary> 
    '' Function: GetComputerinDomainAD 
    '' Description: Function for get all host  windows 
    '' Parameter:  
    '' Return value : 
    '' Created On : 06/24/2010

    Private Function GetComputerinDomainAD(ByRef ATTree As TreeViewItem, ByRef strADDomainName As String, Optional ByRef Group As String = "computers", Optional ByRef ISCiscoGroupSelected As Boolean = False)
        Try
            Dim tempChildNode As New System.Windows.Forms.TreeNode()

            Dim strAdDomainTemp As String = String.Empty


            strAdDomainTemp = strADDomainName
            Dim strBackEnd As String = String.Empty
            If ADConnectionManager.BackEndDatabase = CertiDashEnums.DBType.SQLDB Then
                strBackEnd = "MainDB"
            End If

            ' Enumerates the domain through dlg02 with the server-enumeration user, password and
            ' local-binding setting from ADConnectionManager, passing both the WPF tree item and a
            ' fresh Windows Forms TreeNode; errors are logged with the exception message.
            dlg02.GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTree, tempChildNode, False, Group, strADDomainName, True)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetComputerinDomainAD")

        End Try

    End Function

    ''' <summary>
    ''' Adds the host only when the box is really checked and not already present, so a repeated
    ''' Checked event leaves the first stored Tag array in place.
    ''' </summary>
    Private Sub Host_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim rb As New CheckBox
        Dim key As String = String.Empty
        Dim str() As String
        ' e.OriginalSource is cast to CheckBox; a source of another type throws here, outside the
        ' Try.
        rb = CType(e.OriginalSource, CheckBox)
        key = CStr(rb.Content)

        str = rb.Tag

        Try
            If rb.IsChecked() = True Then
                If Not dictSelectedHosts.ContainsKey(key) Then
                    dictSelectedHosts.Add(key, str)

                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try

    End Sub

    ''' <summary>
    ''' Removes the host by its label when the box is cleared; a name not in the dictionary is
    ''' ignored.
    ''' </summary>
    Private Sub Host_UnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim rb As New CheckBox
        Dim key As String = String.Empty
        Dim str() As String
        rb = CType(e.OriginalSource, CheckBox)
        key = CStr(rb.Content)

        str = rb.Tag
        If rb.IsChecked = False Then
            If dictSelectedHosts.ContainsKey(key) Then
                dictSelectedHosts.Remove(key)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers one host: updates the login profile, resolves its address, makes sure
    ''' ConnectionDetails.xml exists, saves the connection and records the host in dictSuccesHost.
    ''' CheckConnection passes _GroupName as strServerName.
    ''' </summary>
    Private Sub AddHostIntoConnectionTable(ByVal HostName As String, ByVal strDomainName As String, ByVal strServerName As String, ByVal intUseNTLogin As Boolean, ByVal UseLoginDetails As Boolean)
        Dim hostDuplicated As Boolean
        Dim strHostip As String = ""
        Dim strServer As String = ""
        Dim strProtocolname As String
        Try

            strProtocolname = "Connected"
            strServer = strServerName
            ' With login details and a server name the profile is always added; without login
            ' details it is added only when a profile for the domain already exists. In both cases
            ' the host's temporary entry is removed, and an empty server name skips the profile
            ' step.
            If UseLoginDetails = True And strServerName <> String.Empty Then

                ProfileManagment.AddProfile(strDomainName, strServerName)
                ADConnectionManager.RemoveEntryFromTempTable(HostName)
            Else
                If Not strServerName = String.Empty Then
                    Dim IsProfileExists As Boolean = ProfileManagment.IsProfileExists(strDomainName)
                    If IsProfileExists = True Then
                        ProfileManagment.AddProfile(strDomainName, strServerName)
                        ADConnectionManager.RemoveEntryFromTempTable(HostName)
                    End If

                End If

            End If
            ' GET HOST IP ADDRESS
            Utilities.GetHostMachineInfo(HostName, strDomainName, strServer, strHostip)
            ' Check whether the connection profile exists and create a new profile if it doesn't. Add the selected host into it
            If CheckandCreateCollectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), HostName, 0, intUseNTLogin, strDomainName, UseLoginDetails, strProtocolname) Then


                ' Only after the connection table accepts the host is the whole table written to
                ' the database and the host recorded as a success.
                If ADConnectionManager.SaveInConnectionTable(Nothing, HostName, strHostip, 0, intUseNTLogin, strDomainName, UseLoginDetails, strProtocolname, strServerName, True, True) = True Then
                    ' Save into DB here
                    mGlob.SaveConnectionIntoDB(ADConnectionManager.ConnectionTable)
                    hostDuplicated = False
                    ' Dictionary keys compare case-sensitively by default, so this loop catches
                    ' case variants: with HV01 stored, hv01 sets hostDuplicated and is not added,
                    ' keeping the first address.
                    For Each strInnerHostName In dictSuccesHost.Keys
                        If String.Equals(strInnerHostName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                            hostDuplicated = True
                            Exit For
                        End If
                    Next
                    If dictSuccesHost.ContainsKey(HostName) = False Then
                        If hostDuplicated = False Then
                            dictSuccesHost.Add(HostName, strHostip)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoConnectionTable")
        End Try
    End Sub

    '' <summary>
    '' Function: CheckandCreateCollectionSettings()
    '' Description: Function will be used to chck the Cllection Settings file availability. If it is not available, then
    '' the function will create a new file
    '' Parameter: 
    '' Connection details file path
    '' Host name ( Win32Hypervisor Name or VM Name or SCVMM Name)
    '' VMVersion Number ( 1 for Win32HyperVisor, 2 for VM and 3 for SCVMM )
    '' Authentication Type ( 0 for NTLM and 1 for Basic )
    '' Domain Name
    '' Use of Login Details
    '' Protocol (WMI \ PowerShell)
    '' Return value : True or False
    '' Created On : 06/24/2010
    Private Function CheckandCreateCollectionSettings(ByVal ConnectionFilePath As String, ByVal HostName As String, ByVal VMVersionNumber As Integer, ByVal AuthType As Boolean, ByVal DomainName As String, ByVal WithLoginDetails As Boolean, ByVal strProtocol As String) As Boolean
        ' Creates the file from an empty DataSet named CONNECTIONPROFILE when it is missing and
        ' leaves an existing file untouched; returns True in both cases and False only when the
        ' write throws.
        Dim ConnectionSetting As New DataSet("CONNECTIONPROFILE")
        Dim returnValue As Boolean = False
        Try

            ' Block to check whether the connection profile file exists. If doesn't exist, it will 
            ' create a new file. If it exists, then set a flag as it exists
            If Not IO.File.Exists(ConnectionFilePath) Then
                ConnectionSetting.WriteXml(ConnectionFilePath)
                returnValue = True
            Else
                returnValue = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            ConnectionSetting = Nothing

        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Runs the whole connection check and reports through the Dispatcher: the success or failure
    ''' handler runs on the UI thread, and Invoke waits for it before returning.
    ''' </summary>
    Private Sub CheckConnection()
        Dim strTempString As String = ""
        Try
            ' Check domain name and server name - WITH DNS
            If ValidateContextDetails(strTempString) = True Then
                ' The machine must pass IsHostingComputerSystem with the server, domain, group and
                ' NT-login choice before anything is saved; otherwise failed credentials are
                ' reported.
                If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(_ServerName, _DomainName, _GroupName, "", _IsNTLoginSelected) Then
                    ' Order matters here: the host goes into the connection table first, the XML
                    ' file is written next, and only then is success reported.
                    AddHostIntoConnectionTable(Me._ServerName, Me._DomainName, Me._GroupName, Me._IsNTLoginSelected, Me._IsLocalBinding)
                    ' Save entry into XML File
                    mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))

                    Me.Dispatcher.Invoke(New Action(AddressOf OnSuccessfulConnection))

                Else
                    ' This popup will come only when the input computer server or the selected computer is not a proper 
                    ' VM Server or we do not have proper connection
                    Me.Dispatcher.Invoke(New Action(AddressOf OnFailedCredentials))

                End If

            Else
                Me.Dispatcher.Invoke(New Action(Sub()
                                                End Sub))

            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CheckConnection")
            ' Any exception is logged and reported through the same failed-credentials handler as
            ' a rejected host.
            Me.Dispatcher.Invoke(New Action(AddressOf OnFailedCredentials))
        End Try

    End Sub


    ''' <summary>
    ''' Handles both Checked and Unchecked: the username and password fields are enabled only when
    ''' NT login is cleared; an indeterminate state leaves isChecked False, so they are disabled.
    ''' </summary>
    Private Sub IsNTLogin_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles IsNTLogin.Unchecked, IsNTLogin.Checked
        Dim isChecked As Boolean
        Try

            If IsNTLogin.IsChecked = True Then
                isChecked = False
            ElseIf IsNTLogin.IsChecked = False Then
                isChecked = True
            End If
            txtUsername.IsEnabled = isChecked
            lblUsername.IsEnabled = isChecked
            txtPassword.IsEnabled = isChecked

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For each selected host that has a non-null entry in HostsCredentials, splits the user and
    ''' password out of it and writes a credential through mGlob.StoreCredentials, passing
    ''' strDomainName as the target each time.
    ''' </summary>
    Private Sub AddHostIntoWindowsCredentials(ByVal strDomainName As String)
        Dim _credentials As Object
        Dim strDomainNameTemp As String = String.Empty
        Dim strHostName As String
        Dim temp As String
        Dim arruserNamePassword() As String
        Try

            HostDomains.TryGetValue(strDomainName, strDomainNameTemp)
            For Each strHostName In dictSelectedHosts.Keys
                temp = String.Empty
                If Not HostsCredentials.TryGetValue(strHostName, temp) OrElse temp Is Nothing Then
                    Continue For
                End If
                'For passwords with '|' char: the value is user|password|IsLocal, so the
                ' last field is dropped before the user is split from the password.
                arruserNamePassword = temp.Substring(0, temp.LastIndexOf("|"c)).Split(New Char() {"|"c}, 2)
                _credentials = New mGlob.StoreCredentials
                _credentials.WriteCredential(strDomainName, arruserNamePassword(0), arruserNamePassword(1), "")
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoWindowsCredentials")
        End Try
    End Sub

    '******************* VIEWCOUNTER ***********************


    ''' <summary>
    ''' Get the Host counter names from Datatable
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub GetHostCounterFromDataTable(ByRef lstCounterCategory As System.Collections.Generic.List(Of CounterCategoryClass), ByVal strHost As String)

        ' Appends to the caller's list, without clearing it, every CounterTable row for strHost
        ' with an empty VMName, i.e. the host-level counters. Column and property names cross:
        ' CounterVariable fills CounterName and CounterName fills CounterCategory.
        Dim __TempDataRows As DataRow() = Nothing
        Dim strRowFilter As String = ""
        Dim R As DataRow
        Try
            ' Nothing is added when CounterTable is missing or has no rows.
            If Not IsNothing(CounterTable) Then

                If CounterTable.Rows.Count > 0 Then
                    strRowFilter = "HostName =" & Hyper_V_Suite_Common.mGlob.Quotes(strHost) & "AND  VMName ='" & String.Empty & "'"
                    __TempDataRows = CounterTable.Select(strRowFilter)
                    If __TempDataRows.Length > 0 Then
                        For Each R In __TempDataRows
                            lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = R("HostName").ToString, .CounterName = R("CounterVariable").ToString, .CounterCategory = R("CounterName").ToString, .Attributes = R("Attributes").ToString})
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostCounterFromDataTable")
        End Try
    End Sub
    ''' <summary>
    ''' Gteting VM names from Datatable
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetVMCounterFromDataTable(ByRef lstCounterCategory As System.Collections.Generic.List(Of CounterCategoryClass), ByVal strHost As String, ByVal strVMName As String)
        ' Same lookup as GetHostCounterFromDataTable but for one VM on strHost, also copying
        ' VMName. Example: a VM named Bob's VM is matched with VMName ='Bob''s VM'.
        Dim __TempDataRows As DataRow() = Nothing
        Dim strRowFilter As String = ""
        Dim R As DataRow
        Try
            If Not IsNothing(CounterTable) Then

                If CounterTable.Rows.Count > 0 Then
                    ' Single quotes in strVMName are doubled so the name stays one filter literal.
                    strRowFilter = "HostName =" & Hyper_V_Suite_Common.mGlob.Quotes(strHost) & "AND  VMName ='" & Replace(strVMName, "'", "''") & "'"
                    __TempDataRows = CounterTable.Select(strRowFilter)
                    If __TempDataRows.Length > 0 Then
                        For Each R In __TempDataRows
                            lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = R("HostName").ToString, .VMName = R("VMName").ToString, .Attributes = R("Attributes").ToString, .CounterName = R("CounterVariable").ToString, .CounterCategory = R("CounterName").ToString})
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMCounterFromDataTable")
        End Try

    End Sub
    ''' <summary>
    ''' Load the counters 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadCounters()
        ' The four category names are handed to FillCountersForHost or FillCountersForVM.
        Dim counters As New System.Collections.Generic.List(Of String)
        Try

            counters.Add("Memory")
            counters.Add("Processor")
            counters.Add("Network")
            counters.Add("Storage")

            ' Get the existing Counter from datatable
            lstCounterCategory = New List(Of CounterCategoryClass)
            ' Get the Host counters from the datatable
            If IS_HOST = True Then
                ' lstCounterCategory is rebuilt on every call and then filled from CounterTable;
                ' IS_HOST is tested first, so it wins if both flags are set, and with neither set
                ' the list stays empty and no counters are filled.
                GetHostCounterFromDataTable(lstCounterCategory, SelectedHost)
                ' Get the VM Counters from the datatable
            ElseIf IS_VM = True Then
                GetVMCounterFromDataTable(lstCounterCategory, SelectedHost, SelectedVM)
            End If

            If IS_HOST = True Then

                FillCountersForHost(SelectedHost, counters)

                ' Get the Host info
                AddFavTreeForHost(SelectedHost)

            ElseIf IS_VM = True Then
                ' Only the VM path shows the VM counter group, and it also builds a summary tree
                ' besides the favourites tree.
                tbGroupForVMCounter.Visibility = System.Windows.Visibility.Visible
                FillCountersForVM(SelectedHost, counters)
                AddFavTreeForVM(SelectedHost)
                AddSummaryTreeForVM(SelectedHost)

            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Load Counters")
        End Try
    End Sub

    ''' <summary>
    ''' Adding counterName in listview
    ''' </summary>
    ''' <param name="lstCounterCategory"></param>
    ''' <param name="strHostName"></param>
    ''' <remarks></remarks>
    Private Sub AddCounterIntoListview(ByVal lstCounterCategory As System.Collections.Generic.List(Of CounterCategoryClass), ByVal strHostName As String)

        ' Replaces the host-level rows for strHostName in CounterTable with the items in
        ' lstCounterCategory, then refreshes the list view from the table. An empty list returns
        ' without touching the table, so it cannot be used to clear a host's counters.
        Dim lstCounter As System.Collections.Generic.List(Of CounterClass) = New System.Collections.Generic.List(Of CounterClass)
        Dim M_DataRows As DataRow() = Nothing
        Dim M_DataRows_Host As DataRow() = Nothing
        Dim strRowsFilter As String = ""
        Dim m_DataColumn As DataColumn
        Dim m_DataColumnCountervar As DataColumn
        Dim m_DataColumncounterName As DataColumn
        Dim m_DataColumnHostName As DataColumn
        Dim m_DataColumnsAttributes As DataColumn
        Dim r As DataRow

        Try
            If Not lstCounterCategory.Count = 0 Then
                ' Creates CounterTable if needed and adds any missing string column, in the order
                ' HostName, VMName, CounterName, CounterVariable, Attributes.
                If IsNothing(CounterTable) Then
                    CounterTable = New DataTable
                End If
                If Not CounterTable.Columns.Contains("HostName") Then
                    m_DataColumnHostName = New DataColumn
                    m_DataColumnHostName.ColumnName = "HostName"
                    m_DataColumnHostName.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(m_DataColumnHostName)
                End If
                If Not CounterTable.Columns.Contains("VMName") Then
                    m_DataColumn = New DataColumn
                    m_DataColumn.ColumnName = "VMName"
                    m_DataColumn.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(m_DataColumn)
                End If
                If Not CounterTable.Columns.Contains("CounterName") Then
                    m_DataColumncounterName = New DataColumn
                    m_DataColumncounterName.ColumnName = "CounterName"
                    m_DataColumncounterName.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(m_DataColumncounterName)
                End If
                If Not CounterTable.Columns.Contains("CounterVariable") Then
                    m_DataColumnCountervar = New DataColumn
                    m_DataColumnCountervar.ColumnName = "CounterVariable"
                    m_DataColumnCountervar.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(m_DataColumnCountervar)
                End If


                If Not CounterTable.Columns.Contains("Attributes") Then
                    m_DataColumnsAttributes = New DataColumn
                    m_DataColumnsAttributes.ColumnName = "Attributes"
                    m_DataColumnsAttributes.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(m_DataColumnsAttributes)
                End If


                ' Rows with this host name and an empty VMName are the host's own counters; Select
                ' returns an array, so removing its rows from the table while looping is allowed.
                strRowsFilter = "HostName ='" & strHostName & "' AND VMName ='" & String.Empty & "'"
                M_DataRows = CounterTable.Select(strRowsFilter)


                If M_DataRows.Length > 0 Then
                    For Each r In M_DataRows
                        CounterTable.Rows.Remove(r)
                    Next
                End If

                For Each counterCat As CounterCategoryClass In lstCounterCategory
                    ' Rows.Add fills columns by position, so the values land correctly only when
                    ' the table's columns are in the order created above; each row takes its host
                    ' name from the item, not strHostName, with an empty VMName.
                    CounterTable.Rows.Add(counterCat.HostName, "", counterCat.CounterCategory, counterCat.CounterName, counterCat.Attributes)
                Next
                AddCounterToListViewFromDataTable(CounterTable)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterIntoListview")
        End Try

    End Sub

End Class
