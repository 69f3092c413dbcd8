Imports Pelvera.Windows.Management

<Collection("ARKWECommon")>
Public Class ProfileTests

    <Fact>
    Public Sub StoredProfiles_KeepTheirPasswords_AndOnlyProfilesAreListed()
        Using data As New DataFolder()
            StoredCredential.StoreFolder = data.Root
            Assert.True(ProfileManagment.AddProfile("ARKWE\Administrator", "Arkwe.Admin1"))
            Assert.True(ProfileManagment.AddProfile("ARKWE\jsmith", "old"))
            Assert.True(ProfileManagment.AddProfile("ARKWE\jsmith", "Arkwe.User1"))
            Using other As New StoredCredential("ARKWE\mjones", StoredCredentialType.Generic, "ARKWE\mjones", New Security.SecureString(), StoredCredentialPersistence.Enterprise, "Another program")
                other.Save()
            End Using

            Assert.True(ProfileManagment.IsProfileExists("arkwe\JSMITH"))
            Assert.False(ProfileManagment.IsProfileExists("ARKWE\mjones"))
            Assert.Equal("Arkwe.User1", ProfileManagment.GetPasswordForProfile("ARKWE\jsmith"))
            Assert.Equal(String.Empty, ProfileManagment.GetPasswordForProfile("ARKWE\nobody"))
            Assert.Equal({"ARKWE\Administrator", "ARKWE\jsmith"}, ProfileManagment.GetProfiles().ToArray())
            Assert.Equal({"ARKWE\Administrator", "ARKWE\jsmith"}, ADConnectionManager.GetStoredPasswordsForDomain("arkwe").ToArray())
            Assert.DoesNotContain("Arkwe.User1", File.ReadAllText(Path.Combine(data.Root, "StoredCredentials.xml")))
        End Using
    End Sub
End Class
