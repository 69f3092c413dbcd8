Imports System.DirectoryServices
Imports System.Management
Imports ARKWECommon

''' <summary>
''' What ARKStandardReports and UsersGroups share: the properties every caller sets before a call,
''' the report database (an Access file, DBFileName) they fill, the domain read over LDAP and the
''' computers read over WMI. A source that cannot be read is logged to ErrorLogFileName.
''' </summary>
Public MustInherit Class StandardCollector
    Public Property WndHandle As Integer
    Public Property ProductName As String
    Public Property ProductCopyright As String
    Public Property ErrorLogFileName As String
    Public Property DBFileName As String
    Public Property IsMDB As Boolean = True

    ''' <summary>The entries of a caller's list: blank ones (the trailing slot of ReDim Preserve) skipped, a leading "\\" dropped.</summary>
    Protected Shared Function Sources(ByVal list As Object) As List(Of String)
        Dim result As New List(Of String)
        If IsArray(list) Then
            For Each item As Object In list
                If Not IsNothing(item) AndAlso Trim(CStr(item)) <> "" Then result.Add(Trim(CStr(item)).TrimStart("\"c))
            Next
        End If
        Return result
    End Function

    ''' <summary>One row into a table of DBFileName; the values go in as parameters.</summary>
    Protected Sub Insert(ByVal table As String, ByVal columns As String, ByVal ParamArray values() As Object)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBFileName)
        Try
            Dim cmd As Object = CreateObject("ADODB.Command")
            cmd.ActiveConnection = cn
            cmd.CommandText = "Insert Into " & table & " (" & columns & ") Values (" & String.Join(",", Enumerable.Repeat("?", values.Length)) & ")"
            For Each value As Object In values
                cmd.Parameters.Append(cmd.CreateParameter("", IIf(TypeOf value Is Integer, 3, 202), 1, 255, value))
            Next
            cmd.Execute()
        Finally
            cn.Close()
        End Try
    End Sub

    Protected Sub Log(ByVal ex As Exception, ByVal source As String, ByVal member As String)
        Try
            IO.File.AppendAllText(ErrorLogFileName, Now & vbTab & ex.HResult & vbTab & ex.Message & vbTab & "ARKRpt70." & Me.GetType().Name & vbTab & member & vbTab & source & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The objects of a domain matching an LDAP filter, read from its naming context with the
    ''' credentials the connection manager holds for the domain (the logon context without).
    ''' </summary>
    Protected Shared Function Search(ByVal domain As String, ByVal filter As String, ByVal ParamArray properties() As String) As List(Of SearchResult)
        Dim user As String = "", password As String = ""
        Credentials(domain, user, password)
        Dim path As String = "LDAP://" & domain & "/" & NamingContext(domain)
        Using root As DirectoryEntry = If(user = "", New DirectoryEntry(path), New DirectoryEntry(path, user, password, AuthenticationTypes.Secure))
            Using searcher As New DirectorySearcher(root, filter, properties, SearchScope.Subtree)
                Return searcher.FindAll().Cast(Of SearchResult)().ToList()
            End Using
        End Using
    End Function

    Private Shared Sub Credentials(ByVal domain As String, ByRef user As String, ByRef password As String)
        If ADConnectionManager.ConnectionTable IsNot Nothing Then ADConnectionManager.GetUserNamePasswordForDomain(domain, user, password)
    End Sub

    ''' <summary>A DNS domain name as its naming context: "arkwe.test" -> "DC=arkwe,DC=test".</summary>
    Private Shared Function NamingContext(ByVal domain As String) As String
        Return "DC=" & Join(Split(domain, "."), ",DC=")
    End Function

    ''' <summary>
    ''' The relative ids (last sub-authority of objectSid, below 1000 for built-in accounts) of the
    ''' domain's users by sAMAccountName. Read with Novell.Directory.Ldap, the LDAP library under
    ''' Mono's System.DirectoryServices, because that hands binary attributes back as text.
    ''' </summary>
    Protected Shared Function Rids(ByVal domain As String) As Dictionary(Of String, Long)
        Dim user As String = "", password As String = ""
        Credentials(domain, user, password)
        Dim result As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        Dim connection As New Novell.Directory.Ldap.LdapConnection()
        connection.Connect(domain, 389)
        Try
            If user <> "" Then connection.Bind(user, password)
            Dim found As Novell.Directory.Ldap.LdapSearchResults = connection.Search(NamingContext(domain), 2, "(objectCategory=person)", {"sAMAccountName", "objectSid"}, False)
            Do While found.hasMore()
                Dim entry As Novell.Directory.Ldap.LdapEntry = found.next()
                Dim sid() As SByte = entry.getAttribute("objectSid").ByteValue
                Dim bytes(sid.Length - 1) As Byte
                Buffer.BlockCopy(sid, 0, bytes, 0, sid.Length)
                result(entry.getAttribute("sAMAccountName").StringValue) = BitConverter.ToUInt32(bytes, bytes.Length - 4)
            Loop
        Finally
            connection.Disconnect()
        End Try
        Return result
    End Function

    Protected Shared Function Value(ByVal result As SearchResult, ByVal name As String) As Object
        Dim values As ResultPropertyValueCollection = result.Properties(name)
        Return If(values Is Nothing OrElse values.Count = 0, Nothing, values(0))
    End Function

    ''' <summary>The domain's computers (name, userAccountControl, operatingSystem).</summary>
    Protected Shared Function Computers(ByVal domain As String) As List(Of SearchResult)
        Return Search(domain, "(objectCategory=computer)", "name", "userAccountControl", "operatingSystem")
    End Function

    ''' <summary>The domain controllers: computer accounts with SERVER_TRUST_ACCOUNT (0x2000).</summary>
    Protected Shared Function DomainControllers(ByVal domain As String) As List(Of SearchResult)
        Return Computers(domain).Where(Function(c) (CLng(If(Value(c, "userAccountControl"), 0)) And &H2000) <> 0).ToList()
    End Function

    ''' <summary>The relative id of a SID in text form ("S-1-5-21-...-500" -> 500).</summary>
    Protected Shared Function Rid(ByVal sid As Object) As Long
        Return CLng(Mid(CStr(sid), InStrRev(CStr(sid), "-") + 1))
    End Function

    ''' <summary>The instances a WQL query returns on a host (unreachable hosts throw).</summary>
    Protected Shared Function Wmi(ByVal host As String, ByVal wql As String, Optional ByVal wmiNamespace As String = "root\cimv2") As List(Of ManagementObject)
        Dim scope As New ManagementScope("\\" & host & "\" & wmiNamespace)
        Using searcher As New ManagementObjectSearcher(scope, New ObjectQuery(wql))
            Return searcher.Get().Cast(Of ManagementObject)().ToList()
        End Using
    End Function

    ''' <summary>An OS caption as the report criteria name it ("Microsoft Windows Server 2019 Standard" -> "Windows Server 2019").</summary>
    Protected Shared Function OSType(ByVal caption As Object) As String
        Dim text As String = Trim(Replace(CStr(If(caption, "")), "Microsoft ", ""))
        For Each name As String In {"Windows Server 2019", "Windows Server 2016", "Windows Server 2012 R2", "Windows Server 2012", "Windows Server 2008 R2", "Windows Server 2008", "Windows 8.1", "Windows 8", "Windows 10"}
            If text.StartsWith(name, StringComparison.OrdinalIgnoreCase) Then Return name
        Next
        Return text
    End Function

    Protected Shared Function YesNo(ByVal value As Boolean) As String
        Return If(value, "Yes", "No")
    End Function
End Class
