' Helpers in this part of mGlob read domain and host lists from the backend into caller-supplied
' dictionaries, add the enterprise root node to a tree view, look up a scan profile's type, and
' store a profile's computer list. ADConnectionManager.BackEndDatabase is the shared switch: value
' 0 uses Zap, OpenConnection, OpenRecordSet and spaced column names against the HyperVMain.lst
' path, while value 1 uses ZapSQLTable, the Ex connection helpers and prefixed, bracketed table
' names. The two loaders can first empty their tables when forced, then read whatever rows remain.
' SaveComputerListForScanProfile depends on GetScanProfileType for the type it writes with each
' row.
Imports Pelvera.Hyper_V.Suite.DomainScanner
Imports Pelvera.Hyper_V.Suite.Common
Imports Pelvera.Hyper_V.Suite.Common.mVariables
Imports System.DirectoryServices
Imports System.ComponentModel
Imports Pelvera.Hyper_V.Suite.MonitorAnalyzer
Imports Pelvera.Hyper_V.Suite.Reporter

Partial Public Module mGlob

#Region "GLOBAL VARIABLES START"

#End Region

#Region "GLOBAL VARIABLES END"
#End Region

#Region "MODULE PROPERTIES START"

#End Region

#Region "MODULE PROPERTIES END"
#End Region

#Region "MODULE FUNCTIONS START"

    ' Below function extracts all domain names from backend and adds into domain list
    Public Function GetDomainsAD(ByRef Domains As Dictionary(Of String, Boolean), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
        ' Any runtime error, including a duplicate key raised by Domains.Add, jumps to MyErr,
        ' which logs it and resumes at MyExit so the recordset and connection are still closed;
        ' entries added before the error stay in Domains.
        On Error GoTo MyErr
        Dim MobjConnection As Object
        Dim MobjRecordset As Object
        Dim MnodDomainTree As New TreeNode
        Dim MbooConnected As Boolean = False
        Dim MbooRetVal As Boolean = False
        Dim MstrTable As String = String.Empty
        Dim blnValue As Boolean
        MobjConnection = Nothing
        MobjRecordset = Nothing
        ' The result starts as True and is set to False after an error is logged through MyErr.
        GetDomainsAD = True
        ' A forced run empties both the domain and server tables before reading, passing an empty
        ' criterion where SaveComputerListForScanProfile passes a profile filter, so the read
        ' below can return fewer rows or none.
        If AB_Forced Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                Call Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName, "")
                Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName, "")
            End If
        End If
        ' For backend 1 the table name is built as prefix, then "MainDB", then the table; for
        ' example, a prefix of "X_" gives [X_MainDBtblADDomains], the same name the forced clear
        ' uses.
        If ADConnectionManager.BackEndDatabase = 1 Then
            MstrTable = "MainDB"
        End If
        ' Only the "greencomputer" picture stamps TreeLastRefreshed with the current time; any
        ' other value, including the default "computers", leaves it unchanged.
        If AStr_SelPict = "greencomputer" Then
            TreeLastRefreshed = Now
        End If
        ' The manager's domain list is loaded on each call, after any forced clear and before the
        ' backend connection is opened.
        ADConnectionManager.LoadADDomainList()
        If ADConnectionManager.BackEndDatabase = 0 Then
            MobjConnection = CreateObject("ADODB.Connection")
            MobjRecordset = CreateObject("ADODB.Recordset")
            MbooConnected = OpenConnection(MobjConnection, CurrentPath("HyperVMain.lst", True))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            MbooConnected = OpenDBConnectionEx(MobjConnection, ADConnectionManager.GetSQLDBName)
        End If
        If MbooConnected = True Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' DISTINCT removes only whole duplicate rows, so one domain name stored with two
                ' different IsHost values still gives two rows, and the second Add raises an error
                ' that ends the loop through MyErr.
                MbooRetVal = OpenRecordSet(MobjRecordset, "Select distinct * from tblADDomains", MobjConnection, 0, 1, 3)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                MbooRetVal = OpenRecordsetEx(MobjConnection, MobjRecordset, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & MstrTable & "tblADDomains]")
            End If
            If MbooRetVal = True Then
                Do While Not MobjRecordset.EOF
                    ' Only the exact value "Y" marks a domain as a host; every other value maps to
                    ' False.
                    blnValue = IIf(MobjRecordset("IsHost").Value = "Y", True, False)
                    ' The two backends name the column differently ("DomainName" against "Domain
                    ' Name"); rows with a null name are skipped rather than added.
                    If ADConnectionManager.BackEndDatabase = 1 Then
                        If Not IsDBNull(MobjRecordset("DomainName").Value) Then
                            Call Domains.Add(MobjRecordset("DomainName").Value, blnValue)
                        End If
                    Else
                        If Not IsDBNull(MobjRecordset("Domain Name").Value) Then
                            Call Domains.Add(MobjRecordset("Domain Name").Value, blnValue)
                        End If
                    End If
                    Call MobjRecordset.MoveNext
                Loop
            End If
        End If
