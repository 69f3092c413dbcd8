''' <summary>
''' The computer enumeration of a domain into tblADServers, as the report selection runs it for the
''' inventory reports (CollectADComputersInDomain), for arkwe.test (stubs/directory) stored in the
''' connection manager as connected.
''' </summary>
<Collection("ARKWECommon")>
Public Class EnumerationTests

    ''' <summary>
    ''' The domain's stored computers are cleared and the domain is enumerated again. The domain
    ''' controller comes from Domain.GetDomain (GetPDCName), which Mono lacks: with the stored
    ''' account nothing more is asked of the directory; with the logon context the three computer
    ''' searches go on without a server and stop at the ADSI bind (GetObject "LDAP:"), COM that Mono
    ''' lacks. Either way no computer of arkwe.test is stored, and other domains' rows stay.
    ''' </summary>
    <Theory>
    <InlineData(False, 0)>
    <InlineData(True, 3)>
    Public Sub ComputersOfADomain_StopAtTheWindowsDomainLocator(ByVal logonContext As Boolean, ByVal adsiBinds As Integer)
        Using data As New DataFolder()
            Dim db As String = Path.Combine(data.Root, "ARKInv.ark")
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
            cn.Execute("Create Table [tblADServers] (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))")
            cn.Execute("Insert into [tblADServers] values ('arkwe.test', 'WS09', 'WorkStation')")
            cn.Execute("Insert into [tblADServers] values ('other.test', 'SRV1', 'Server')")
            ADConnectionManager.ConnectionTable = New DataTable()
            Assert.True(ADConnectionManager.SaveInConnectionTable(Nothing, "arkwe.test", "arkwe.test", 0, logonContext,
                If(logonContext, "", "CN=Administrator,CN=Users,DC=arkwe,DC=test"), False, "Connected", If(logonContext, "", "Arkwe.Admin1")))

            Assert.True(ADConnectionManager.CollectADComputersInDomain("arkwe.test", db, "", True, True, True))

            Dim rows As New List(Of String)
            Dim rs As Object = cn.Execute("Select DomainName, [Host Name], [Server Type] from [tblADServers]")
            Do While Not rs.EOF
                rows.Add(rs(0).Value & "|" & rs(1).Value & "|" & rs(2).Value)
                rs.MoveNext()
            Loop
            cn.Close()
            Assert.Equal({"other.test|SRV1|Server"}, rows)
            Dim log As String() = data.Log.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Single(log, Function(l) l.Contains("GetPDCName") AndAlso l.Contains("not implemented"))
            Assert.Equal(adsiBinds, log.Count(Function(l) l.Contains("ADsOpenObjectEx")))
        End Using
    End Sub
    ''' <summary>
    ''' The computer chooser's domain tree, filled again from the stored domain list (tblADDomains of
    ''' ARKMain.lst), lists each domain once: there its nodes are keyed "D" plus the domain name.
    ''' </summary>
    <Fact>
    Public Sub ChooserDomainTree_FilledAgain_ListsEachDomainOnce()
        Using data As New DataFolder()
            Dim db As String = Path.Combine(data.UserData, "ARKMain.lst")
            CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
            Dim cn As Object = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
            cn.Execute("Create Table [tblADDomains] (DomainName Text(50), [Forest Name] Text(255))")
            cn.Execute("Insert into [tblADDomains] values ('ARKWE', 'arkwe.test')")
            cn.Close()
            Using chooser As New Form With {.Name = "frmChooseComputers"}
                Dim tree As New TreeView()
                chooser.Controls.Add(tree)
                ADConnectionManager.GetADDomainsEX(tree, False, False, "domain", False)
                ADConnectionManager.GetADDomainsEX(tree, False, False, "domain", False)
                Assert.Equal({"DARKWE"}, tree.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Name).ToArray())
            End Using
        End Using
    End Sub
End Class
