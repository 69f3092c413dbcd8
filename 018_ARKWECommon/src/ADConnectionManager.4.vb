Imports System.DirectoryServices.AccountManagement
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.Management
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports Pelvera.Windows.Management
Imports System.IO

Partial Public Class ADConnectionManager

#Region "Public Function/Subroutines"
    ''' <summary>
    ''' Updates the domain connection table
    ''' </summary>
    ''' <param name="strDomainName">Domain name to be updated</param>
    ''' <param name="ConnectionState">Connection state</param>
    Public Shared Sub UpdateConnectionTable(ByVal strDomainName As String, ByVal ConnectionState As String)
        Try
            If Not String.IsNullOrEmpty(strDomainName) Then
                If ConnectionTable.Rows.Count > 0 Then
                    ' Rows.Find needs a primary key on ConnectionTable and returns Nothing for an
                    ' unknown name. IndexOf then gives -1 and Rows(-1) throws. The catch only logs
                    ' this, so the status is left unchanged.
                    Dim IndexValue As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                    ConnectionTable.Rows(IndexValue)("Connection Status") = ConnectionState
                    ' AcceptChanges marks the row Unchanged, so the new status does not show as a
                    ' pending modification when the table is later saved.
                    ConnectionTable.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Loads existing connections from the tblADConnection table
    ''' </summary>
    ''' <param name="dgStore">Datagridview that stores the processed entries</param>
    ''' <remarks>This loads all the available, connected and unconnected profiles. It doesn't matter if they are connected or not</remarks>
    Public Shared Sub LoadExistingConnection(ByRef dgStore As DataGridView)
        Dim drResult As DataRow()
        Try
            If ConnectionTable.Rows.Count <= 0 Then
                dgStore.Rows.Clear()
            Else
                Dim strPassword As String
                Dim intCount As Integer

                dgStore.Rows.Clear()
                ' Rows with an empty domain name are left out of the grid.
                drResult = ConnectionTable.Select("[Domain Name] <>" + mGlob.Quotes(""))
                intCount = 0
                ' intCount is the index of the grid row just added. This holds because the grid is
                ' cleared before the loop.
                For Each rowIndex As DataRow In drResult
                    dgStore.Rows.Add()
                    dgStore.Rows(intCount).Cells("DomainName").Value = rowIndex.Item("Domain Name").ToString()
                    dgStore.Rows(intCount).Cells("UserName").Value = rowIndex.Item("User Name").ToString()
                    ' The password is reset for each row so a previous row's value cannot carry
                    ' over.
                    strPassword = String.Empty
                    SetPassWordChar(rowIndex.Item("User Name").ToString(), strPassword, rowIndex.Item("Domain Name").ToString())
                    dgStore.Rows(intCount).Cells("Password").Value = strPassword
                    dgStore.Rows(intCount).Cells("ConnectionStatus").Value = rowIndex.Item("Connection Status").ToString()
                    ' Only the exact, case-sensitive text "Connected" shows green. Any other
                    ' status, including an empty one, shows red.
                    If String.Equals(rowIndex.Item("Connection Status").ToString(), "Connected") Then
                        dgStore.Rows(intCount).Cells("ConnectionStatus").Style.ForeColor = Color.Green
                    Else
                        dgStore.Rows(intCount).Cells("ConnectionStatus").Style.ForeColor = Color.Red
                    End If
                    dgStore.Rows(intCount).Cells("ForestName").Value = rowIndex.Item("Forest Name").ToString()
                    intCount += 1
                Next
                dgStore.Refresh()
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingConnection")
        Finally
            drResult = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes an entry from the tblADConnection table
    ''' </summary>
    ''' <param name="DomainName">Domain name</param>
    ''' <param name="dgGrid">Datagridview</param>
    ''' <remarks>This removes connection and profile from the table. To delete only profile see - DeleteProfile function</remarks>
    Public Shared Sub DeleteConnectionEntry(ByVal DomainName As String, ByVal dgGrid As DataGridView)
        Dim drResult As DataRow()
        Try
            ' With an empty table the method exits before prompting, and the grid is not reloaded.
            If ConnectionTable.Rows.Count <= 0 Then
                Exit Sub
            End If
            If MessageBox.Show("Do you want to delete '" & DomainName & "' from the list?", "ARKWE", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                drResult = ConnectionTable.Select("[Domain Name]=" + mGlob.Quotes(DomainName))
                For Each rowIndex As DataRow In drResult
                    ' Remove detaches the row instead of marking it Deleted, so the removal is not
                    ' reported as a pending deletion. Every row with that domain name is removed.
                    ConnectionTable.Rows.Remove(rowIndex)
                Next
            End If
            ' The grid is rebuilt even when the user answers No.
            LoadExistingConnection(dgGrid)
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteConnectionEntry")
        Finally
            drResult = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Launches the new connection form 
    ''' </summary>
    ''' <param name="dgGrid">Datagridview that shows the connections</param>
    ''' <remarks>This opens up the connection dialog</remarks>
    Public Shared Sub MakeNewConnection(ByVal dgGrid As DataGridView)
        Try
            Dim frmReport As frmEnumeration = New frmEnumeration()
            frmReport.Text = "Add domain/server"
            frmReport.OperationMode = 0
            ' The grid is reloaded only when the dialog closes with OK.
            If frmReport.ShowDialog = DialogResult.OK Then
                LoadExistingConnection(dgGrid)
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeNewConnection")
        End Try
    End Sub
#End Region
#Region "LDAP Related functions"
    ''' <summary>
    ''' Establishes LDAP connection to the domain or the server.
    ''' </summary>
    Public Shared Function EstablishLDAPConnection(ByVal dgConnectEntries As DataGridView) As Boolean
        Dim ret As Boolean = False
        Dim bTempProfileEx As Boolean = False
        Try

            ' Status text is sent through Invoke when called off the UI thread, because the
            ' updater's controls belong to the UpdaterUI thread.
            If processupdater.UpdaterUI.InvokeRequired Then
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                      processupdater.OnProcessStatusUpdate("Connecting...")
                                                                      processupdater.OnProcessStatusUpdate("Initializing connection....")
                                                                  End Sub))
            Else
                processupdater.OnProcessStatusUpdate("Connecting...")

                processupdater.OnProcessStatusUpdate("Initializing connection....")

            End If
            ' Clearing the shared credentials first keeps a previous entry's logon from being
            ' reused when this entry yields none.
            ServerEnumUserName = String.Empty
            ServerEnumPassword = String.Empty
            If dgConnectEntries.Rows.Count > 0 Then
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    ' Only the first selected row is connected. With no selection the method
                    ' returns False without prompting.
                    Dim strDomainName As String = dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString
                    Dim strTempUsername As String = dgConnectEntries.SelectedRows(0).Cells("UserName").Value.ToString
                    Dim tempPass As String = String.Empty
                    'Try to get it from the profile first
                    'If profile exist, the get profile information from it. Otherwise use the one that on the datagrid.
                    'Data from the profile will overwrite the data in the datagrid in this case.
                    If ProfileManagment.IsProfileExists(strTempUsername) Then
                        tempPass = ProfileManagment.GetPasswordForProfile(strTempUsername)
                        If MakeBinding(strDomainName, strTempUsername, tempPass, False, processupdater.UpdaterUI, Nothing, False) Then
                            If processupdater.UpdaterUI.InvokeRequired Then
                                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                                      processupdater.OnProcessStatusUpdate("Binding to domain:" + Space(1) + strDomainName)
                                                                                  End Sub))
                            Else
                                processupdater.OnProcessStatusUpdate("Binding to domain:" + Space(1) + strDomainName)

                            End If

                            dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                            dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Green
                            ' The profile credentials are kept in the shared fields, where the
                            ' later computer enumeration reads them.
                            ServerEnumUserName = strTempUsername
                            ServerEnumPassword = tempPass

                            If processupdater.UpdaterUI.InvokeRequired Then
                                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                                      processupdater.OnProcessStatusUpdate("Updating connection information....")
                                                                                  End Sub))
                            Else
                                processupdater.OnProcessStatusUpdate("Updating connection information....")
                            End If
                            UpdateConnectionTable(strDomainName, "Connected")
                            ret = True
                        Else
                            dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                            dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Red
                        End If
                    Else

                        FindLogonContextFromConnectionTable(strDomainName, bTempProfileEx)
                        ServerEnumUserName = strTempUsername
                        If Not TempProfileTable Is Nothing Then
                            If TempProfileTable.Rows.Count > 0 Then
                                ' A matching TempProfileTable row replaces the credentials. Its
                                ' columns are read by position: 1 is the user name, 2 the
                                ' password, and 3 a flag whose text "TRUE" (any case) sets
                                ' bTempProfileEx. Find needs a primary key on the domain name.
                                Dim rowResult As DataRow = TempProfileTable.Rows.Find(strDomainName)
                                If Not rowResult Is Nothing Then
                                    ServerEnumUserName = rowResult(1).ToString
                                    ServerEnumPassword = rowResult(2).ToString
                                    If String.Equals(rowResult(3).ToString, "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                        bTempProfileEx = True
                                    End If
                                End If

                            End If

                        Else
                            FindLogonContextFromConnectionTable(strDomainName, bTempProfileEx)
                        End If


                        ' The password prompt appears only when the temp profile flag is not set
                        ' and no password was found. Cancelling it leaves the password empty,
                        ' which skips ConnectToServer below.
                        If bTempProfileEx = False Then
                            If String.IsNullOrEmpty(ServerEnumPassword) Then
                                Dim frmPasswordConnet As frmPasswordConnect = New frmPasswordConnect(strDomainName, strTempUsername)
                                If frmPasswordConnet.ShowDialog(processupdater.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                    ' The grid's user name is restored here, replacing any user
                                    ' name read from TempProfileTable.
                                    ServerEnumUserName = strTempUsername
                                    ServerEnumPassword = frmPasswordConnet.txtPassword.Text
                                End If
                                frmPasswordConnet.Dispose()
                            End If
                        End If

                        If bTempProfileEx = False Then
                            If Not String.IsNullOrEmpty(ServerEnumUserName) And Not String.IsNullOrEmpty(ServerEnumPassword) Then
                                ConnectToServer(strDomainName, bTempProfileEx, processupdater.UpdaterUI, dgConnectEntries)
                            End If
                        Else
                            ' With the temp profile flag set, ConnectToServer runs even when the
                            ' user name or password is empty.
                            ConnectToServer(strDomainName, bTempProfileEx, processupdater.UpdaterUI, dgConnectEntries)
                        End If


                    End If
                End If
            End If

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EstablishLDAPConnection")
        End Try
        ' Only the profile branch sets ret. A connection made through ConnectToServer still
        ' returns False.
        Return ret
    End Function


    ''' <summary>
    ''' Collects the AD computers from the selected domain or servers. 
    ''' </summary>
    ''' <param name="strDomainName">Domain name/Server name or IP address. If DomainName=.(Dot), then uses tool's IP address before enumeration</param>
    ''' <param name="strDatabaseName">Database file to be saved</param>
    ''' <param name="strSqlResName">SQL Connection name which is used to create connection string</param>
    ''' <param name="DC">Enumerates Domain controllers from AD</param>
    ''' <param name="Server">Enumerates Servers from AD</param>
    ''' <param name="Computers">Enumerates Workstation from AD</param>
    ''' <returns>Returns true if collecting is successful or else false</returns>
    ''' <remarks>Connect to LDAP before calling this function.  This function detect the membership of the specified domain and adjust the LDAP path syntax accordingly. Detects if its the local profile computer name or not.</remarks>
    Public Shared Function CollectADComputersInDomainForSchedule(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSqlResName As String, ByVal DC As Boolean, ByVal Server As Boolean, ByVal Computers As Boolean) As Boolean
        Dim bRet As Boolean = False
        ' Collect Computers in specified site.
        Dim AllWorkstations As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim ServerIsSimpleAuth As Boolean = False
        Dim enumUN As String = ""
        Dim enumPwd As String = ""
        Dim vRet As Long

        Try
            ' The domain's existing rows are deleted first, so the HasData check below normally
            ' finds nothing and enumeration runs. BackEndDatabase 0 targets the unprefixed table.
            ' Any other value targets the SQL table prefixed with strSqlResName.
            If BackEndDatabase = 0 Then
                Zap("tblADServers", strDatabaseName, "DomainName=" & mGlob.Quotes(strDomainName))
            Else
                ZapSQLTable("[" & strSqlResName & "tblADServers]", strDatabaseName, "DomainName=" & mGlob.Quotes(strDomainName))
            End If
            ' Single quotes are doubled so the name stays inside the literal, e.g. ab'c becomes
            ' 'ab''c'.
            Dim sqlQuery As String = "Select * from [" + strSqlResName + "tblADServers] where DomainName='" + Replace(strDomainName, "'", "''") + "'"
            If Not HasData(sqlQuery, strDatabaseName) Then
                ' Credentials come from GetBindingCredentials and are written into the shared
                ' ServerEnum fields. This replaces whatever EstablishLDAPConnection left there.
                GetBindingCredentials(strDomainName, enumUN, enumPwd, ServerIsSimpleAuth)
                ServerEnumUserName = enumUN
                ServerEnumPassword = enumPwd
                'Check again and skip the enumeration
                sqlQuery = "Select * from [" + strSqlResName + "tblADServers] where DomainName='" + Replace(strDomainName, "'", "''") + "'"
                If Not HasData(sqlQuery, strDatabaseName) Then
                    ' Enumerate all the workstations
                    AllWorkstations = EnumerateComputersFromDomain(strDomainName, ServerEnumUserName, ServerEnumPassword, ServerIsSimpleAuth, DC, Server, Computers)

                    ' If no computers returned then try pinging with site name (hostname). This
                    ' might be the case on a Windows workgroup.
                    If AllWorkstations.Count = 0 Then
                        If IsHostPinging(strDomainName, vRet) Then
                            AllWorkstations.Add(strDomainName, "Workstation")
                            ' Save All Computers into Access database.
                            SaveADComputersInDomainToDB(strDomainName, strDatabaseName, strSqlResName, AllWorkstations)
                        End If
                    Else
                        ' Save All Computers into Access database.
                        SaveADComputersInDomainToDB(strDomainName, strDatabaseName, strSqlResName, AllWorkstations)
                    End If
                    ' bRet is True whenever enumeration ran, even when nothing was saved.
                    bRet = True
                End If
            End If

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectADComputersInDomain")
        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' Collects the AD computers from the selected domain or servers. 
    ''' </summary>
    ''' <param name="strDomainName">Domain name/Server name or IP address. If DomainName=.(Dot), then uses tool's IP address before enumeration</param>
    ''' <param name="strDatabaseName">Database file to be saved</param>
    ''' <param name="strSqlResName">SQL Connection name which is used to create connection string</param>
    ''' <param name="DC">Enumerates Domain controllers from AD</param>
    ''' <param name="Server">Enumerates Servers from AD</param>
    ''' <param name="Computers">Enumerates Workstation from AD</param>
    ''' <returns>Returns true if collecting is successful or else false</returns>
    ''' <remarks>Connect to LDAP before calling this function.  This function detect the membership of the specified domain and adjust the LDAP path syntax accordingly. Detects if its the local profile computer name or not.</remarks>
    Public Shared Function CollectADComputersInDomain(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSqlResName As String, ByVal DC As Boolean, ByVal Server As Boolean, ByVal Computers As Boolean) As Boolean
        Dim bRet As Boolean = False
        ' Collect Computers in specified site.
        Dim AllWorkstations As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim ServerIsSimpleAuth As Boolean = False

        Try
            If BackEndDatabase = 0 Then
                Zap("tblADServers", strDatabaseName, "DomainName=" & mGlob.Quotes(strDomainName))
            Else
                ZapSQLTable("[" & strSqlResName & "tblADServers]", strDatabaseName, "DomainName=" & mGlob.Quotes(strDomainName))
            End If
            Dim sqlQuery As String = "Select * from [" + strSqlResName + "tblADServers] where DomainName='" + Replace(strDomainName, "'", "''") + "'"
            If Not HasData(sqlQuery, strDatabaseName) Then
                If GetBindingOptions(strDomainName, ServerIsSimpleAuth, Nothing) Then
                    ' Check again and skip the enumeration
                    sqlQuery = "Select * from [" + strSqlResName + "tblADServers] where DomainName='" + Replace(strDomainName, "'", "''") + "'"
                    If Not HasData(sqlQuery, strDatabaseName) Then
                        ' Enumerate all the workstations
                        AllWorkstations = EnumerateComputersFromDomain(strDomainName, ServerEnumUserName, ServerEnumPassword, ServerIsSimpleAuth, DC, Server, Computers)
                        ' Save All Computers into Access database.
                        SaveADComputersInDomainToDB(strDomainName, strDatabaseName, strSqlResName, AllWorkstations)
                        bRet = True
                    End If
                Else
                    ' When GetBindingOptions fails, the domain's rows are cleared again and False
                    ' is returned.
                    If BackEndDatabase <> 1 Then
                        Zap("tblADServers", strDatabaseName, "DomainName=" & mGlob.Quotes(strDomainName))
                    Else
                        ZapSQLTable("[" & strSqlResName & "tblADServers]", strDatabaseName, "DomainName=" & mGlob.Quotes(strDomainName))
                    End If
                    bRet = False
                End If
            End If

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectADComputersInDomain")
        End Try
        Return bRet
    End Function

#End Region
End Class
