Imports Pelvera.Windows.Management

<Collection("ARKWECommon")>
Public Class ConnectionDialogTests

    ''' <summary>
    ''' A connection stored as adding one leaves it (after its directory bind, which needs the
    ''' Windows directory classes Mono lacks): listed in the connection manager, opened for editing
    ''' with its stored credentials, then deleted.
    ''' </summary>
    <Fact>
    Public Sub ConnectionManager_ListsEditsAndDeletesAStoredConnection()
        Using data As New DataFolder()
            Dim store As String = StoredCredential.StoreFolder
            StoredCredential.StoreFolder = data.Root
            Try
                ADConnectionManager.ConnectionTable = New DataTable()
                Assert.True(ProfileManagment.AddProfile("ARKWE\Administrator", "Arkwe.Admin1"))
                Assert.True(ADConnectionManager.SaveInConnectionTable(Nothing, "arkwe.test", "arkwe.test", 0, False, "ARKWE\Administrator", True, "Not Connected", "Arkwe.Admin1"))
                Dim listed As String = Nothing, edited As String = Nothing, remaining As Integer = -1
                Using manager As New frmConnectionManager()
                    Ui.WhenShown("frmConnectionManager",
                        Sub(f)
                            Dim grid As DataGridView = Ui.Find(Of DataGridView)(f, "dgConnectEntries")
                            Dim strip As ToolStrip = Ui.Find(Of ToolStrip)(f, "OptionsStrip")
                            grid.Rows(0).Selected = True
                            listed = grid.Rows(0).Cells("DomainName").Value & "|" & grid.Rows(0).Cells("UserName").Value & "|" & grid.Rows(0).Cells("ConnectionStatus").Value
                            Ui.WhenShown("frmEnumeration", Sub(g)
                                                               edited = g.Text & "|" & Ui.Find(Of TextBox)(g, "txtDomainName").Text & "|" & Ui.Find(Of ComboBox)(g, "cboUserName").Text & "|" & Ui.Find(Of TextBox)(g, "txtPassword").Text
                                                               g.Close()
                                                           End Sub)
                            ClickItem(strip, "editconnection")
                            Ui.WhenShown("MessageBoxForm", Sub(m) Ui.Click(m, "Yes"))
                            ClickItem(strip, "deleteconnection")
                            remaining = grid.Rows.Count
                            f.Close()
                        End Sub)
                    manager.ShowDialog()
                End Using
                Assert.Equal("arkwe.test|ARKWE\Administrator|Not Connected", listed)
                Assert.Equal("Edit domain|arkwe.test|ARKWE\Administrator|Arkwe.Admin1", edited)
                Assert.Equal(0, remaining)
                Assert.Equal(0, ADConnectionManager.ConnectionTable.Rows.Count)
            Finally
                StoredCredential.StoreFolder = store
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' A click on a tool strip item as Windows reports it (ItemClicked); Mono's PerformClick
    ''' raises only the item's own Click.
    ''' </summary>
    Private Shared Sub ClickItem(ByVal strip As ToolStrip, ByVal tag As String)
        Dim item As ToolStripItem = strip.Items.Cast(Of ToolStripItem)().First(Function(i) tag.Equals(i.Tag))
        GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(strip, {New ToolStripItemClickedEventArgs(item)})
    End Sub

    <Theory>
    <InlineData(GetType(frmConnectionManager))>
    <InlineData(GetType(frmForestManager))>
    <InlineData(GetType(frmEnumeration))>
    <InlineData(GetType(frmForestEnumeration))>
    <InlineData(GetType(frmAddDomainsFromForest))>
    <InlineData(GetType(SettingsCopierConfirmationDialog))>
    Public Sub Dialog_Opens(ByVal dialogType As Type)
        Using data As New DataFolder()
            Dim shown As Boolean = False
            Using dialog As Form = CType(Activator.CreateInstance(dialogType), Form)
                Ui.WhenShown(dialogType.Name, Sub(f)
                                                  shown = f.Visible
                                                  f.Close()
                                              End Sub)
                dialog.ShowDialog()
            End Using
            Assert.True(shown)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordPrompt_ShowsTheDomainAndUser_AndNeedsAPassword()
        Using data As New DataFolder()
            Dim labels As String = Nothing
            Dim result As DialogResult
            Using prompt As New frmPasswordConnect("arkwe.test", "ARKWE\Administrator")
                Ui.WhenShown("frmPasswordConnect", Sub(f)
                                                       labels = Ui.Find(Of Label)(f, "lblInputDomainName").Text & " " & Ui.Find(Of Label)(f, "lblInputUserName").Text
                                                       Ui.Click(f, "OK")
                                                       Dim stillOpen As Boolean = f.Visible
                                                       Ui.Find(Of TextBox)(f, "txtPassword").Text = "Arkwe.Admin1"
                                                       If stillOpen Then Ui.Click(f, "OK")
                                                   End Sub)
                result = prompt.ShowDialog()
                Assert.Equal("Arkwe.Admin1", prompt.txtPassword.Text)
            End Using
            Assert.Equal("arkwe.test ARKWE\Administrator", labels)
            Assert.Equal(DialogResult.OK, result)
        End Using
    End Sub
    ''' <summary>A domain removed from the session's credentials loses them; the other domains keep theirs.</summary>
    <Fact>
    Public Sub RemovedDomain_LosesItsTemporaryCredentials_OthersStay()
        ADConnectionManager.TempProfileTable = New DataTable("ProfileTable")
        ADConnectionManager.SaveInTempTable("arkwe.test", "ARKWE\Administrator", "Arkwe.Admin1", False)
        ADConnectionManager.SaveInTempTable("other.test", "OTHER\Administrator", "Other.Admin1", False)
        ADConnectionManager.RemoveEntryFromTempTable("arkwe.test")
        Assert.Equal({"other.test"}, ADConnectionManager.TempProfileTable.Rows.Cast(Of DataRow)().Select(Function(r) r("Domain Name").ToString()).ToArray())
    End Sub
End Class
