Imports System.DirectoryServices
Imports System.Management

''' <summary>
''' The users and groups reports (ProgId ARKRpt70.UsersGroups): users, groups, password settings,
''' logon rights and group members into tblUser under ReportID, logged-on users into
''' tblLoggedOnUsers, privileges into tblPrivileges. Domains are read over LDAP (the rows carry the
''' domain and its domain controller), servers over WMI (the rows carry DomainName " " and the host).
''' </summary>
<System.Runtime.InteropServices.ProgId("ARKRpt70.UsersGroups")>
Public Class UsersGroups
    Inherits StandardCollector

    Public Property ReportID As String

    Private Const UserColumns As String = "DomainName, [ServerName], UserName, Type, Status, AccountStatus, ReportID"

    ''' <summary>Reports 8, 9, 11, 12: one row per user, with its type, Status and AccountStatus.</summary>
    Public Sub GetServerUsers(ByVal list As Object, ByVal isDomain As Boolean)
        ForEachSource(list, isDomain, "GetServerUsers", "UserName", Nothing,
            Sub(domain, dc)
                Dim ids As Dictionary(Of String, Long) = Rids(domain)
                For Each user In DomainUsers(domain)
                    Dim flags As Long = CLng(Value(user, "userAccountControl"))
                    Insert("tblUser", UserColumns, domain, dc, Value(user, "sAMAccountName"), UserType(ids(CStr(Value(user, "sAMAccountName")))), If((flags And 2) <> 0, "Disabled", "Active"), If((flags And &H10) <> 0, "Locked Out", "Not Locked Out"), ReportID)
                Next
            End Sub,
            Sub(host)
                For Each user In Wmi(host, "Select Name, SID, Disabled, Lockout From Win32_UserAccount Where LocalAccount = True")
                    Insert("tblUser", UserColumns, " ", host, user("Name"), UserType(Rid(user("SID"))), If(CBool(user("Disabled")), "Disabled", "Active"), If(CBool(user("Lockout")), "Locked Out", "Not Locked Out"), ReportID)
                Next
            End Sub)
    End Sub

    ''' <summary>Reports 8, 10: one row per group, Local Group (builtin / domain local) or Global Group.</summary>
    Public Sub GetServerGroups(ByVal list As Object, ByVal isDomain As Boolean)
        ForEachSource(list, isDomain, "GetServerGroups", "GroupName", If(isDomain, "Global Group Info.", "Local Group Info."),
            Sub(domain, dc)
                For Each group In Search(domain, "(objectCategory=group)", "sAMAccountName", "groupType")
                    Insert("tblUser", "DomainName, [ServerName], GroupName, Type, ReportID", domain, dc, Value(group, "sAMAccountName"), If((CLng(Value(group, "groupType")) And 5) <> 0, "Local Group", "Global Group"), ReportID)
                Next
            End Sub,
            Sub(host)
                For Each group In Wmi(host, "Select Name From Win32_Group Where LocalAccount = True")
                    Insert("tblUser", "DomainName, [ServerName], GroupName, Type, ReportID", " ", host, group("Name"), "Local Group", ReportID)
                Next
            End Sub)
    End Sub

    ''' <summary>Report13: one row per password setting a user has.</summary>
    Public Sub GetPasswordSettings(ByVal list As Object, ByVal isDomain As Boolean)
        Const Columns As String = "DomainName, [ServerName], UserName, Type, PwdStatus, ReportID"
        ForEachSource(list, isDomain, "GetPasswordSettings", "UserName", Nothing,
            Sub(domain, dc)
                Dim ids As Dictionary(Of String, Long) = Rids(domain)
                For Each user In DomainUsers(domain)
                    Dim flags As Long = CLng(Value(user, "userAccountControl"))
                    Dim settings As New Dictionary(Of String, Boolean) From {{"Password never expires", (flags And &H10000) <> 0}, {"User must change password at next logon", CStr(Value(user, "pwdLastSet")) = "0"}, {"User cannot change password", (flags And &H40) <> 0}}
                    For Each setting In settings.Where(Function(s) s.Value)
                        Insert("tblUser", Columns, domain, dc, Value(user, "sAMAccountName"), UserType(ids(CStr(Value(user, "sAMAccountName")))), setting.Key, ReportID)
                    Next
                Next
            End Sub,
            Sub(host)
                For Each user In Wmi(host, "Select Name, SID, PasswordExpires, PasswordChangeable From Win32_UserAccount Where LocalAccount = True")
                    Dim settings As New Dictionary(Of String, Boolean) From {{"Password never expires", Not CBool(user("PasswordExpires"))}, {"User cannot change password", Not CBool(user("PasswordChangeable"))}}
                    For Each setting In settings.Where(Function(s) s.Value)
                        Insert("tblUser", Columns, " ", host, user("Name"), UserType(Rid(user("SID"))), setting.Key, ReportID)
                    Next
                Next
            End Sub)
    End Sub

    ''' <summary>Report15: the accounts holding the logon rights (a domain's from its domain controllers' policy).</summary>
    Public Sub GetSplLogonUsers(ByVal list As Object, ByVal isDomain As Boolean)
        Dim rights As New Dictionary(Of String, String) From {{"SeInteractiveLogonRight", "Log on locally"}, {"SeServiceLogonRight", "Log on as a service"}, {"SeBatchLogonRight", "Log on as a batch job"}}
        Dim write = Sub(domain As String, host As String)
                        Dim groups As New HashSet(Of String)(Wmi(host, "Select Domain, Name From Win32_Group").SelectMany(Function(g) {CStr(g("Name")), CStr(g("Domain") & "\" & g("Name"))}), StringComparer.OrdinalIgnoreCase)
                        For Each userRight In Wmi(host, "Select UserRight, AccountList From RSOP_UserPrivilegeRight", "root\RSOP\Computer").Where(Function(r) rights.ContainsKey(CStr(r("UserRight"))))
                            For Each account As String In CType(userRight("AccountList"), String())
                                Insert("tblUser", "DomainName, [ServerName], UserName, Type, Privilege, ReportID", domain, host, account, If(groups.Contains(account), "Group", "User"), rights(CStr(userRight("UserRight"))), ReportID)
                            Next
                        Next
                    End Sub
        ForEachSource(list, isDomain, "GetSplLogonUsers", "UserName", Nothing, Sub(domain, dc) write(domain, dc), Sub(host) write(" ", host))
    End Sub

    ''' <summary>Report301: the accounts of the interactive and remote interactive logon sessions.</summary>
    Public Sub GetLoggedOnUsers(ByVal list As Object, ByVal isDomain As Boolean)
        Dim write = Sub(domain As String, host As String)
                        Dim users As New List(Of String)
                        For Each session In Wmi(host, "Select LogonId From Win32_LogonSession Where LogonType = 2 Or LogonType = 10")
                            For Each account As ManagementBaseObject In session.GetRelated(Nothing, "Win32_LoggedOnUser", Nothing, Nothing, Nothing, "Dependent", False, Nothing)
                                Dim name As String = account("Domain") & "\" & account("Name")
                                If Not users.Contains(name) Then users.Add(name) : Insert("tblLoggedOnUsers", "DomainName, [Server Name], UserName", domain, host, name)
                            Next
                        Next
                    End Sub
        ForEachSource(list, isDomain, "GetLoggedOnUsers", Nothing, Nothing, Sub(domain, dc) write(domain, dc), Sub(host) write(" ", host))
    End Sub

    ''' <summary>Report318: every user right of the computer's policy and the accounts holding it.</summary>
    Public Sub GetPrivileges(ByVal list As Object, ByVal isDomain As Boolean)
        Dim write = Sub(domain As String, host As String)
                        For Each userRight In Wmi(host, "Select UserRight, AccountList From RSOP_UserPrivilegeRight", "root\RSOP\Computer")
                            For Each account As String In CType(userRight("AccountList"), String())
                                Insert("tblPrivileges", "DomainName, [ServerName], Privilege, AccountName", domain, host, userRight("UserRight"), account)
                            Next
                        Next
                    End Sub
        ForEachSource(list, isDomain, "GetPrivileges", Nothing, Nothing, Sub(domain, dc) write(domain, dc), Sub(host) write(" ", host))
    End Sub

    ''' <summary>Report114: the members (users and groups) of a group in each source; "No members found" for an empty group.</summary>
    Public Sub GetGroupMembers(ByVal sources As Object, ByVal groups As Object, ByVal scopes As Object, ByVal isDomain As Boolean)
        For Each group As String In StandardCollector.Sources(groups)
            ForEachSource(sources, isDomain, "GetGroupMembers", "UserName", Nothing,
                Sub(domain, dc) WriteMembers(domain, dc, group, DirectoryMembers(domain, group)),
                Sub(host)
                    ' A domain controller (DomainRole 4, 5) has no local accounts database: its groups are its domain's.
                    Dim computer As ManagementObject = Wmi(host, "Select Domain, DomainRole From Win32_ComputerSystem").First()
                    If CInt(If(computer("DomainRole"), 0)) >= 4 Then WriteMembers(" ", host, group, DirectoryMembers(CStr(computer("Domain")), group)) : Exit Sub
                    Dim members As New List(Of KeyValuePair(Of String, String))
                    For Each member As ManagementBaseObject In Wmi(host, "Select Name From Win32_Group Where LocalAccount = True And Name = '" & Replace(group, "'", "\'") & "'").First().GetRelated(Nothing, "Win32_GroupUser", Nothing, Nothing, Nothing, "GroupComponent", False, Nothing)
                        members.Add(New KeyValuePair(Of String, String)(member("Domain") & "\" & member("Name"), If(CStr(member("__CLASS")) = "Win32_Group", "Group", "User")))
                    Next
                    WriteMembers(" ", host, group, members)
                End Sub, group)
        Next
    End Sub

    ''' <summary>The members of a group of the domain: those whose memberOf names it, and those whose primary group it is.</summary>
    Private Shared Function DirectoryMembers(ByVal domain As String, ByVal group As String) As List(Of KeyValuePair(Of String, String))
        Dim members As New List(Of KeyValuePair(Of String, String))
        Dim found As SearchResult = Search(domain, "(&(objectCategory=group)(sAMAccountName=" & group & "))", "primaryGroupToken").First()
        For Each entry In Search(domain, "(memberOf=" & found.Path.Substring(found.Path.IndexOf("/"c, 7) + 1) & ")", "sAMAccountName", "objectCategory")
            members.Add(New KeyValuePair(Of String, String)(CStr(Value(entry, "sAMAccountName")), If(CStr(Value(entry, "objectCategory")) = "group", "Group", "User")))
        Next
        For Each user In Search(domain, "(primaryGroupID=" & CStr(Value(found, "primaryGroupToken")) & ")", "sAMAccountName", "objectCategory")
            members.Add(New KeyValuePair(Of String, String)(CStr(Value(user, "sAMAccountName")), If(CStr(Value(user, "objectCategory")) = "computer", "Computer", "User")))
        Next
        Return members
    End Function

    Private Sub WriteMembers(ByVal domain As String, ByVal server As String, ByVal group As String, ByVal members As List(Of KeyValuePair(Of String, String)))
        If members.Count = 0 Then members.Add(New KeyValuePair(Of String, String)("No members found", Nothing))
        For Each member In members
            Insert("tblUser", "DomainName, [ServerName], GroupName, UserName, Type, ReportID", domain, server, group, member.Key, member.Value, ReportID)
        Next
    End Sub

    ''' <summary>
    ''' Runs the domain work (given the domain and its first domain controller) or the server work on
    ''' each source. A source that cannot be read gives one row whose errorColumn (UserName or
    ''' GroupName, with errorType as its Type) starts with "Error", or only a log entry.
    ''' </summary>
    Private Sub ForEachSource(ByVal list As Object, ByVal isDomain As Boolean, ByVal member As String, ByVal errorColumn As String, ByVal errorType As String,
                              ByVal domainWork As Action(Of String, String), ByVal serverWork As Action(Of String), Optional ByVal group As String = Nothing)
        For Each source As String In Sources(list)
            Try
                If isDomain Then
                    domainWork(source, CStr(Value(DomainControllers(source).First(), "name")))
                Else
                    serverWork(source)
                End If
            Catch ex As Exception
                Log(ex, source, member)
                If errorColumn = "GroupName" Then
                    Insert("tblUser", "DomainName, [ServerName], GroupName, Type, ReportID", If(isDomain, source, " "), If(isDomain, "", source), "Error: " & ex.Message, errorType, ReportID)
                ElseIf errorColumn IsNot Nothing Then
                    Insert("tblUser", "DomainName, [ServerName], GroupName, UserName, ReportID", If(isDomain, source, " "), If(isDomain, "", source), group, "Error: " & ex.Message, ReportID)
                End If
            End Try
        Next
    End Sub

    Private Shared Function DomainUsers(ByVal domain As String) As List(Of SearchResult)
        Return Search(domain, "(objectCategory=person)", "sAMAccountName", "userAccountControl", "pwdLastSet")
    End Function

    Private Shared Function UserType(ByVal relativeId As Long) As String
        Return If(relativeId < 1000, "Built-in User", "Custom User")
    End Function
End Class
