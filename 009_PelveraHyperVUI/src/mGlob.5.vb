' Loads the computers of one domain from either an Access file or SQL Server into a Windows Forms
' TreeView, and opens Jet OLE DB connections. The tree loader checks the store for the domain
' first and, if no rows exist, has the shared collector write them before reading them back. It
' groups hosts under a domain-controller branch or a servers/workstations branch. Node keys of the
' form "D" + domain + "\" + host let a repeated call skip hosts already shown. Strict checking is
' off because the ADODB connection and recordset are late-bound Object values.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Pelvera.Hyper_V.Common.Utilities
Imports Pelvera.Win.TaskScheduler
Imports Pelvera.Win.ServiceManager
Imports System.Management
Imports Microsoft.Win32

Imports System.Management.Automation
Imports System.Collections.Generic
Imports System.Security.AccessControl
Imports Pelvera.Win.Managment.Hyper_V
Imports Pelvera.Win.Managment.HyperVEx
Imports System.Reflection
Imports System.DirectoryServices
Imports Pelvera.Common.Utilities
Imports Pelvera.Common.ADManager
Imports Hyper_V_Suite_Common


Partial Public Module mGlob
    ''' <summary>
    ''' Fills ATree with the computers stored for one domain, collecting them first if the store has
    ''' none for it. The result is set to True before any store access; the error handler logs the
    ''' failure and resets it to False.
    ''' </summary>
    Public Function GetComputersInDomain(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
        On Error GoTo L1

        Dim ASTR_Server As String
        Dim ADBconn As Object = Nothing
        Dim ANODE As TreeNode
        Dim ARst1 As Object = Nothing
        Dim ADomainNode As TreeNode
        Dim ast_KeyName As String

        Dim AObjBindEnvironment As Object = Nothing
        Dim APortNo As Object = Nothing
        Dim asserverdomain As String

        Dim AstrSql As String

        Dim AStrDomain As String

        Dim AblBackGroundColor As Boolean
        Dim APropertiesXML As String
        AblBackGroundColor = False
        Dim ABWithObjClass As Boolean
        ABWithObjClass = False

        ' The node's text is used only when root mode is on and a node is supplied. Otherwise the
        ' optional name is used, so ABWithRoot True with ANodeDomain Nothing still falls back to
        ' AStr_DomainName.
        If ABWithRoot And Not (ANodeDomain Is Nothing) Then
            AStrDomain = ANodeDomain.Text
        Else
            AStrDomain = AStr_DomainName
        End If

        GetComputersInDomain = True

        Dim AstrQuery As String = String.Empty
        ' Access uses the predefined query constant. SQL Server builds the table name from the
        ' configured table prefix plus "MainDBtblServers".
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.MSAccess Then
            AstrQuery = HYPERV_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseType.SQLServer Then
            AstrQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
        End If
        ' Single quotes are doubled so a name such as O'Brien.local becomes O''Brien.local inside
        ' the SQL literal instead of ending it early.
        Dim ASTRSQLCondition As String = AstrQuery & " where DomainName='" & Replace(AStrDomain, "'", "''") & "'"

        ' The store for HasData is the HyperVMain.lst file under the current path for Access, or
        ' the configured SQL database name. Collection runs only when this domain has no rows yet.
        If HasData(ASTRSQLCondition, IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseType.MSAccess, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) = False Then

            Dim Astr_Domain As String
            Dim AStr_Account As String
            Dim ab_LocalCredFail As Boolean

            Astr_Domain = String.Empty
            AStr_Account = String.Empty
            ab_LocalCredFail = False
            ' Credentials are looked up only when binding options exist for the domain. Otherwise
            ' empty domain and account strings and a False local flag go to the collector, and
            ' IsLocalBinding is left unchanged.
            If ADConnectionManager.GetBindingOptions(AStrDomain, False, Nothing) Then
                ADConnectionManager.GetBindingCredentials(AStrDomain, Astr_Domain, AStr_Account, ab_LocalCredFail)
                ADConnectionManager.IsLocalBinding = ab_LocalCredFail
            End If
            ' The collector receives the domain, the HyperVMain.lst path and the credentials
            ' gathered above. The rows it stores are read back by the queries below.
            ARKWECommon.Utilities.GetComputersInDomain(AStrDomain, CurrentPath("HyperVMain.lst", True), Astr_Domain, AStr_Account, ab_LocalCredFail)

        End If


        ' The store is reopened after any collection so newly written rows are included. Access
        ' reads through a forward-only, read-only, client-side cursor.
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.MSAccess Then


            ADBconn = CreateObject("ADODB.Connection")
            ARst1 = CreateObject("ADODB.Recordset")
            OpenConnection(ADBconn, CurrentPath("HyperVMain.lst", True))
            OpenRecordSet(ARst1, "Select * from tblServers where DomainName='" & Replace(AStrDomain, "'", "''") & "'", ADBconn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseType.SQLServer Then

            ' The recordset is opened only if the connection succeeds. If it is not, ARst1 stays
            ' Nothing, the EOF test below raises, and the handler returns False.
            If OpenDBConnectionEx(ADBconn, ADConnectionManager.GetSQLDBName) Then
                OpenRecordsetEx(ADBconn, ARst1, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where DomainName='" & Replace(AStrDomain, "'", "''") & "'")
            End If

        End If

        Dim i_Counter As Int16
        i_Counter = 0
        ' Rooted layout: the domain node's first child is treated as a placeholder. It is
        ' relabelled as an error when nothing is found, or removed before real hosts are added.
        ' The domain node must therefore already have at least one child.
        If ABWithRoot And Not (ANodeDomain Is Nothing) Then

            If (ARst1.EOF = True) Then
                ANodeDomain.FirstNode.Text = ("No Servers/Workstations found")
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                ANodeDomain.Nodes(0).Remove()

                While Not (ARst1.EOF)

                    Dim Str_ServerType As String


                    Str_ServerType = ARst1("Server Type").value.ToString

                    ' A "Server Type" of exactly "DC" goes under "Domain Controllers". Any other
                    ' value, including an empty one, goes under the "WKC" group.
                    Select Case Str_ServerType
                        Case ("DC")
                            If Not ANodeDomain Is Nothing = True Then

                                ' Each group node is created once, on the first host of its type,
                                ' so a domain with only workstations never gets a "DC" branch.
                                If ANodeDomain.Nodes.ContainsKey("DC") = False Then
                                    ADomainNode = ANodeDomain.Nodes.Add("DC", "Domain Controllers")
                                    ADomainNode.Tag = "DC"
                                End If

                                ' Example: domain node "corp.local" and host "HV01" give the key
                                ' "Dcorp.local\HV01". ContainsKey stops a refresh from adding the
                                ' same host twice.
                                If ANodeDomain.Nodes("DC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").Value) = False Then

                                    ANODE = ANodeDomain.Nodes("DC").Nodes.Add("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                    ANODE.Tag = "DC"
                                    If ABWithSelectedPicture Then ANODE.SelectedImageKey = "greencomputersel"
                                End If
                            Else

                                ' Without a domain node, hosts are added flat at the tree root.
                                ' The key uses AStrDomain, and the node is fetched back by that
                                ' key to set its tag.
                                ATree.Nodes.Add("D" & AStrDomain & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                ATree.Nodes.Item("D" & AStrDomain & "\" & ARst1.Fields("Host Name").Value).Tag = "server"
                            End If
                        Case Else

                            If Not ANodeDomain Is Nothing Then
                                If ANodeDomain.Nodes.ContainsKey("WKC") = False Then
                                    ADomainNode = ANodeDomain.Nodes.Add("WKC", "Servers/Workstations")
                                    ADomainNode.Tag = "WKC"
                                End If

                                If ANodeDomain.Nodes("WKC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").Value) = False Then

                                    ANODE = ANodeDomain.Nodes("WKC").Nodes.Add("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                    ANODE.Tag = "server"
                                    If ABWithSelectedPicture Then ANODE.SelectedImageKey = "greencomputersel"
                                End If
                            Else

                                ATree.Nodes.Add("D" & AStrDomain & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                ATree.Nodes.Item("D" & AStrDomain & "\" & ARst1.Fields("Host Name").Value).Tag = "server"

                            End If


                    End Select
                    ' Moving forward is required on every row, whichever branch ran, or the loop
                    ' would never reach EOF.
                    ARst1.MoveNext()
                End While


            End If
        Else

            ' Non-rooted layout: the whole tree is emptied first, so earlier content is replaced
            ' rather than merged.
            ATree.Nodes.Clear()

            If (ARst1.EOF = True) Then
                ' An empty result leaves a single node with an empty key and the "domainerror"
                ' image.
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else

                While Not (ARst1.EOF)

                    Dim Str_ServerType As String

                    Str_ServerType = ARst1("Server Type").value.ToString

                    Select Case Str_ServerType
                        Case ("DC")
                            If Not ANodeDomain Is Nothing Then

                                If ANodeDomain.Nodes.ContainsKey("DC") = False Then
                                    ADomainNode = ANodeDomain.Nodes.Add("DC", "Domain Controllers")
                                    ADomainNode.Tag = "DC"
                                End If

                                If ANodeDomain.Nodes("DC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").value) = False Then

                                    ANODE = ANodeDomain.Nodes("DC").Nodes.Add("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                    ANODE.Tag = "server"

                                    If ABWithSelectedPicture Then ANODE.SelectedImageKey = "greencomputersel"
                                End If
                            Else

                                ' Here the node returned by Add is kept, so the selected image can
                                ' be set on flat root nodes as well.
                                ANODE = ATree.Nodes.Add("D" & AStrDomain & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                ATree.Nodes.Item("D" & AStrDomain & "\" & ARst1.Fields("Host Name").Value).Tag = "server"

                                If ABWithSelectedPicture Then ANODE.SelectedImageKey = "greencomputersel"
                            End If
                        Case Else

                            If Not ANodeDomain Is Nothing Then
                                If ANodeDomain.Nodes.ContainsKey("WKC") = False Then
                                    ' In this layout the non-DC group is labelled
                                    ' "Workstation(s)", while the rooted layout uses
                                    ' "Servers/Workstations" for the same "WKC" key.
                                    ADomainNode = ANodeDomain.Nodes.Add("WKC", "Workstation(s)")
                                    ADomainNode.Tag = "WKC"
                                End If

                                If ANodeDomain.Nodes("WKC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").value) = False Then

                                    ANODE = ANodeDomain.Nodes("WKC").Nodes.Add("D" & ANodeDomain.Text & "\" & ARst1.Fields("Host Name").Value, ARst1.Fields("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                    ANODE.Tag = "server"
                                    If ABWithSelectedPicture Then ANODE.SelectedImageKey = "greencomputersel"
                                End If
                            Else

                                ANODE = ATree.Nodes.Add("D" & AStrDomain & "\" & ARst1.Fields("Host Name").value, ARst1.Fields("Host Name").value, AStr_SelPict, AStr_SelPict)
                                ATree.Nodes.Item("D" & AStrDomain & "\" & ARst1.Fields("Host Name").value).Tag = "server"
                                If ABWithSelectedPicture Then ANODE.SelectedImageKey = "greencomputersel"

                            End If


                    End Select
                    ARst1.MoveNext()
                End While

            End If
        End If


' Cleanup is reached both on normal completion and through Resume from the handler. The close
' helpers are chosen by backend, and any backend other than Access uses the Ex pair.
Outofmethod:
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseType.MSAccess Then
            CloseRecordset(ARst1, True)
            CloseConnection(ADBconn)
        Else
            CloseRecordsetEx(ARst1)
            CloseDBConnectionEx(ADBconn)
        End If

        Exit Function
L1:
        ' After logging with the module and function names, control returns to cleanup so the
        ' recordset and connection are closed on failure too.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain")
        GetComputersInDomain = False
        Resume Outofmethod
    End Function

    ''' <summary>
    ''' Builds a Jet 4.0 connection string by appending DataSource directly and opens it. Any
    ''' exception, such as a bad path or a missing provider, is swallowed and reported only as
    ''' False. When the constructor succeeds but Open fails, dbConnection still holds the unopened
    ''' connection. On success, closing the connection is left to the caller.
    ''' </summary>
    Public Function OpenOLEDBConnection(ByRef dbConnection As System.Data.OleDb.OleDbConnection, ByVal DataSource As String) As Boolean
        Dim l_Flag As Boolean
        l_Flag = False
        Try
            dbConnection = New System.Data.OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
            dbConnection.Open()
            l_Flag = True
        Catch _ex As Exception
            l_Flag = False
        End Try
        Return l_Flag
    End Function


End Module
