Imports Pelvera.Windows.Management

<Collection("HyperVSuiteCommon")>
Public Class ConnectionTests

    Private Const Admin As String = "ARKWE\Administrator"

    ''' <summary>
    ''' Connect to a host with saved credentials: the dialog lists the stored profiles, picking one
    ''' fills its password, OK binds through the connection manager. The bind needs the domain
    ''' locator of Windows (Domain.GetDomain, DsGetDcName), which Mono lacks: the user is told the
    ''' domain was not found, the dialog stays open and nothing is saved.
    ''' </summary>
    <Fact>
    Public Sub ConnectWithSavedCredentialsStopsAtTheDomainLocator()
        Using data As New DataFolder()
            Dim store As String = StoredCredential.StoreFolder
            StoredCredential.StoreFolder = data.Root
            Try
                ADConnectionManager.ConnectionTable = New DataTable()
                Assert.True(ARKWECommon.ProfileManagment.AddProfile(Admin, "Arkwe.Admin1"))
                Dim profiles As String = Nothing, password As String = Nothing, message As String = Nothing, stillOpen As Boolean
                Using dialog As New frmEnumeration()
                    Ui.WhenShown("frmEnumeration",
                        Sub(f)
                            Dim users As ComboBox = Ui.Find(Of ComboBox)(f, "cboUserName")
                            profiles = String.Join("|", users.Items.Cast(Of Object)())
                            Ui.Find(Of CheckBox)(f, "chkConnectas").Checked = False
                            Ui.Find(Of TextBox)(f, "txtDomainName").Text = "arkwe.test"
                            users.SelectedIndex = users.Items.IndexOf(Admin)
                            password = Ui.Find(Of TextBox)(f, "txtPassword").Text
                            Ui.WhenShown("MessageBoxForm", Sub(m)
                                                               message = CStr(m.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(m))
                                                               Ui.Click(m, "OK")
                                                           End Sub)
                            Ui.Find(Of Button)(f, "cmdOK").PerformClick()
                            stillOpen = f.Visible
                            f.Close()
                        End Sub)
                    dialog.ShowDialog()
                End Using
                Assert.Contains(Admin, profiles)
                Assert.Equal("Arkwe.Admin1", password)
                Assert.Equal("The specified domain does not exist. Specify a valid domain name.", message)
                Assert.True(stillOpen)
                Assert.Equal(0, ADConnectionManager.ConnectionTable.Rows.Count)
            Finally
                StoredCredential.StoreFolder = store
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A user name that is not domain\user (such as the DN that Mono binds with) is refused with a
    ''' tip before any connection is tried.
    ''' </summary>
    <Fact>
    Public Sub AUserNameOutsideDomainFormatIsRefused()
        Using data As New DataFolder()
            ADConnectionManager.ConnectionTable = New DataTable()
            Dim tip As String = Nothing
            Using dialog As New frmEnumeration()
                Ui.WhenShown("frmEnumeration",
                    Sub(f)
                        Ui.Find(Of CheckBox)(f, "chkConnectas").Checked = False
                        Ui.Find(Of TextBox)(f, "txtDomainName").Text = "arkwe.test"
                        Ui.Find(Of ComboBox)(f, "cboUserName").Text = "CN=Administrator,CN=Users,DC=arkwe,DC=test"
                        Ui.Find(Of TextBox)(f, "txtPassword").Text = "Arkwe.Admin1"
                        Ui.Find(Of Button)(f, "cmdOK").PerformClick()
                        Dim statusTip As ToolTip = CType(f.GetType().GetProperty("StatusTip", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f), ToolTip)
                        tip = statusTip.ToolTipTitle & ": " & statusTip.GetToolTip(Ui.Find(Of ComboBox)(f, "cboUserName"))
                        f.Close()
                    End Sub)
                dialog.ShowDialog()
            End Using
            Assert.Equal(0, ADConnectionManager.ConnectionTable.Rows.Count)
            Assert.Equal("ARKWE: ", tip)
        End Using
    End Sub

    ''' <summary>
    ''' The hosts listed for a domain in tblADServers (HyperVMain.lst) become the domain's nodes in
    ''' the forest dialog, checked as the domain is and tagged as hosts, which OK collects.
    ''' </summary>
    <Fact>
    Public Sub HostsOfADomainAreListedFromTblADServers()
        Using data As New DataFolder()
            data.NewDatabase("HyperVMain.lst",
                "CREATE TABLE [tblADServers] ([Host Name] TEXT(255), [DomainName] TEXT(255))",
                "INSERT INTO [tblADServers] VALUES ('HV01', 'arkwe.test')",
                "INSERT INTO [tblADServers] VALUES ('HV02', 'arkwe.test')",
                "INSERT INTO [tblADServers] VALUES ('WS09', 'other.test')")
            Using dialog As New frmAddDomainsFromForest()
                Dim domain As New TreeNode("arkwe.test")
                domain.Nodes.Add("FirstNode", "FirstNode")
                Dim found As Boolean
                dialog.AddNodesForAD(domain, "arkwe.test", found, True)
                Assert.True(found)
                Assert.Equal({"HV01", "HV02"}, domain.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                Assert.True(domain.Nodes.Cast(Of TreeNode)().All(Function(n) n.Checked AndAlso n.Tag.Equals(frmAddDomainsFromForest.DOM_ITEM)))

                Dim other As New TreeNode("empty.test")
                found = False
                dialog.AddNodesForAD(other, "empty.test", found, False)
                Assert.False(found)
                Assert.Empty(other.Nodes)
            End Using
        End Using
    End Sub
End Class
