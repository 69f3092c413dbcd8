''' <summary>
''' The Hyper-V suite's name for the connection manager. Everything stands in 018's
''' ARKWECommon.ADConnectionManager (one class, one set of shared state); this adds only what the
''' Hyper-V callers use besides: the back-end values and the "IsHost" flag of a connection.
''' </summary>
Public Class ADConnectionManager
    Inherits ARKWECommon.ADConnectionManager

    ''' <summary>
    ''' Values of BackEndDatabase under the names the Hyper-V code gives them (also BackEndDB and
    ''' DatabaseType): the Access file database (HyperVMain.lst through ADODB) or SQL Server.
    ''' </summary>
    ''' <summary>Values of EnumerationMode: hosts from the browser service (0) or Active Directory (1).</summary>
    Public Enum EnumerationModeType As Integer
        BrowserService = 0
        Domain = 0
        ActiveDirectory = 1
        Forest = 1
    End Enum

    ''' <summary>Values of EnumerationMode under the names the VM settings report gives them.</summary>
    Public Enum enuEnumerationMode As Integer
        BrowserAPI = 0
        AD = 1
    End Enum

    Public Enum DBType As Integer

        Access = 0
        AccessDatabase = 0
        AccessDB = 0
        MSAccess = 0
        NTFSDB = 0
        SQL = 1
        SQLDB = 1
        MSSQL = 1
        MSSQLDB = 1
        SqlServer = 1
        MSSqlServer = 1
        SQLExpress = 1
    End Enum

    ''' <summary>
    ''' SaveInConnectionTable of 018, and the row is marked as a host (True) or a domain (False)
    ''' in the "IsHost" column that the Hyper-V connection lists filter on.
    ''' </summary>
    Public Overloads Shared Function SaveInConnectionTable(ByVal parent As IWin32Window, ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean,
                                                           ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, ByVal IsEditMode As Boolean, ByVal IsHost As Boolean) As Boolean
        If Not ARKWECommon.ADConnectionManager.SaveInConnectionTable(parent, DomainName, ForestName, OptionSelected, IsLogonContext, Username, IsSaveAplet, Status, password, IsEditMode) Then Return False
        Return MarkHost(DomainName, IsHost)
    End Function

    Public Overloads Shared Function SaveInConnectionTableForEnumDomains(ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, ByVal Username As String,
                                                                         ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, ByVal IsEditMode As Boolean, ByVal IsHost As Boolean) As Boolean
        If Not ARKWECommon.ADConnectionManager.SaveInConnectionTableForEnumDomains(DomainName, ForestName, OptionSelected, IsLogonContext, Username, IsSaveAplet, Status, password, IsEditMode) Then Return False
        Return MarkHost(DomainName, IsHost)
    End Function

    ''' <summary>
    ''' Removes a host from the stored host list (tblHosts of HyperVMain.lst, or MainDBtblHosts of
    ''' the SQL Server database), the rows that SaveConnectionIntoDB writes.
    ''' </summary>
    Public Shared Sub DeleteHostEntryInDB(ByVal HostName As String)
        Dim objCn As Object = Nothing
        Dim sqlConn As SqlClient.SqlConnection = Nothing
        Try
            If BackEndDatabase = 0 Then
                If Not OpenConnection(objCn, CurrentPath("HyperVMain.lst", True)) Then Exit Sub
                Dim objCmd As Object = CreateObject("ADODB.Command")
                objCmd.ActiveConnection = objCn
                objCmd.CommandText = "DELETE FROM [tblHosts] WHERE [Host Name] = ?"
                objCmd.Parameters.Append(objCmd.CreateParameter("", 202, 1, 255, HostName))
                objCmd.Execute()
            ElseIf OpenSQLConnection(sqlConn, GetSQLDBName()) Then
                Using objCommand As New SqlClient.SqlCommand("DELETE FROM [" & GetSQLTablesName() & "MainDBtblHosts] WHERE [Host Name] = @HostName", sqlConn)
                    objCommand.Parameters.AddWithValue("@HostName", HostName)
                    objCommand.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADConnectionManager", "DeleteHostEntryInDB")
        Finally
            CloseConnection(objCn)
            If sqlConn IsNot Nothing Then sqlConn.Close()
        End Try
    End Sub

    ' Rows saved before the column existed count as domains.

    Private Shared Function MarkHost(ByVal DomainName As String, ByVal IsHost As Boolean) As Boolean
        Try
            If Not ConnectionTable.Columns.Contains("IsHost") Then
                ConnectionTable.Columns.Add("IsHost", GetType(Boolean)).DefaultValue = False
                For Each row As DataRow In ConnectionTable.Rows
                    row("IsHost") = False
                Next
            End If
            ConnectionTable.Rows.Find(DomainName)("IsHost") = IsHost
            ConnectionTable.AcceptChanges()
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-ADConnectionManager", "MarkHost")
            Return False
        End Try
    End Function

    ''' <summary>Which modules the UI lists: all, or the licensed ones only (the ShowModules setting).</summary>
    Public Shared Property DisplayModules As Hyper_V_Suite_Common.DisplayModules = Hyper_V_Suite_Common.DisplayModules.ShowAll

    ''' <summary>
    ''' The stored credentials of a host added to the connection table (as GetBindingOptions finds a
    ''' domain's, without binding): ServerEnumUserName and ServerEnumPassword, and through blnIsLocal
    ''' whether the logon context is used. False when the host was never added or has no password.
    ''' </summary>
    Public Shared Function GetBindingOptionsForHost(ByVal strHostName As String, Optional ByRef blnIsLocal As Boolean = False, Optional parent As IWin32Window = Nothing) As Boolean
        Try
            ServerEnumUserName = String.Empty
            ServerEnumPassword = String.Empty
            If String.IsNullOrEmpty(strHostName) OrElse Not ConnectionTable.Rows.Contains(strHostName) Then
                WriteToLog(0, "Selected host '" & strHostName & "' not in Connection table", "ARKWEHyperV-ADConnectionManager", "GetBindingOptionsForHost")
                Return False
            End If
            blnIsLocal = CBool(ConnectionTable.Rows.Find(strHostName)("Is LogonContext"))
            If blnIsLocal Then Return True
            Dim strPassword As String = String.Empty
            ServerEnumUserName = ConnectionTable.Rows.Find(strHostName)("User Name").ToString
            FindCredentailsOfConnectionManager(strHostName, ServerEnumUserName, strPassword)
            ServerEnumPassword = strPassword
            Return Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)
        Catch ex As Exception
            WriteToLog(Err.Number, "Host=" & strHostName & Space(1) & Err.Description, "ARKWEHyperV-ADConnectionManager", "GetBindingOptionsForHost")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The bind of the pop-up windows (add host/domain): a domain is bound over LDAP through its
    ''' PDC; a name with no domain controller is taken as a host and bound over WMI to its
    ''' virtualization namespace. Nothing is shown unless blnShowMessage: a failure comes back in
    ''' strErrorMessage, the server bound in strServer.
    ''' </summary>
    Public Shared Function MakeDomainBindingForPopupWindow(ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strErrorMessage As String, ByVal blnIsLocal As Boolean, ByRef strServer As String, ByVal blnShowMessage As Boolean) As Boolean
        Try
            strErrorMessage = String.Empty
            strServer = GetPDCName(strDomainName, strUserName, strPassword, Nothing)
            If Not String.IsNullOrEmpty(strServer) Then
                strServer = strServer.Replace("\\", "").Trim
                Dim objEntry As DirectoryServices.DirectoryEntry = If(blnIsLocal, New DirectoryServices.DirectoryEntry("LDAP://" & strServer), New DirectoryServices.DirectoryEntry("LDAP://" & strServer, strUserName, strPassword))
                ' Reading Guid makes the entry bind: bad credentials raise here.
                If Not String.IsNullOrEmpty(objEntry.Guid.ToString) Then Return True
            Else
                strServer = strDomainName
                If IsHostingComputerSystem(strDomainName, strUserName, strPassword, "", blnIsLocal) Then Return True
                strErrorMessage = "The specified host does not exist, cannot be contacted or is not a Hyper-V host."
            End If
        Catch ex As Exception
            strErrorMessage = ex.Message
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-ADConnectionManager", "MakeDomainBindingForPopupWindow for " & strDomainName)
        End Try
        If blnShowMessage AndAlso Not String.IsNullOrEmpty(strErrorMessage) Then MessageBox.Show(strErrorMessage, MsgboxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function
End Class

Public Enum DisplayModules
    ShowAll = 0
    ShowAllModules = 0
    LicensedOnly = 1
End Enum
