Imports System.IO

''' <summary>
''' Saved domain scan profiles of the Hyper-V suite: a named list of hosts, kept in the Access
''' store SavedProfiles.dat of the data folder given to Initialize (tblSavedProfiles holds one row
''' a profile, tblSavedProfileDetails one row a host). Errors are written to the log file given to
''' Initialize and end in False.
''' </summary>
Public Class ScanProfile

    Public Enum ScanProfileTypeEnum
        None = 0
        HyperV = 1
    End Enum

    Public Enum ScanProfileCreationDispositionEnum
        ''' <summary>Fails when a profile of that name exists.</summary>
        CreateNew = 1
        ''' <summary>Replaces a profile of that name.</summary>
        CreateAlways = 2
        ''' <summary>The UI's names: a new profile, or the profile in use saved again.</summary>
        scdCreateCurrentProfile = CreateNew
        scdUpdateCurrentProfile = CreateAlways
    End Enum

    Private Const MODULE_NAME As String = "ARKWEHyperV-DomainScanner-ScanProfile"
    Private Const adVarWChar As Integer = 202
    Private Const adInteger As Integer = 3
    Private mStrDbPath As String
    Private mStrLogFile As String
    Private mStrVersion As String

    ''' <summary>
    ''' Opens the profile store in strDataPath, creating it with its tables the first time.
    ''' </summary>
    Public Function Initialize(ByVal strDataPath As String, ByVal strLogFile As String, ByVal strVersion As String) As Boolean
        Dim objCat As Object
        Dim objCn As Object = Nothing
        Try
            mStrLogFile = strLogFile
            mStrVersion = strVersion
            mStrDbPath = Path.Combine(strDataPath, ScanComputerProfile_DB)
            If Not File.Exists(mStrDbPath) Then
                objCat = CreateObject("ADOX.Catalog")
                objCat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mStrDbPath)
                objCat = Nothing
                If Not OpenConnection(objCn, mStrDbPath) Then Return False
                objCn.Execute("CREATE TABLE [tblSavedProfiles] ([Profile Name] TEXT(255), [Profile Type] LONG, [Version] TEXT(50), [Obsolete] BIT)")
                objCn.Execute("CREATE TABLE [tblSavedProfileDetails] ([Profile Name] TEXT(255), [Profile Type] LONG, [OS Type Mask] LONG, [DomainName] TEXT(255), [Host Name] TEXT(255), [IP Address] TEXT(50), [Data Source] TEXT(255))")
                CloseConnection(objCn)
            End If
            Return OpenStore(objCn)
        Catch ex As Exception
            Log(ex, "Initialize")
            Return False
        Finally
            CloseConnection(objCn)
        End Try
    End Function

    ''' <summary>
    ''' Saves arrComputers as the profile strProfileName. With CreateNew an existing profile of that
    ''' name is kept and False returned; with CreateAlways it is replaced.
    ''' </summary>
    Public Function CreateProfileFromComputerList(ByVal strProfileName As String, ByVal eProfileType As ScanProfileTypeEnum, ByVal eDisposition As ScanProfileCreationDispositionEnum, ByVal arrComputers As Object) As Boolean
        Dim objCn As Object = Nothing
        Try
            If String.IsNullOrEmpty(Trim(strProfileName)) OrElse Not OpenStore(objCn) Then Return False
            If Not Run(objCn, "SELECT [Profile Name] FROM [tblSavedProfiles] WHERE [Profile Name] = ?", strProfileName).EOF Then
                If eDisposition <> ScanProfileCreationDispositionEnum.CreateAlways Then Return False
                Run(objCn, "DELETE FROM [tblSavedProfileDetails] WHERE [Profile Name] = ?", strProfileName)
                Run(objCn, "DELETE FROM [tblSavedProfiles] WHERE [Profile Name] = ?", strProfileName)
            End If
            Run(objCn, "INSERT INTO [tblSavedProfiles] ([Profile Name], [Profile Type], [Version], [Obsolete]) VALUES (?, ?, ?, ?)", strProfileName, CInt(eProfileType), mStrVersion, False)
            For Each strHost As String In arrComputers
                Run(objCn, "INSERT INTO [tblSavedProfileDetails] ([Profile Name], [Profile Type], [OS Type Mask], [DomainName], [Host Name], [IP Address], [Data Source]) VALUES (?, ?, ?, ?, ?, ?, ?)",
                    strProfileName, CInt(eProfileType), 0, String.Empty, strHost, String.Empty, "Computer List")
            Next
            Return True
        Catch ex As Exception
            Log(ex, "CreateProfileFromComputerList")
            Return False
        Finally
            CloseConnection(objCn)
        End Try
    End Function

    ''' <summary>
    ''' The hosts of a profile (a List(Of String)) and their count; with strDomainName only the
    ''' hosts of that domain and those saved without a domain (a computer list). An unknown
    ''' profile gives an empty list.
    ''' </summary>
    Public Function GetProfileComputerList(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        Dim objCn As Object = Nothing
        Dim objRs As Object
        Dim lstHosts As New List(Of String)
        Try
            If Not OpenStore(objCn) Then Return False
            If String.IsNullOrEmpty(strDomainName) Then
                objRs = Run(objCn, "SELECT [Host Name] FROM [tblSavedProfileDetails] WHERE [Profile Name] = ?", strProfileName)
            Else
                objRs = Run(objCn, "SELECT [Host Name] FROM [tblSavedProfileDetails] WHERE [Profile Name] = ? AND ([DomainName] = ? OR [DomainName] = ?)", strProfileName, strDomainName, String.Empty)
            End If
            While Not objRs.EOF
                lstHosts.Add(CStr(objRs("Host Name").Value))
                objRs.MoveNext()
            End While
            varComputerList = lstHosts
            varEntriesRead = lstHosts.Count
            Return True
        Catch ex As Exception
            Log(ex, "GetProfileComputerList")
            Return False
        Finally
            CloseConnection(objCn)
        End Try
    End Function

    ''' <summary>
    ''' The domains the hosts of a profile were saved under (an array of String, each once) and
    ''' their count; hosts saved without a domain (a computer list) add none.
    ''' </summary>
    Public Function GetProfileDomainList(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object) As Boolean
        Dim objCn As Object = Nothing
        Dim objRs As Object
        Dim lstDomains As New List(Of String)
        Try
            If Not OpenStore(objCn) Then Return False
            objRs = Run(objCn, "SELECT DISTINCT [DomainName] FROM [tblSavedProfileDetails] WHERE [Profile Name] = ? AND [DomainName] <> ?", strProfileName, String.Empty)
            While Not objRs.EOF
                lstDomains.Add(CStr(objRs("DomainName").Value))
                objRs.MoveNext()
            End While
            varDomainList = lstDomains.ToArray()
            varEntriesRead = lstDomains.Count
            Return True
        Catch ex As Exception
            Log(ex, "GetProfileDomainList")
            Return False
        Finally
            CloseConnection(objCn)
        End Try
    End Function

    ''' <summary>The type a profile was saved with; False when there is no such profile.</summary>

    Public Function GetProfileType(ByVal strProfileName As String, ByRef eProfileType As ScanProfileTypeEnum) As Boolean
        Dim objCn As Object = Nothing
        Dim objRs As Object
        Try
            If Not OpenStore(objCn) Then Return False
            objRs = Run(objCn, "SELECT [Profile Type] FROM [tblSavedProfiles] WHERE [Profile Name] = ?", strProfileName)
            If objRs.EOF Then Return False
            eProfileType = CInt(objRs("Profile Type").Value)
            Return True
        Catch ex As Exception
            Log(ex, "GetProfileType")
            Return False
        Finally
            CloseConnection(objCn)
        End Try
    End Function

    ''' <summary>The names of the saved profiles that are not obsolete (a List(Of String)).</summary>
    Public Function GetSavedProfiles(ByRef varProfiles As Object) As Boolean
        Dim objCn As Object = Nothing
        Dim objRs As Object
        Dim lstProfiles As New List(Of String)
        Try
            If Not OpenStore(objCn) Then Return False
            objRs = Run(objCn, "SELECT [Profile Name] FROM [tblSavedProfiles] WHERE [Obsolete] = ? ORDER BY [Profile Name]", False)
            While Not objRs.EOF
                lstProfiles.Add(CStr(objRs("Profile Name").Value))
                objRs.MoveNext()
            End While
            varProfiles = lstProfiles
            Return True
        Catch ex As Exception
            Log(ex, "GetSavedProfiles")
            Return False
        Finally
            CloseConnection(objCn)
        End Try
    End Function

    Private Function OpenStore(ByRef objCn As Object) As Boolean
        If String.IsNullOrEmpty(mStrDbPath) OrElse Not File.Exists(mStrDbPath) Then Return False
        Return OpenConnection(objCn, mStrDbPath)
    End Function

    ' Runs strSql with its "?" values bound in order; returns the recordset.
    Private Function Run(ByVal objCn As Object, ByVal strSql As String, ByVal ParamArray arrValues() As Object) As Object
        Dim objCmd As Object = CreateObject("ADODB.Command")
        objCmd.ActiveConnection = objCn
        objCmd.CommandText = strSql
        For Each objValue As Object In arrValues
            objCmd.Parameters.Append(objCmd.CreateParameter("", IIf(TypeOf objValue Is String, adVarWChar, adInteger), 1, 255, objValue))
        Next
        Return objCmd.Execute()
    End Function

    Private Sub Log(ByVal ex As Exception, ByVal strFunction As String)
        WriteToLogFile(mStrLogFile, Err.Number, ex.Message, MODULE_NAME, strFunction)
    End Sub
End Class
