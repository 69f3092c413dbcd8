' Fills a Windows Forms tree with Active Directory domains read from the tblADDomains table, and
' finds the reachable computers of a domain so they can be saved to tblADServers. BackEndDatabase
' picks the store everywhere: 0 uses the local ARKMain.lst source through ADODB, and 1 uses SQL
' tables named with the GetSQLTablesName prefix plus a MainDB segment. The domain-computer
' functions scan a domain only when tblADServers has no rows for it yet. The scan gets the PDC
' name, runs three LDAP computer queries against it, pings each host, tags the reachable ones as
' DC, Server or WorkStation, and hands that dictionary to SaveADComputerListToDB. Progress text
' goes through the shared processupdater, and is marshalled to its UI control when the caller is
' on another thread.
Imports ARKWECommon.Logger
Imports ARKWECommon.mGlob
Imports ARKWECommon.CommonUtilities
Imports Microsoft.Office.Interop
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports ARKWECommon.DBUtilities
Imports System.DirectoryServices

Partial Public Class ADConnectionManager

#Region "AD"

    ''' <summary>
    ''' Adds one tree node per domain row, reusing nodes already present, and returns True even when
    ''' loading fails. Any error jumps to L1, which logs it and resumes at L0, so the recordset and
    ''' connection are closed after a failure as well as on success.
    ''' </summary>
    Public Shared Function GetADDomainsEX(ByRef ATree As System.Windows.Forms.TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim ANode As New System.Windows.Forms.TreeNode
        Dim bFlag As Boolean
        bFlag = False
        Dim bRS As Boolean
        bRS = False
        GetADDomainsEX = True
        ' Forcing empties both the domain and server tables before LoadADDomainList runs. Because
        ' tblADServers is then empty, the HasData check in GetADComputersInDomain finds no rows,
        ' and every domain is scanned again on its next request.
        If ABForced Then
            If BackEndDatabase = 0 Then
                Zap("tblADDomains", CurrentPath("ARKMain.lst"))
                Zap("tblADServers", CurrentPath("ARKMain.lst"))
            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" + GetSQLTablesName() + "MainDBtblADDomains]", GetSQLDBName())
                ZapSQLTable("[" + GetSQLTablesName() + "MainDBtblADServers]", GetSQLDBName())
            End If
        End If
        ' The MainDB segment goes between the table prefix and the table name only for the SQL
        ' back end. For example, the prefix "ARK" gives the name [ARKMainDBtblADDomains].
        Dim strCat As String
        strCat = String.Empty
        If BackEndDatabase = 1 Then
            strCat = "MainDB"
        End If
        Call LoadADDomainList()
        ' Only the Access path creates the ADODB connection and recordset here; the SQL path
        ' passes the bare variables to OpenDBConnectionEx and OpenRecordsetEx.
        Dim cnnX, rsX As Object
        If BackEndDatabase = 0 Then
            cnnX = CreateObject("ADODB.Connection")
            rsX = CreateObject("ADODB.Recordset")
            bFlag = OpenConnection(cnnX, CurrentPath("ARKMain.lst"))
        ElseIf BackEndDatabase = 1 Then
            bFlag = OpenDBConnectionEx(cnnX, GetSQLDBName())
        End If
        If bFlag Then
            If BackEndDatabase = 0 Then
                ' "distinct *" collapses identical rows, so a duplicated domain row yields a
                ' single pass of the loop.
                bRS = OpenRecordSet(rsX, "Select distinct * from tblADDomains", cnnX)
            ElseIf BackEndDatabase = 1 Then
                bRS = OpenRecordsetEx(cnnX, rsX, "Select distinct * from [" + GetSQLTablesName() + strCat & "tblADDomains]")
            End If
            If bRS Then
                While Not rsX.EOF
                    Dim strKey As String = CStr(rsX("DomainName").Value)
                    ' On the frmChooseComputers form, when computers are also shown, domain nodes
                    ' are looked up under the key "D" plus the name. For example, domain corp is
                    ' searched as "Dcorp".
                    If Not ABOnlyDomains AndAlso ATree.FindForm.Name = "frmChooseComputers" Then strKey = "D" & strKey
                    ' With ABWithRoot the domains hang under the first top-level node, which must
                    ' already exist; otherwise they are added at the top level of the tree.
                    If ABWithRoot Then
                        ' Node keys are the domain names (with the "D" prefix on the chooser form),
                        ' so a domain already in the tree is reused instead of added twice.
                        If Not ATree.Nodes(0).Nodes.ContainsKey(strKey) Then
                            ANode = ATree.Nodes(0).Nodes.Add(CStr(rsX("DomainName").Value), CStr(rsX("DomainName").Value), AStr_SelPict, AStr_SelPict)
                        Else
                            ANode = ATree.Nodes(0).Nodes(strKey)
                        End If
                    Else
                        If Not ATree.Nodes.ContainsKey(strKey) Then
                            ANode = ATree.Nodes.Add(CStr(rsX("DomainName").Value), CStr(rsX("DomainName").Value), AStr_SelPict, AStr_SelPict)
                        Else
                            ANode = ATree.Nodes(strKey)
                        End If
                    End If
                    If Not ABOnlyDomains Then
                        ' Each domain gets a single placeholder child shown with the torch image.
                        ' The ContainsKey test stops a reload from adding a second placeholder.
                        If Not ANode.Nodes.ContainsKey("Searching computers...") Then ANode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        ' Nodes.Add keyed the new node by the bare name, such as corp. Renaming it
                        ' to "Dcorp" lets the lookup at the top of the next reload find it instead
                        ' of adding a duplicate.
                        If ATree.FindForm.Name = "frmChooseComputers" Then ANode.Name = "D" & ANode.Text
                    Else
                        ' In domains-only mode the key is the bare name, matching the key that the
                        ' lookup above uses in that mode.
                        ANode.Name = ANode.Text
                    End If
                    rsX.MoveNext()
                End While
            End If
        End If
' Cleanup point, reached both when the loop ends and through Resume from the error handler.
L0:
        If BackEndDatabase = 0 Then
            CloseRecordset(rsX, True)
        Else
            CloseRecordsetEx(rsX)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(cnnX)
        Else
            CloseDBConnectionEx(cnnX)
        End If
        Exit Function
L1:
        ' Logs the error under "mGlob"/"GetDomainex"; Resume L0 then clears the error and runs the
        ' close calls, and the result stays True as set at the start.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainex")
        Resume L0
    End Function

    ''' <summary>
    ''' Makes sure the computers of one domain are in tblADServers, scanning the domain only if it
    ''' has no rows there yet. The domain name is the node's text when ABWithRoot is set and a node
    ''' is given; otherwise it is AStr_DomainName.
    ''' </summary>
    Public Shared Function GetADComputersInDomain1(ByVal UserName As String, ByVal Password As String, ByVal LocalBinding As Boolean, ByRef ATree As System.Windows.Forms.TreeView, ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True, Optional ByRef blnServer As Boolean = False) As Boolean
        Dim m_strDomainName As String
        Dim statusUpdater As Pelvera.Windows.Application.UI.ProcessStatusUpdater

        Dim scanresults As Dictionary(Of String, String)
        Dim d_Computers As Object = Nothing
        Dim rs_Computers As Object = Nothing
        Dim SearchNode As New System.Windows.Forms.TreeNode
        Try

            If ABWithRoot And Not ANodeDomain Is Nothing Then
                m_strDomainName = ANodeDomain.Text
            Else
                m_strDomainName = AStr_DomainName
            End If
            ' The result is set to True before any work. The Catch only logs, so a caller also
            ' receives True after an exception.
            GetADComputersInDomain1 = True


            ' Off the UI thread, the message is run on the control's thread through Invoke. That
            ' branch posts only the first status line, while the direct branch posts both lines.
            If processupdater.UpdaterUI.InvokeRequired Then
                statusUpdater = processupdater
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate("Enumerating servers....")))
            Else
                processupdater.OnProcessStatusUpdate("Enumerating servers....")
                processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & m_strDomainName)
            End If

            Dim strCat = String.Empty
            If BackEndDatabase = 1 Then
                strCat = "MainDB"
            End If

            Dim isDomainAlreadyDiscovered As Boolean

            Dim time As Long
            ' Single quotes in the name are doubled before it is placed in the SQL literal. For
            ' example, O'Neil becomes 'O''Neil'. The data source is the list file for back end 0
            ' and the SQL database name for back end 1.
            isDomainAlreadyDiscovered = HasData(("Select * from [" + GetSQLTablesName() + strCat + "tblADServers] where DomainName='" + Replace(m_strDomainName, "'", "''") + "'"), IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName()))
            If Not isDomainAlreadyDiscovered Then
                scanresults = EnumerateComputersTreeNode(m_strDomainName, UserName, Password, LocalBinding)
                ' An empty scan result combined with a name that answers a ping is treated as a
                ' single machine rather than a domain. The function then sets blnServer, returns
                ' True, and saves nothing.
                If (scanresults.Count = 0) Then
                    If IsHostPinging(m_strDomainName, time) Then
                        blnServer = True
                        Return True
                    End If
                End If
                ' A cancelled scan saves nothing, so the domain still has no tblADServers rows and
                ' is scanned again on its next request.
                If Not isCancelled Then
                    SaveADComputerListToDB(m_strDomainName, scanresults)
                End If
            End If

            If processupdater.UpdaterUI.InvokeRequired Then
                statusUpdater = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                statusUpdater = processupdater
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate("Loading computers...")))
            Else
                processupdater.OnProcessStatusUpdate("Loading computers...")
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomain")
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetADComputersInDomain1, except that the domain arrives as a string instead of
    ''' a Windows Forms node, and the tree parameter is a WPF TreeView.
    ''' </summary>
    Public Shared Function GetADComputersInDomain(ByVal UserName As String, ByVal Password As String, ByVal LocalBinding As Boolean, ByRef ATree As System.Windows.Controls.TreeView, ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True, Optional ByRef blnServer As Boolean = False) As Boolean
        Dim m_strDomainName As String
        Dim statusUpdater As Pelvera.Windows.Application.UI.ProcessStatusUpdater

        Dim scanresults As Dictionary(Of String, String)
        Dim d_Computers As Object = Nothing
        Dim rs_Computers As Object = Nothing
        Dim SearchNode As New System.Windows.Forms.TreeNode
        Try

            ' With the default ABWithRoot of True, any non-Nothing ANodeDomain string takes
            ' priority over AStr_DomainName.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                m_strDomainName = ANodeDomain
            Else
                m_strDomainName = AStr_DomainName
            End If
            GetADComputersInDomain = True


            If processupdater.UpdaterUI.InvokeRequired Then
                statusUpdater = processupdater
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate("Enumerating servers....")))
            Else
                processupdater.OnProcessStatusUpdate("Enumerating servers....")
                processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & m_strDomainName)
            End If

            Dim strCat = String.Empty
            If BackEndDatabase = 1 Then
                strCat = "MainDB"
            End If

            Dim isDomainAlreadyDiscovered As Boolean

            Dim time As Long
            ' A domain that already has rows skips the scan and goes straight to the "Loading
            ' computers..." status.
            isDomainAlreadyDiscovered = HasData(("Select * from [" + GetSQLTablesName() + strCat + "tblADServers] where DomainName='" + Replace(m_strDomainName, "'", "''") + "'"), IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName()))
            If Not isDomainAlreadyDiscovered Then
                scanresults = EnumerateComputersTreeNode(m_strDomainName, UserName, Password, LocalBinding)
                ' blnServer is ByRef, so the caller learns through it that the name was treated as
                ' a single pinging host.
                If (scanresults.Count = 0) Then
                    If IsHostPinging(m_strDomainName, time) Then
                        blnServer = True
                        Return True
                    End If
                End If
                If Not isCancelled Then
                    SaveADComputerListToDB(m_strDomainName, scanresults)
                End If
            End If

            If processupdater.UpdaterUI.InvokeRequired Then
                statusUpdater = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                statusUpdater = processupdater
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate("Loading computers...")))
            Else
                processupdater.OnProcessStatusUpdate("Loading computers...")
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomain")
        End Try
    End Function

    ''' <summary>
    ''' Sequential form of the scan. It checks domain controllers, then workstations, then servers,
    ''' and the first category that admits a host is the one kept in the dictionary.
    ''' </summary>
    Public Shared Function EnumerateComputersTreeNode1(ByVal strDomainName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLocalBinding As Boolean) As Dictionary(Of String, String)
        Dim lstScaninfo As New Dictionary(Of String, String)
        Dim mlstDom As String() = Nothing
        Dim lstDC As String() = Nothing
        Dim lstWS As String() = Nothing
        Dim lstSV As String() = Nothing

        Dim strPDCName As String = String.Empty

        Try
            'Retrieving PDC for Domain AD
            strPDCName = GetPDCName(strDomainName, UserName, Password)
            ' If cancellation is flagged after the PDC lookup, no queries run and an empty
            ' dictionary is returned.
            If Not isCancelled Then
                ' The credentialed branch queries only when a PDC name was found. The
                ' local-binding branch queries with empty user and password and does not require a
                ' PDC name.
                If Not IsLocalBinding Then
                    If Not String.IsNullOrEmpty(strPDCName) Then
                        ' Removes each pair of backslashes and trims spaces, so "\\DC01 " becomes
                        ' "DC01" before it is used as the LDAP target.
                        If Not String.IsNullOrEmpty(strPDCName) Then strPDCName = strPDCName.Replace("\\", "").Trim
                        Try
                            ' The three filters do not overlap. The first requires
                            ' userAccountControl bit 8192 through the bitwise-AND matching rule.
                            ' The other two exclude that bit and split the remaining computers on
                            ' whether operatingSystem contains "server".
                            lstDC = FindObjectsFromAD(strPDCName, UserName, Password, "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))")
                            lstWS = FindObjectsFromAD(strPDCName, UserName, Password, "(&(objectCategory=computer)(!(operatingSystem=*server*))(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                            lstSV = FindObjectsFromAD(strPDCName, UserName, Password, "(&(objectCategory=computer)(operatingSystem=*server*)(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                        Catch ex As Exception
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Get DomianControllers for: " & strPDCName)
                        End Try
                    End If
                Else
                    If Not String.IsNullOrEmpty(strPDCName) Then strPDCName = strPDCName.Replace("\\", "").Trim
                    Try
                        lstDC = FindObjectsFromAD(strPDCName, "", "", "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))")
                        lstWS = FindObjectsFromAD(strPDCName, "", "", "(&(objectCategory=computer)(!(operatingSystem=*server*))(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                        lstSV = FindObjectsFromAD(strPDCName, "", "", "(&(objectCategory=computer)(operatingSystem=*server*)(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Get DomianControllers for: " & strPDCName)
                    End Try
                End If
                Dim strHostName As String
                ' Only hosts that answer the ping are added. The ContainsKey test stops a name
                ' that appears twice from making Dictionary.Add throw.
                For Each strHostName In lstDC
                    If Not lstScaninfo.ContainsKey(strHostName) Then
                        Try
                            processupdater.OnProcessStatusUpdate("Pinging domain controller " & strHostName & " in the domain " & strDomainName)
                            ' A ping that raises an exception is caught per host and logged as
                            ' skipped, so one bad name does not end the loop.
                            If My.Computer.Network.Ping(strHostName) Then
                                lstScaninfo.Add(strHostName, "DC")
                                processupdater.OnProcessStatusUpdate("Ping status is achieved for " & strHostName & "and it is added to the list")
                            End If
                        Catch ex As Exception
                            WriteToLog(0, """" & strHostName & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                        End Try
                    End If
                Next
                For Each strHostName In lstWS
                    If Not lstScaninfo.ContainsKey(strHostName) Then
                        Try
                            processupdater.OnProcessStatusUpdate("Pinging workstation " & strHostName & " in the domain " & strDomainName)
                            If My.Computer.Network.Ping(strHostName) Then
                                lstScaninfo.Add(strHostName, "WorkStation")
                                processupdater.OnProcessStatusUpdate("Ping status is achieved for " & strHostName & "and it is added to the list")
                            End If
                        Catch ex As Exception
                            WriteToLog(0, """" & strHostName & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                        End Try
                    End If
                Next
                For Each strHostName In lstSV
                    If Not lstScaninfo.ContainsKey(strHostName) Then
                        Try
                            processupdater.OnProcessStatusUpdate("Pinging server " & strHostName & " in the domain " & strDomainName)
                            If My.Computer.Network.Ping(strHostName) Then
                                lstScaninfo.Add(strHostName, "Server")
                                processupdater.OnProcessStatusUpdate("Ping status is achieved for " & strHostName & "and it is added to the list")
                            End If
                        Catch ex As Exception
                            WriteToLog(0, """" & strHostName & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
        Finally
            lstDC = Nothing
            lstWS = Nothing
            lstSV = Nothing
        End Try

        Return lstScaninfo
    End Function

    ''' <summary>
    ''' Parallel form of the scan. It checks domain controllers, then servers, then workstations;
    ''' each Parallel.ForEach finishes before the next one starts.
    ''' </summary>
    Public Shared Function EnumerateComputersTreeNode(ByVal strDomainName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLocalBinding As Boolean) As Dictionary(Of String, String)
        Dim lstScaninfo As New Dictionary(Of String, String)
        Dim mlstDom As String() = Nothing
        Dim lstDC As String() = Nothing
        Dim lstWS As String() = Nothing
        Dim lstSV As String() = Nothing
        Dim options As New ParallelOptions()
        Dim strPDCName As String = String.Empty
        Dim statusUpdater As Pelvera.Windows.Application.UI.ProcessStatusUpdater = Nothing

        Try
            ' The status text is marshalled only when an UpdaterUI exists and is owned by another
            ' thread; otherwise processupdater is called directly.
            If Not IsNothing(processupdater.UpdaterUI) Then
                If processupdater.UpdaterUI.InvokeRequired Then
                    statusUpdater = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                    statusUpdater = processupdater
                    processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate(("Binding to domain:" & Space(1) & strDomainName))))
                Else
                    processupdater.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strDomainName)
                End If
            Else
                processupdater.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strDomainName)
            End If
            'Retrieving PDC for Domain AD
            strPDCName = GetPDCName(strDomainName, UserName, Password)
            If Not isCancelled Then

                If Not IsLocalBinding Then
                    If Not String.IsNullOrEmpty(strPDCName) Then
                        ' Strips each pair of backslashes and trims spaces, so a name such as
                        ' "\\DC01" becomes "DC01" before the credentialed queries.
                        If Not String.IsNullOrEmpty(strPDCName) Then strPDCName = strPDCName.Replace("\\", "").Trim

                        If Not IsNothing(processupdater.UpdaterUI) Then
                            If processupdater.UpdaterUI.InvokeRequired Then
                                statusUpdater = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                statusUpdater = processupdater
                                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusUpdater.OnProcessStatusUpdate("Collecting computer-list for '" & strDomainName & "' Domain...     ")))
                            Else
                                processupdater.OnProcessStatusUpdate("Collecting computer-list for '" & strDomainName & "' Domain...     ")
                            End If
                        Else
                            processupdater.OnProcessStatusUpdate("Collecting computer-list for '" & strDomainName & "' Domain...     ")
                        End If

                        Try
                            lstDC = FindObjectsFromAD(strPDCName, UserName, Password, "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))")
                            lstWS = FindObjectsFromAD(strPDCName, UserName, Password, "(&(objectCategory=computer)(!(operatingSystem=*server*))(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                            lstSV = FindObjectsFromAD(strPDCName, UserName, Password, "(&(objectCategory=computer)(operatingSystem=*server*)(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                        Catch ex As Exception
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Get DomianControllers for: " & strPDCName)
                        End Try
                    End If
                Else
                    ' Same cleanup for local binding: a PDC name such as "\\DC01" becomes "DC01"
                    ' before the queries with empty user and password.
                    If Not String.IsNullOrEmpty(strPDCName) Then strPDCName = strPDCName.Replace("\\", "").Trim
                    Try
                        lstDC = FindObjectsFromAD(strPDCName, "", "", "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))")
                        lstWS = FindObjectsFromAD(strPDCName, "", "", "(&(objectCategory=computer)(!(operatingSystem=*server*))(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                        lstSV = FindObjectsFromAD(strPDCName, "", "", "(&(objectCategory=computer)(operatingSystem=*server*)(!(userAccountControl:1.2.840.113556.1.4.803:=8192)))")
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Get DomianControllers for: " & strPDCName)
                    End Try
                End If


                ' Sum of the three list sizes. For example, 2 controllers, 5 servers and 30
                ' workstations give 37.
                Dim iTotalCount As Integer = lstDC.Length + lstSV.Length + lstWS.Length

                ' Limits each loop to one worker per logical processor. On an 8-processor machine,
                ' at most 8 pings run at once within a list.
                options.MaxDegreeOfParallelism = System.Environment.ProcessorCount

                ' Dictionary is not thread-safe, so both the membership test and the Add take the
                ' lock on lstScaninfo itself.
                Parallel.ForEach(lstDC, options, Sub(strHostName)
                                                     If Not ContainsKeyLocked(lstScaninfo, strHostName) Then
                                                         Try
                                                             processupdater.OnProcessStatusUpdate("Pinging domain controller " & strHostName & " in the domain " & strDomainName)

                                                             If My.Computer.Network.Ping(strHostName) Then
                                                                 SyncLock lstScaninfo
                                                                     lstScaninfo.Add(strHostName, "DC")
                                                                 End SyncLock
                                                                 processupdater.OnProcessStatusUpdate("Ping status is achieved for " & strHostName & "and it is added to the list")
                                                             End If
                                                         Catch ex As Exception
                                                             WriteToLog(0, """" & strHostName & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                                                         End Try
                                                     End If
                                                 End Sub)

                ' All controllers have been recorded by now. The ContainsKeyLocked test therefore
                ' keeps a name that already came back as a DC from being tagged again.
                Parallel.ForEach(lstSV, options, Sub(strHostName)
                                                     If Not ContainsKeyLocked(lstScaninfo, strHostName) Then
                                                         Try
                                                             processupdater.OnProcessStatusUpdate("Pinging server " & strHostName & " in the domain " & strDomainName)
                                                             If My.Computer.Network.Ping(strHostName) Then
                                                                 SyncLock lstScaninfo
                                                                     lstScaninfo.Add(strHostName, "Server")
                                                                 End SyncLock
                                                                 processupdater.OnProcessStatusUpdate("Ping status is achieved for " & strHostName & "and it is added to the list")
                                                             End If
                                                         Catch ex As Exception
                                                             WriteToLog(0, """" & strHostName & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                                                         End Try
                                                     End If
                                                 End Sub)

                ' Workstations run last. Because their filter excludes both the 8192 bit and
                ' server operating systems, their names normally do not match earlier entries.
                Parallel.ForEach(lstWS, options, Sub(strHostName)
                                                     If Not ContainsKeyLocked(lstScaninfo, strHostName) Then
                                                         Try
                                                             processupdater.OnProcessStatusUpdate("Pinging workstation " & strHostName & " in the domain " & strDomainName)
                                                             If My.Computer.Network.Ping(strHostName) Then
                                                                 SyncLock lstScaninfo
                                                                     lstScaninfo.Add(strHostName, "WorkStation")
                                                                 End SyncLock
                                                                 processupdater.OnProcessStatusUpdate("Ping status is achieved for " & strHostName & "and it is added to the list")
                                                             End If
                                                         Catch ex As Exception
                                                             WriteToLog(0, """" & strHostName & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                                                         End Try
                                                     End If
                                                 End Sub)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
        Finally
            lstDC = Nothing
            lstWS = Nothing
            lstSV = Nothing
        End Try

        ' Returns whatever was collected, including a partial or empty dictionary after a logged
        ' exception. Callers test Count = 0 to decide whether the name is a single host.
        Return lstScaninfo
    End Function

    ''' <summary>
    ''' Locks on the dictionary object itself, the same object the Add calls lock, so a lookup never
    ''' runs while an Add is changing the dictionary.
    ''' </summary>
    Private Shared Function ContainsKeyLocked(ByVal dict As Dictionary(Of String, String), ByVal key As String) As Boolean
        SyncLock dict
            Return dict.ContainsKey(key)
        End SyncLock
    End Function

#End Region

End Class
