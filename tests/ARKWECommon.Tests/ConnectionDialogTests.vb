<Collection("ARKWECommon")>
Public Class ConnectionDialogTests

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
End Class
