' Collects the servers, domains and per-domain credentials that the report wizard needs for the
' scan profile chosen in SavedProfilesComboBox, and saves them as report selections. The Get
' routines grow arrays owned by the caller in step with ByRef counters. Each server or domain
' entry is paired at the same index with a user name and password that ADConnectionManager returns
' for its domain. Routines that save pass one array to ADTableZap, which turns the report key into
' a number and calls SaveReportSelections. For the Domains and Users and Groups categories the
' back-end database is switched to MDB for that save and then restored from BackEndDatabaseBackUp.
' The click handlers refill tvwDomServers through DomainTreeBuilder.
Imports ARKWECommon
Imports WelraTor
Imports ARKWE
Imports Microsoft.Win32

Imports System.Runtime.InteropServices
Imports System.Security.Principal

Imports System.DirectoryServices
Imports System.ComponentModel

Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Builds the server list for the selected scan profile: each computer of each profile domain
    ''' becomes a "\\name" entry in varServer, with its domain's user name and password at the same
    ''' index in the two credential arrays, and the list is then saved through ADTableZap. If an
    ''' exception occurs, it is logged and the arrays keep whatever was added before it.
    ''' </summary>
    Sub GetProfCompForNotDomReports(ByRef varServer As Object, ByRef varDomain As Object, ByRef iServerCounter As Short, _
       ByRef iDomainCounter As Short, ByRef varServerUserName As Object, ByRef varServerPassword As Object)
        Dim strDomLevelSrvrUsrName As String
        Dim strDomLevelSrvrPass As String
        '----------------------Variables for local domain load
        Dim varLocalDomain As Object
        Dim varLocalDomainList As Object
        Dim varcollDOMNets As New List(Of String)
        '----------------------Variables for local domain load

        Dim varLclCompProcessdfrmDbase As Object

        Dim varcollComps As List(Of String)

        Try
            '----------------START get domain list from scan profile and load domain servers
            varLocalDomain = New Object
            varLocalDomainList = New Object
            ' Domains are walked only when the lookup returns True and fills varLocalDomain.
            ' Otherwise no servers are added, but ADTableZap below still runs with varServer as it
            ' was passed in.
            If DomainTreeBuilder.GetDomainListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString(), varLocalDomain, varLocalDomainList) AndAlso varLocalDomain IsNot Nothing Then

                For Each varDomInt In varLocalDomain
                    varcollComps = Nothing

                    ' A fresh list is created for each domain, so computers from the previous
                    ' domain are not added again.
                    varcollComps = New List(Of String)
                    varLclCompProcessdfrmDbase = New Object

                    Call DomainTreeBuilder.GetComputerListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString(), varDomInt, varcollComps, varLclCompProcessdfrmDbase)
                    For Each varComp As Object In varcollComps
                        ' The counter is raised before ReDim Preserve, so the upper bound equals
                        ' the new count and the entry goes at count - 1. For example,
                        ' iServerCounter 2 becomes 3, the arrays get bounds 0..3, and the server
                        ' lands at index 2. Preserve keeps entries from earlier domains and
                        ' earlier calls.
                        iServerCounter = iServerCounter + 1
                        ReDim Preserve varServer(iServerCounter)
                        ReDim Preserve varServerUserName(iServerCounter)
                        ReDim Preserve varServerPassword(iServerCounter)

                        ' These are reset for each server, so values left over from the previous
                        ' server cannot carry into this entry if the lookup does not set them.
                        strDomLevelSrvrUsrName = String.Empty
                        strDomLevelSrvrPass = String.Empty
                        varServer(iServerCounter - 1) = "\\" & varComp

                        ' Binding options for the domain are loaded first, except in the Domains
                        ' and Users and Groups categories.
                        If Not (_selectionInfo.ReportCategory = "Domains" Or _selectionInfo.ReportCategory = "Users and Groups") Then
                            ADConnectionManager.GetBindingOptions(varDomInt, False, Nothing)
                        End If
                        ADConnectionManager.GetUserNamePasswordForDomain(varDomInt, strDomLevelSrvrUsrName, strDomLevelSrvrPass)

                        varServerUserName(iServerCounter - 1) = strDomLevelSrvrUsrName
                        varServerPassword(iServerCounter - 1) = strDomLevelSrvrPass
                    Next
                Next
            End If

            'transfer all results to database
            If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                ' For these two categories the save goes to the MDB back end. The setting is
                ' restored right after, and because ADTableZap logs its own exceptions, the
                ' restore runs even when the save fails.
                ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
            End If
            Call ADTableZap(varServer)
            If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
            End If

        Catch exp As Exception
            ' The VB Err object, which Try/Catch fills from the caught exception, supplies the
            ' number and description.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetProfCompForNotDomReports")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the collected array under the current report key. The number after "Report" decides
    ''' the flag passed on: "Report12" gives 12 and True, while "Report305" gives 305 and False.
    ''' </summary>
    Sub ADTableZap(ByRef varContentHolder As Object)
        Dim i As Short

        Try

            ' If the rest of the key is not a number in Short range, CShort throws, the error is
            ' logged, and nothing is saved.
            i = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))

            Call SaveReportSelections(_selectionInfo.ReportKey, (i < 300), varContentHolder)

        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "ADTableZap")
        End Try
    End Sub

    ''' <summary>
    ''' Fills domains or servers according to ADConnectionManager.EnumerationMode. In
    ''' browser-service mode, every profile domain is listed with its credentials. In Active
    ''' Directory mode, Report1 and Report4 get bare domain names; other reports get a "\\name" list
    ''' from the profile's computer view plus "domain\computer" entries with credentials. Each
    ''' branch ends by saving one array through ADTableZap, and any other mode leaves every argument
    ''' as it was.
    ''' </summary>
    Sub GetDomServerForEnumeration(ByRef varServer As Object, ByRef varDomain As Object, ByRef varAdServerList As Object, _
           ByRef iServerCounter As Short, ByRef iDomainCounter As Short, ByRef varDomUserName As Object, _
           ByRef varDomPass As Object, ByRef varServerUserName As Object, ByRef VarServerPassword As Object)

        '----------------------Variables for local domain load
        Dim varLocalDomain As Object
        Dim varLocalDomainList As Object

        Dim varDomLevelSrvrUsrName As String
        Dim varDomLevelSrvrPass As String
        '----------------------Variables for local domain load

        Dim varLclCompProcessdfrmDbase As Object

        Dim varcollComps As List(Of String)

        Try
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then

                '----------------START get domain list from scan profile and load domain servers
                varLocalDomain = New Object
                varLocalDomainList = New Object
                Call DomainTreeBuilder.GetDomainListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString(), varLocalDomain, varLocalDomainList)

                ' varLocalDomainList is used, late-bound, as the domain count and varLocalDomain
                ' as an indexable list. A count of 0 skips the loop, and varDomain is saved as it
                ' was passed in.
                For intCtr As Integer = 0 To varLocalDomainList - 1 Step 1

                    ' This follows the same grow-then-fill pattern as the server arrays: with
                    ' iDomainCounter at 0, the first domain goes to index 0 of an array with
                    ' bounds 0..1.
                    iDomainCounter += 1
                    ReDim Preserve varDomain(iDomainCounter)
                    ReDim Preserve varDomUserName(iDomainCounter)
                    ReDim Preserve varDomPass(iDomainCounter)

                    varDomLevelSrvrUsrName = String.Empty
                    varDomLevelSrvrPass = String.Empty
                    varDomain(iDomainCounter - 1) = varLocalDomain(intCtr)
                    If Not (_selectionInfo.ReportCategory = "Domains" Or _selectionInfo.ReportCategory = "Users and Groups") Then
                        ADConnectionManager.GetBindingOptions(varLocalDomain(intCtr), False, Nothing)
                    End If
                    ADConnectionManager.GetUserNamePasswordForDomain(varLocalDomain(intCtr), varDomLevelSrvrUsrName, varDomLevelSrvrPass)
                    varDomUserName(iDomainCounter - 1) = varDomLevelSrvrUsrName
                    varDomPass(iDomainCounter - 1) = varDomLevelSrvrPass
                Next

                'transfer all results to database

                If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                End If
                Call ADTableZap(varDomain)
                If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                    ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                End If
            ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                ' For Report1 and Report4, only domain names are collected; no binding options or
                ' credentials are fetched.
                If _selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4" Then
                    '----------------START get domain list from scan profile and load domain servers
                    Dim varLocalDomain_Rep1 As New Object
                    Dim varLocalDomainList_Rep1 As New Object
                    Call DomainTreeBuilder.GetDomainListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString(), varLocalDomain_Rep1, varLocalDomainList_Rep1)

                    For intCtr As Integer = 0 To varLocalDomainList_Rep1 - 1 Step 1

                        iDomainCounter += 1
                        ReDim Preserve varDomain(iDomainCounter)

                        varDomain(iDomainCounter - 1) = varLocalDomain_Rep1(intCtr)

                    Next
                    'transfer all results to database

                    If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                        ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                    End If
                    Call ADTableZap(varDomain)
                    If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                        ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                    End If

                Else

                    Dim varLocalDomain_Rep2 As New Object
                    Dim varLocalDomainList_Rep2 As New Object

                    varcollComps = New List(Of String)
                    ' The profile's computer view sets the size of varAdServerList. ReDim without
                    ' Preserve discards its earlier contents, so 3 computers give bounds 0..2,
                    ' each filled below, and 0 computers give an empty array.
                    Call DomainTreeBuilder.GetComputerListView(Me.SavedProfilesComboBox.SelectedItem.ToString(), varcollComps)
                    Dim AdServerCount As Long
                    AdServerCount = varcollComps.Count
                    ReDim varAdServerList((AdServerCount - 1))

                    ReDim Preserve varDomain(iDomainCounter)

                    For Cntr As Integer = 0 To varcollComps.Count - 1 Step 1
                        varAdServerList(Cntr) = "\\" & varcollComps(Cntr).ToString
                    Next

                    ' ReDim without Preserve leaves varDomain with empty slots up to
                    ' iDomainCounter; no domain names are written in this branch.
                    ReDim varDomain(iDomainCounter)
                    '----------------START get domain list from scan profile and load domain servers
                    varLocalDomain = New Object
                    varLocalDomainList = New Object
                    Call DomainTreeBuilder.GetDomainListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString(), varLocalDomain, varLocalDomainList)

                    For intCtr As Integer = 0 To varLocalDomainList - 1 Step 1

                        varcollComps = New List(Of String)
                        varLclCompProcessdfrmDbase = New Object

                        Call DomainTreeBuilder.GetComputerListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString(), varLocalDomain(intCtr), varcollComps, varLclCompProcessdfrmDbase)
                        For i As Integer = 0 To varcollComps.Count - 1
                            iServerCounter = iServerCounter + 1
                            ReDim Preserve varServer(iServerCounter)
                            ReDim Preserve varServerUserName(iServerCounter)
                            ReDim Preserve VarServerPassword(iServerCounter)
                            ' Entries here use the "domain\computer" form, not the "\\computer"
                            ' form used in varAdServerList, and each carries its domain's
                            ' credentials.
                            varServer(iServerCounter - 1) = varLocalDomain(intCtr) & "\" & varcollComps(i).ToString

                            varDomLevelSrvrUsrName = String.Empty
                            varDomLevelSrvrPass = String.Empty

                            ADConnectionManager.GetUserNamePasswordForDomain(varLocalDomain(intCtr), varDomLevelSrvrUsrName, varDomLevelSrvrPass)
                            varServerUserName(iServerCounter - 1) = varDomLevelSrvrUsrName
                            VarServerPassword(iServerCounter - 1) = varDomLevelSrvrPass
                        Next
                        varcollComps = Nothing
                        varLclCompProcessdfrmDbase = Nothing
                    Next

                    'transfer all results to database
                    If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                        ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                    End If
                    ' This branch saves varAdServerList; varServer and the credential arrays are
                    ' only handed back to the caller.
                    Call ADTableZap(varAdServerList)
                    If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                        ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                    End If
                End If
            End If
        Catch exp As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetDomServerForEnumeration")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the servers known for the domain strParentname into the caller's arrays, using
    ''' iServerCounter as the shared index. The dictionary filled by ShowStatusForAllDomains is then
    ''' replaced by ADConnectionManager.DomainMachines, so entries come from that shared property,
    ''' keyed by server name with the server's domain as value. Nothing is saved here.
    ''' </summary>
    Sub GetAllInDomainServersFormat(ByRef strParentname As String, ByRef varServer As Object, ByRef varDomain As Object, _
         ByRef varAdServerList As Object, ByRef iServerCounter As Short, ByRef iDomainCounter As Short, _
         ByRef varDomUserName As Object, ByRef varDomPass As Object, ByRef varServerUserName As Object, ByRef VarServerPassword As Object)

        Dim htblDomServers As New Dictionary(Of String, String)
        Try


            Call ADConnectionManager.ShowStatusForAllDomains(strParentname, htblDomServers)

            htblDomServers = ADConnectionManager.DomainMachines

            ' Reports other than 2, 3, 5, 6 and 7 get "\\server" entries with credentials looked
            ' up by each server's own domain. Those five get a "\\server" entry in varAdServerList
            ' and a "parent\server" entry in varServer at the same index, with no credentials.
            If _selectionInfo.ReportKey <> "Report2" And _selectionInfo.ReportKey <> "Report3" And _selectionInfo.ReportKey <> "Report5" And _selectionInfo.ReportKey <> "Report6" And _selectionInfo.ReportKey <> "Report7" Then

                Dim varServerName As String
                Dim strServerDomain As String
                Dim varDomLevelSrvrUsrName As String
                Dim varDomLevelSrvrPass As String

                For Each varServerName In htblDomServers.Keys

                    iServerCounter = iServerCounter + 1

                    ReDim Preserve varServer(iServerCounter)
                    varServer(iServerCounter - 1) = "\\" & varServerName

                    ReDim Preserve varServerUserName(iServerCounter)
                    ReDim Preserve VarServerPassword(iServerCounter)
                    varDomLevelSrvrUsrName = String.Empty
                    strServerDomain = String.Empty
                    varDomLevelSrvrPass = String.Empty

                    ' The key comes from the same dictionary, so the lookup returns that server's
                    ' domain for the credential call.
                    htblDomServers.TryGetValue(varServerName, strServerDomain)
                    ADConnectionManager.GetUserNamePasswordForDomain(strServerDomain, varDomLevelSrvrUsrName, varDomLevelSrvrPass)
                    varServerUserName(iServerCounter - 1) = varDomLevelSrvrUsrName
                    VarServerPassword(iServerCounter - 1) = varDomLevelSrvrPass
                Next

            Else
                Dim varServerName As String

                For Each varServerName In htblDomServers.Keys

                    iServerCounter = iServerCounter + 1

                    ReDim Preserve varServer(iServerCounter)
                    ' varAdServerList grows with iServerCounter rather than its own length, so its
                    ' entries line up index for index with varServer.
                    ReDim Preserve varAdServerList(iServerCounter)
                    varAdServerList(iServerCounter - 1) = "\\" & varServerName
                    varServer(iServerCounter - 1) = strParentname & "\" & varServerName

                Next
            End If
        Catch exp As Exception

            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetAllInDomainServersFormat")
        End Try

    End Sub

    ''' <summary>
    ''' Asks a COM component, created by ProgID, for the domain controller of SelectedDomain.
    ''' GetDCName writes the name into strDomainName, which is returned empty if it is not set. The
    ''' component gets its log and database paths from CurrentPath, with IsMDB set, before the call.
    ''' There is no Try block, so a failure to create the object or inside GetDCName reaches the
    ''' caller.
    ''' </summary>
    Private Function GetDomainControllerName(ByRef SelectedDomain As String) As String
        Dim strDomainName As String = String.Empty
        Dim ojbARK1 As Object = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
        ojbARK1.WndHandle = 0
        ojbARK1.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
        ojbARK1.DBFileName = CurrentPath("Reports", True)
        ojbARK1.IsMDB = True
        ojbARK1.GetDCName(SelectedDomain, Nothing, strDomainName)
        ojbARK1 = Nothing
        Return strDomainName
    End Function

    ''' <summary>
    ''' Adds the forest's domains to tvwDomServers only when EnumerateDomainsInForest returns True;
    ''' otherwise the tree is left unchanged.
    ''' </summary>
    Private Sub AddForestMenuClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            If ADConnectionManager.EnumerateDomainsInForest() Then
                DomainTreeBuilder.FillTreeWithDomainsEX(Me.tvwDomServers, True, True, "computers", False)
            End If

        Catch exp As Exception

            ' The logged routine name differs from this method's name, so log entries from here
            ' appear under AddForestToolStripMenuItem.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "AddForestToolStripMenuItem")
        End Try


    End Sub

    ''' <summary>
    ''' Empty body: wiring it to an event gives that event no effect.
    ''' </summary>
    Private Sub NoOpEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Refills tvwDomServers when EnumerateButton is clicked. Binding options are loaded with an
    ''' empty controller name. Then _isOnlyDomainReport is set from Reports.IsOnlyDomainReport for
    ''' the current report key, and that value becomes the second argument of FillTreeWithDomainsEX.
    ''' </summary>
    Private Sub AddDomainClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles EnumerateButton.Click
        Try
            Dim varDC As String = ""
            ADConnectionManager.GetBindingOptions(varDC, False, Nothing)
            Dim objRpts As Object = New Reports
            _isOnlyDomainReport = objRpts.IsOnlyDomainReport(_selectionInfo.ReportKey)
            DomainTreeBuilder.FillTreeWithDomainsEX(Me.tvwDomServers, _isOnlyDomainReport, False, "unchecked", False)
        Catch
            ' The Catch has no variable; the log still gets the number and description from Err.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "cmdAddDomain_Click")
        End Try

    End Sub
    ''' <summary>
    ''' Empty body, so tool strip clicks routed here do nothing.
    ''' </summary>
    Private Sub HandleToolStripItemClicked(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
    End Sub

End Class
End Namespace
