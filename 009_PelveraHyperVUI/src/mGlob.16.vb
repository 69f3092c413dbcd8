' Fills host and domain lists for a monitoring view from a backend store, which is either an
' Access list file or a SQL Server database as chosen by ADConnectionManager.BackEndDatabase. Each
' reader opens an ADODB connection and recordset through helpers matched to that backend, walks
' the rows to EOF, and closes both through the matching close helpers. GetHostinDomainADForMonitor
' refreshes or clears the stored AD servers for a domain and then calls AddHostInList to read them
' back. CollectData stores a tree item and a domain name in fields and shows a progress dialog
' with this object as its data collector. PrepareReport depends on those fields, so it only has
' data to work on after CollectData has set them.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Linq
Imports System.Management
Imports comon = Hyper_V_Suite_Common
Imports VssLic
Imports System.Net.Mail
Imports commonv = Pelvera.Common
Imports VyChart = Pelvera.Controls.Chart
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Timers
Imports System.IO.Path
Imports System.Xml.XPath
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common

#End Region

Partial Public Module mGlob
    Partial Public Class GetDomainsData

        ''' <summary>
        ''' Clears lsthost and fills it with the distinct "Host Name" values stored for domainName.
        ''' If the servers table has no rows for that domain, Utilities.GetComputersInDomain is
        ''' first asked to enumerate the domain with the given credentials, so later calls reuse the
        ''' stored hosts.
        ''' </summary>
        Public Function GetHostsInDomainForBrowserInMonitor(ByRef domainName As String, ByRef lsthost As List(Of String), Username As String, Password As String, blnLocalCred As Boolean) As Boolean
            Dim rsteambers As Object = Nothing
            Dim conteambers As Object = Nothing

            Dim strHostName As String
            Dim strQuery As String = String.Empty
            Dim tvi As New TreeViewItem
            Try
                lsthost.Clear()
                GetHostsInDomainForBrowserInMonitor = True
                strHostName = domainName
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    strQuery = HYPERV_MDB_COMPUTER_QUERY
                ElseIf ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
                End If
                ' Single quotes are doubled so the name stays inside the SQL literal, e.g. O'Neil
                ' becomes O''Neil.
                strQuery = strQuery & " where DomainName='" & Replace(strHostName, "'", "''") & "'"
                ' HasData is pointed at the Access list file or at the SQL database name,
                ' depending on the backend.
                If HasData(strQuery, IIf(ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) = False Then
                    Utilities.GetComputersInDomain(strHostName, CurrentPath("HyperVMain.lst", True), Username, Password, blnLocalCred)
                End If

                ' The table is read only after the possible enumeration above, so newly stored
                ' hosts are included.
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    conteambers = CreateObject("ADODB.Connection")
                    rsteambers = CreateObject("ADODB.Recordset")

                    mGloblive.OpenConnection(conteambers, CurrentPath("HyperVMain.lst", True))
                    OpenRecordSet(rsteambers, "Select * from tblServers where DomainName='" & Replace(strHostName, "'", "''") & "'", conteambers, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                    If OpenDBConnectionEx(conteambers, ADConnectionManager.GetSQLDBName()) Then
                        OpenRecordsetEx(conteambers, rsteambers, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(strHostName, "'", "''") & "'")
                    End If
                End If
                ' If the SQL connection does not open, the recordset stays Nothing and the EOF
                ' access raises an exception, which the Catch logs.
                While Not rsteambers.EOF
                    Dim stck As StackPanel = New StackPanel()
                    stck.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim textbblock As TextBlock = New TextBlock
                    ' The Contains check keeps duplicates out: two rows with HOST1 add it once.
                    ' The comparison is case-sensitive, so "host1" would still be added.
                    If lsthost.Contains(CStr(rsteambers("Host Name").value)) = False Then
                        lsthost.Add(CStr(rsteambers("Host Name").value))
                    End If

                    rsteambers.MoveNext()
                End While
            Catch ex As Exception
                ' Errors are logged, not rethrown; lsthost keeps whatever was added before the
                ' failure.
                WriteToLog(Err.Number, ex.Message, "SELLETOHyperV-mMain", "GetHostsinDomainForBrowserService")
            Finally
                ' The recordset is closed before its connection, each with the helper that matches
                ' how it was opened.
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    CloseRecordset(rsteambers, True)
                Else
                    CloseRecordsetEx(rsteambers)
                End If
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    CloseConnection(conteambers)
                Else
                    CloseDBConnectionEx(conteambers)
                End If
            End Try
        End Function

        ''' <summary>
        ''' When binding options exist for the domain, its credentials are loaded into
        ''' ADConnectionManager's shared ServerEnumUserName and ServerEnumPassword, and AD computers
        ''' are enumerated. Otherwise the stored AD server rows for that domain are deleted. In both
        ''' cases lsthost is then rebuilt from the table by AddHostInList.
        ''' </summary>
        Public Function GetHostinDomainADForMonitor(ByRef lsthost As List(Of String), ByRef domainName As String, Optional ByRef Astr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
            Try
                Dim AbChild As New System.Windows.Forms.TreeNode
                Dim ATName As String
                Dim ATServer As String

                ATServer = String.Empty
                ATName = domainName
                Dim dbPrefix As String = String.Empty
                ' Only SQL Server tables carry the "MainDB" part after the tables prefix, e.g.
                ' prefix "X" gives [XMainDBtblADServers]. The Access table uses the plain name.
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                    dbPrefix = "MainDB"
                End If
                If ADConnectionManager.GetBindingOptions(ATName, False, Nothing) Then
                    ' The shared credentials are reset before GetBindingCredentials fills them by
                    ' reference, so values from an earlier domain do not carry over.
                    ADConnectionManager.ServerEnumUserName = String.Empty
                    ADConnectionManager.ServerEnumPassword = String.Empty
                    Dim ABLocalcredintials As Boolean = False
                    ADConnectionManager.GetBindingCredentials(ATName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ABLocalcredintials)
                    ' The local-credential flag is kept in shared state alongside the credentials
                    ' it was read with.
                    ADConnectionManager.IsLocalBinding = ABLocalcredintials
                    GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ABLocalcredintials, Nothing, AbChild, False, Astr_SelPict, domainName, True)
                Else
                    If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                        ' With no binding options, the domain's stale AD server rows are removed,
                        ' so AddHostInList below returns an empty list for it.
                        Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "DomainName=" & Quotes(ATName))
                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & dbPrefix & "tblADServers]", ADConnectionManager.GetSQLDBName(), "DomainName=" & Quotes(ATName))
                    End If
                End If
                AddHostInList(lsthost, domainName, Astr_SelPict, AB_Forced)
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "SELLETOHyperV-mMain", "GetHostinDOmainADForMonitor")
            End Try


        End Function

        ''' <summary>
        ''' Clears ATList and adds each distinct "Host Name" from tblADServers for the domain.
        ''' ABOpen gates both the read and the cleanup: if the connection fails, nothing is read,
        ''' nothing is closed, and the list is left empty. ABOpenRS skips the loop when the
        ''' recordset did not open.
        ''' </summary>
        Public Function AddHostInList(ByRef ATList As List(Of String), ByRef strDomainName As String, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
            Dim conteambers As Object = Nothing
            Dim rsteambers As Object = Nothing
            Dim strNodeName As String = String.Empty
            Dim ABOpen As Boolean = False
            Dim ABOpenRS As Boolean = False
            Dim AbChild As New TreeViewItem
            Dim ATName As String
            Try



                ATName = strDomainName
                ATList.Clear()
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    conteambers = CreateObject("ADODB.Connection")
                    rsteambers = CreateObject("ADODB.Recordset")

                    ABOpen = mGloblive.OpenConnection(conteambers, CurrentPath("HyperVMain.lst", True))


                Else
                    ABOpen = OpenDBConnectionEx(conteambers, ADConnectionManager.GetSQLDBName)

                End If

                If ABOpen Then
                    If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                        ABOpenRS = OpenRecordSet(rsteambers, "Select distinct * from tblADServers where DomainName='" & Replace(ATName, "'", "''") & "'", conteambers, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    Else
                        ABOpenRS = OpenRecordsetEx(conteambers, rsteambers, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(ATName, "'", "''") & "'")
                    End If

                    If ABOpenRS Then
                        While Not rsteambers.EOF
                            If ATList.Contains(CStr(rsteambers("Host Name").value)) = False Then
                                ATList.Add(rsteambers("Host Name").Value)
                            End If
                            rsteambers.MoveNext()
                        End While
                    End If
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
            Finally
                ' Objects are closed only when the connection actually opened.
                If ABOpen Then
                    If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                        CloseRecordset(rsteambers, True)
                    Else
                        CloseRecordsetEx(rsteambers)
                    End If
                    If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                        CloseConnection(conteambers)
                    Else
                        CloseDBConnectionEx(conteambers)
                    End If
                End If
            End Try

        End Function

        ''' <summary>
        ''' These fields carry CollectData's arguments across the modal dialog to PrepareReport.
        ''' </summary>
        Dim tv As TreeViewItem
        Dim DomainNameData As String
        ''' <summary>
        ''' Builds a marquee progress dialog, registers this object as its DataCollectorObject, and
        ''' shows the cancel button but disabled. ShowDialog blocks until the dialog closes; the
        ''' form is then disposed and the stored tree item released.
        ''' </summary>
        Public Function CollectData(ByRef ATreeView As TreeViewItem, ByRef DomainName As String)

            tv = New TreeViewItem
            DomainNameData = DomainName
            tv = ATreeView
            objProcessingDlg = New ProgressDialog
            Dim objfrmProgressDialog As New IxtaVik.frmProgressDialog
            objProcessingDlg.ProgressDialog = objfrmProgressDialog
            objfrmProgressDialog.ProgressBar.Style = ProgressBarStyle.Marquee
            objProcessingDlg.DataCollectorObject = Me
            objProcessingDlg.IsScheduleMode = False
            objProcessingDlg.ShowCancelButton(True)
            objProcessingDlg.CancelButtonEnabled = False


            objProcessingDlg.ShowDialog()
            objfrmProgressDialog.Dispose()
            tv = Nothing
        End Function

        ''' <summary>
        ''' Disables cancel, rebuilds the children of the tree item stored by CollectData for the
        ''' stored domain, then asks the dialog to close.
        ''' </summary>
        Public Sub PrepareReport()
            objProcessingDlg.EnableCancelButton(False)
            GetDataForTreeviewItem(tv, DomainNameData)
            objProcessingDlg.CloseDialog()
        End Sub

        ''' <summary>
        ''' The header must be a StackPanel; the server name is taken from the text of the last
        ''' TextBlock child. For example, a header holding an image and a TextBlock "corp.local"
        ''' gives "corp.local". If the header is not a StackPanel, CType throws and the Catch logs
        ''' it.
        ''' </summary>
        Private Sub GetDataForTreeviewItem(ByRef ATreeView As TreeViewItem, ByVal DomainName As String)
            Dim e As New TextBlock
            Dim s As New StackPanel
            Dim objServerName As String = ""
            Try
                s = CType(ATreeView.Header, StackPanel)
                ' Existing children are cleared first so a refresh does not duplicate entries.
                ATreeView.Items.Clear()
                For Each item As Object In s.Children
                    If item.[GetType]().ToString = "System.Windows.Controls.TextBlock" Then
                        e = DirectCast(item, TextBlock)
                        objServerName = e.Text
                    End If
                Next

                ' In domain-based mode, stored credentials are used when binding options exist.
                ' Otherwise empty strings and a False local flag are passed through. AD-based mode
                ' delegates to GetComputerinDomainAD with the "computers" picture.
                If ADConnectionManager.EnumerationMode = EnumerationOption.DomainBased Then
                    Dim strDomainUserName As String = String.Empty
                    Dim strDomainPassword As String = String.Empty
                    Dim blnLocalCred As Boolean = False
                    If ADConnectionManager.GetBindingOptions(objServerName, False, Nothing) Then
                        ADConnectionManager.GetBindingCredentials(objServerName, strDomainUserName, strDomainPassword, blnLocalCred)
                        ADConnectionManager.IsLocalBinding = blnLocalCred
                    End If
                    GetHostsinDomainForBrowserService(objServerName, ATreeView, strDomainUserName, strDomainPassword, blnLocalCred)
                ElseIf ADConnectionManager.EnumerationMode = EnumerationOption.ADBased Then

                    GetComputerinDomainAD(ATreeView, objServerName, "computers", False)
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "SELLETOHyperV-mMain", "GetDataForTreeviewItem")
            End Try
        End Sub

        ''' <summary>
        ''' Sets the result to True, optionally empties the AD tables, reloads the domain list, and
        ''' adds each tblADDomains row to Domains. Each entry is keyed by "Domain Name", with IsHost
        ''' mapped to a Boolean. Dictionary.Add throws on a key already present, even one the caller
        ''' put there; that error goes to L1, is logged, and skips the remaining rows.
        ''' </summary>
        Public Function GetDomainsAD(ByRef Domains As Dictionary(Of String, Boolean), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
            ' Any error in the body jumps to L1, which logs it and resumes at L0, so the cleanup
            ' runs once in both paths.
            On Error GoTo L1
            Dim conteambers As Object = Nothing
            Dim rsteambers As Object = Nothing
            Dim agent As New System.Windows.Forms.TreeNode
            Dim openconection As Boolean = False
            Dim openedrecordset As Boolean = False
            Dim IsAD As Boolean
            Dim dbPrefix As String = String.Empty

            GetDomainsAD = True


            ' A forced refresh empties both AD tables with an empty filter, before
            ' LoadADDomainList runs.
            If AB_Forced Then
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                    Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")

                ElseIf ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName(), "")
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName(), "")

                End If
            End If

            If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                dbPrefix = "MainDB"
            End If

            ' The "greencomputer" picture marks a refresh, so the last-refresh time is stamped.
            If AStr_SelPict = "greencomputer" Then

                TreeLastRefreshed = Now
            End If


            ' Runs before the table is opened, so the read below sees whatever the load stored.
            ADConnectionManager.LoadADDomainList()

            If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                conteambers = CreateObject("ADODB.Connection")
                rsteambers = CreateObject("ADODB.Recordset")
                openconection = mGloblive.OpenConnection(conteambers, CurrentPath("HyperVMain.lst", True))

            ElseIf ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                openconection = OpenDBConnectionEx(conteambers, ADConnectionManager.GetSQLDBName)
            End If
            If openconection Then
                If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                    openedrecordset = OpenRecordSet(rsteambers, "Select distinct * from tblADDomains", conteambers, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSSQLServer Then
                    openedrecordset = OpenRecordsetEx(conteambers, rsteambers, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & dbPrefix & "tblADDomains]")
                End If

                If openedrecordset Then
                    While Not rsteambers.EOF
                        ' Only the exact value "Y" gives True; "N", "y" or anything else gives
                        ' False.
                        IsAD = IIf(rsteambers("IsHost").Value = "Y", True, False)
                        Domains.Add(rsteambers("Domain Name").Value, IsAD)
                        rsteambers.MoveNext()
                    End While
                End If
            End If

' Cleanup reached on normal completion or through Resume L0; Exit Function keeps control from
' falling into the error handler.
L0:
            If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                CloseRecordset(rsteambers, True)
            Else
                CloseRecordsetEx(rsteambers)
            End If
            If ADConnectionManager.BackEndDatabase = comon.TypebackEndDatabase.MSAccess Then
                CloseConnection(conteambers)
            Else
                CloseDBConnectionEx(conteambers)
            End If
            Exit Function
L1:
            WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsAD")
            Resume L0
        End Function

    End Class


End Module
