''' <summary>
''' The account loader (frmAccLoadDlg.Collect, as it runs for a domain controller's node) over the
''' domain arkwe.test (stubs/directory, DC01 on 127.0.0.1), its account stored in the connection
''' manager: 019's Enumerator collects through the System.DirectoryServices.AccountManagement
''' stand-in into the enumeration store.
''' </summary>
<Collection("NorbeVo")>
Public Class AccountLoaderTests
    Private Const Admin As String = "CN=Administrator,CN=Users,DC=arkwe,DC=test"

    Private Shared Function Load(ByVal data As DataFolder, ByVal server As String, ByVal password As String) As String
        Dim handler As New WelraTor.DataHandler With {.GStr_Path = data.UserData & "\"}
        handler.CheckDb("Enumerator")
        ARKWECommon.ADConnectionManager.ConnectionTable = New DataTable()
        Assert.True(ARKWECommon.ADConnectionManager.SaveInConnectionTable(Nothing, "arkwe.test", "arkwe.test", 0, False, Admin, False, "Connected", password))
        Using loader As New NorbeVo.frmAccLoadDlg()
            loader.Collect(server, "arkwe.test", ARKWECommon.mGlob.RetrieveDataFromConfiguration(), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), True)
        End Using
        Return ARKWECommon.mGlob.CurrentPath(NorbeVo.frmAccLoadDlg.ENUMERATION, True)
    End Function

    Private Shared Function Rows(ByVal db As String, ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        Dim rs As Object = cn.Execute(sql)
        Do While Not rs.EOF
            result.Add(rs(0).Value & "|" & rs(1).Value & "|" & rs(2).Value)
            rs.MoveNext()
        Loop
        cn.Close()
        Return result
    End Function

    ''' <summary>Every user and security group of the domain is stored as DC01's account.</summary>
    <Fact>
    Public Sub ListsTheDomainsUsersAndGroups()
        Using data As New DataFolder()
            Dim db As String = Load(data, "DC01", "Arkwe.Admin1")
            Dim users As List(Of String) = Rows(db, "Select [Server Name], [Account Name], [Account Type] from [tblAllAccounts] where [Account Type] = 'User'")
            Assert.Equal({"Administrator", "Guest", "krbtgt", "svc.backup", "jsmith", "mjones", "bwhite"}.Select(Function(n) "\\DC01|" & n & "|User"), users)
            Dim groups As List(Of String) = Rows(db, "Select [Server Name], [Account Name], [Account Type] from [tblAllAccounts] where [Account Type] <> 'User'")
            Assert.Equal(12, groups.Count)
            Assert.Contains("\\DC01|Domain Admins|Global Group", groups)
            Assert.Contains("\\DC01|Administrators|Local Group", groups)
            Assert.Contains("\\DC01|Enterprise Admins|Universal Group", groups)
        End Using
    End Sub

    ''' <summary>
    ''' A refused bind and a host that does not answer end in the enumeration's own handlers: each
    ''' logged with the host, no account stored.
    ''' </summary>
    <Theory>
    <InlineData("DC01", "Wrong.Password", "The user name or password is incorrect.")>
    <InlineData("NOHOST01", "Arkwe.Admin1", "The server could not be contacted.")>
    Public Sub AFailedBindIsLoggedAndStoresNothing(ByVal server As String, ByVal password As String, ByVal message As String)
        Using data As New DataFolder()
            Dim db As String = Load(data, server, password)
            Assert.Empty(Rows(db, "Select [Server Name], [Account Name], [Account Type] from [tblAllAccounts]"))
            Dim log As String = data.Log
            Assert.Contains(server & "   " & message, log)
            Assert.Contains("EnumerateADUserAccounts", log)
            Assert.Contains("EnumerateADGroupAccounts", log)
        End Using
    End Sub
End Class