MyExit:
        ' MyExit runs on success and after an error, so both close helpers are called even when
        ' the open step failed and the objects may still be Nothing.
        If ADConnectionManager.BackEndDatabase = 0 Then
            Call CloseRecordset(MobjRecordset, True)
        Else
            Call CloseRecordsetEx(MobjRecordset)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            Call CloseConnection(MobjConnection)
        Else
            Call CloseDBConnectionEx(MobjConnection)
        End If
        Exit Function
MyErr:
        Call WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsAD")
        GetDomainsAD = False
        Resume MyExit
    End Function
    ' Above function extracts all domain names from backend and adds into domain list

    ' Below loads Host names from backend and adds into Host dictionary
    Public Sub LoadHostFromDB(ByRef Hosts As Dictionary(Of String, String), ByVal strModuleName As String, Optional ByRef AB_Forced As Boolean = False)
        Dim MstrTable As String = String.Empty
        Dim MobjConnection = Nothing
        Dim MobjRecordset = Nothing
        Dim AB As Boolean = False
        Dim blnOpenTable As Boolean = False
        Dim dtConnectionTable As DataTable
        Dim lngIndex As Integer

        ' No value is returned, so a caller cannot tell an empty host table from a failure; errors
        ' are only written to the log.
        Try
            ' A forced run empties the hosts table first, so the loop below finds no rows unless
            ' something refills the table in between.
            If AB_Forced Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call Zap("tblHosts", CurrentPath("HyperVMain.lst", True), "")
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblHosts]", ADConnectionManager.GetSQLDBName, "")
                End If
            End If
            ' The connection table is passed through SaveConnectionIntoDB and then assigned back
            ' to ADConnectionManager before any host row is read.
            dtConnectionTable = ADConnectionManager.ConnectionTable
            SaveConnectionIntoDB(dtConnectionTable)
            ADConnectionManager.ConnectionTable = dtConnectionTable
            If ADConnectionManager.BackEndDatabase = 1 Then
                MstrTable = "MainDB"
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                MobjConnection = CreateObject("ADODB.Connection")
                MobjRecordset = CreateObject("ADODB.Recordset")
                AB = OpenConnection(MobjConnection, CurrentPath("HyperVMain.lst", True))
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                AB = OpenDBConnectionEx(MobjConnection, ADConnectionManager.GetSQLDBName)
            End If
            If AB Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnOpenTable = OpenRecordSet(MobjRecordset, "Select distinct * from tblHosts", MobjConnection, 0, 1, 3)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    blnOpenTable = OpenRecordsetEx(MobjConnection, MobjRecordset, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & MstrTable & "tblHosts]")
                End If
                lngIndex = 0
                If blnOpenTable = True Then
                    ' Hosts is keyed by host name with the domain as value; a host name already in
                    ' the dictionary makes Add throw, which lands in Catch and leaves the entries
                    ' added so far.
                    Do While Not MobjRecordset.EOF
                        lngIndex = lngIndex + 1
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            If Not IsDBNull(MobjRecordset("Domain Name").Value) Then
                                Call Hosts.Add(MobjRecordset("Host Name").Value, MobjRecordset("Domain Name").Value)
                            End If
                        Else
                            If Not IsDBNull(MobjRecordset("DomainName").Value) Then
                                Call Hosts.Add(MobjRecordset("Host Name").Value, MobjRecordset("DomainName").Value)
                            End If
                        End If
                        Call MobjRecordset.MoveNext
                    Loop
                End If
            End If
        Catch Exp As Exception
            ' The Catch block closes the recordset and connection, and the Finally block runs the
            ' same close calls again on every path.
            Call WriteToLog(Err.Number, Exp.Message, "SELLETOHyperV-mMain", "LoadHostFromDB")
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseRecordset(MobjRecordset, True)
            Else
                Call CloseRecordsetEx(MobjRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseConnection(MobjConnection)
            Else
                Call CloseDBConnectionEx(MobjConnection)
            End If
        Finally
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseRecordset(MobjRecordset, True)
            Else
                Call CloseRecordsetEx(MobjRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseConnection(MobjConnection)
            Else
                Call CloseDBConnectionEx(MobjConnection)
            End If
        End Try
    End Sub
    ' Above loads Host names from backend and adds into Host dictionary

    ''' <summary>
    ''' add label for enterprise view - root node
    ''' </summary>
    ''' <param name="objTreeview" type="System.Windows.Forms.TreeView">
    '''     <para>
    '''         TreeView
    '''     </para>
    ''' </param>
    ''' <param name="strInternalResourceName" type="String">
    '''     <para>
    '''         Node Text
    '''     </para>
    ''' </param>
    ''' <param name="RootNodeReference" type="System.Windows.Forms.TreeNode">
    '''     <para>
    '''         Root Node For Enterprise View
    '''     </para>
    ''' </param>
    ''' <param name="strNodeImage" type="Object">
    '''     <para>
    '''         Select Picture
    '''     </para>
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' <returns>
    '''     <para>
    '''         Return add TreenodeName
    '''     </para>
    ''' </returns>
    Public Function AddRootTreeNode(ByRef objTreeview As TreeView, ByVal strInternalResourceName As String, ByRef RootNodeReference As TreeNode, Optional ByVal strNodeImage As Object = "net") As Boolean
        Dim bValue As Boolean
        Try
            ' The reference is cleared first, so it is Nothing whenever the function returns
            ' False.
            RootNodeReference = Nothing
            bValue = False
            ' Both checks run, and a missing tree view or a blank or whitespace-only name adds
            ' nothing and returns False.
            If Not (objTreeview Is Nothing) And Not ISEmpty(Trim(strInternalResourceName)) Then
                ' The comparison ignores case, so "configurations" gives "Enterprise -
                ' VMCONFIGURATIONS"; any other name is upper-cased, so "hosts" gives "Enterprise -
                ' HOSTS".
                If UCase(strInternalResourceName) = UCase("Configurations") Then
                    ' The node is added with an empty key, and strNodeImage serves as both its
                    ' image and selected image.
                    RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("VMConfigurations"), strNodeImage, strNodeImage)
                Else
                    RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(strInternalResourceName), strNodeImage, strNodeImage)
                End If
                bValue = True
            End If
        Catch Exp As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "AddRootTreeNode")
            bValue = False
        Finally
            ' The result is assigned in Finally, so the function returns False after a logged
            ' exception and True only after a node was added.
            AddRootTreeNode = bValue
        End Try
    End Function

    Public Function GetScanProfileType(ByVal strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Boolean
        On Error GoTo MyErr
        Dim bValue As Boolean
        Dim sp As ScanProfile

        ' ProfileType is reset to its default before the lookup, so the caller receives that
        ' default when initialisation or the lookup fails.
        ProfileType = Nothing
        bValue = False

        sp = New ScanProfile
        With sp
            ' GetProfileType is called only after Initialize succeeds with the application path,
            ' the error log path and "2.0"; a failed Initialize returns False without a lookup.
            If .Initialize(CurrentPath(Nothing, True), CurrentPath("SELLETOHyperVErrorLog.Log", True), "2.0") Then
                bValue = .GetProfileType(strProfileName, ProfileType)
            End If
        End With
MyExit:
        sp = Nothing
        GetScanProfileType = bValue
        Exit Function
' After an error the function returns whatever bValue held, which is False unless GetProfileType
' had already returned.
MyErr:
        Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "GetScanProfileType")
        Resume MyExit
    End Function

    Public Function SaveComputerListForScanProfile(ByVal strDatabaseName As String, ByVal strProfileName As String, ByVal strDomainName As String) As Boolean
        On Error GoTo MyErr
        Dim rsOutput As Object
        Dim lstComputerList As Object
        Dim lstListOfComputerAdded As Object
        Dim cnOutput As Object
        Dim ProfileType As ScanProfileTypeEnum
        Dim strHostName As String
        Dim bValue As Boolean

        rsOutput = Nothing
        cnOutput = Nothing
        bValue = False
        lstComputerList = New List(Of String)
        ' A blank or whitespace-only profile name returns False without touching the database.
        If Not ISEmpty(Trim(strProfileName)) Then
            ' Existing rows for the profile are deleted only after the type and computer list are
            ' fetched and the output recordset is open.
            If GetScanProfileType(strProfileName, ProfileType) Then
                If GetComputerListForScanProfile(strProfileName, strDomainName, lstComputerList, lstListOfComputerAdded) Then
                    If Not IsNothing(lstComputerList) Then
                        cnOutput = CreateObject("ADODB.Connection")
                        If OpenConnection(cnOutput, strDatabaseName) Then
                            rsOutput = CreateObject("ADODB.Recordset")
                            ' The WHERE 1=2 condition matches no rows, so the recordset opens
                            ' empty but carries the table's columns for AddNew.
                            If OpenRecordSet(rsOutput, "SELECT * FROM tblProfileComputerList WHERE 1=2", cnOutput, 0, 3, 3) Then
                                ' Only rows for this profile are deleted, and the delete uses
                                ' strDatabaseName, the same database as the open connection.
                                Call Zap("tblProfileComputerList", strDatabaseName, "[Profile Name] = " & Quotes(strProfileName))
                                ' Each host name becomes one new row carrying the profile name,
                                ' the type from GetScanProfileType and the given domain; an empty
                                ' list inserts nothing yet still returns True after the old rows
                                ' were deleted.
                                For Each strHostName In lstComputerList
                                    rsOutput.AddNew()
                                    rsOutput("Profile Name") = strProfileName
                                    rsOutput("Profile Type") = ProfileType
                                    rsOutput("Domain Name") = strDomainName
                                    rsOutput("Host Name") = strHostName
                                    rsOutput.Update()
                                Next
                                bValue = True
                                CloseRecordset(rsOutput, True)
                            End If
                            CloseConnection(cnOutput)
                        End If
                    End If
                End If
            End If
        End If
MyExit:
        If Not (rsOutput Is Nothing) Then
            CloseRecordset(rsOutput, True)
        End If

        If Not (cnOutput Is Nothing) Then
            CloseConnection(cnOutput)
        End If

        If Not (lstComputerList Is Nothing) Then
            lstComputerList = Nothing
        End If

        SaveComputerListForScanProfile = bValue
        Exit Function
' An error in the insert loop returns False after the old rows were already deleted and some new
' rows may already be saved; MyExit then closes whatever objects are still set.
MyErr:
        Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "SaveComputerListForScanProfile")
        Resume MyExit
    End Function

#End Region

End Module
