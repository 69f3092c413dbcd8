Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml.Linq

Namespace Global.Pelvera.Windows.Management

    Public Enum StoredCredentialType
        Generic = 1
        DomainPassword = 2
    End Enum

    Public Enum StoredCredentialPersistence
        Session = 1
        LocalMachine = 2
        Enterprise = 3
    End Enum

    ''' <summary>
    ''' A credential kept for the current user under a target name: user name, password,
    ''' description. The Windows credential vault is not reachable here, so the store is the file
    ''' StoredCredentials.xml in the user's application data folder (Pelvera), each password
    ''' protected for the current user with ProtectedData (DPAPI).
    ''' </summary>
    Public Class StoredCredential
        Implements IDisposable

        Private Const STORE_FILE As String = "StoredCredentials.xml"
        Private Shared ReadOnly StoreLock As New Object()

        Public Property TargetName As String
        Public Property Type As StoredCredentialType
        Public Property UserName As String
        Public Property Password As SecureString
        Public Property Persistence As StoredCredentialPersistence
        Public Property Description As String

        Public Sub New(ByVal targetName As String, ByVal type As StoredCredentialType)
            Me.TargetName = targetName
            Me.Type = type
        End Sub

        Public Sub New(ByVal targetName As String, ByVal type As StoredCredentialType, ByVal userName As String, ByVal password As SecureString, ByVal persistence As StoredCredentialPersistence, ByVal description As String)
            Me.New(targetName, type)
            Me.UserName = userName
            Me.Password = password
            Me.Persistence = persistence
            Me.Description = description
        End Sub

        ''' <summary>
        ''' Folder of the store; the user's application data folder unless set.
        ''' </summary>
        Public Shared Property StoreFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Pelvera")

        Public Shared Function Exists(ByVal targetName As String, ByVal type As StoredCredentialType) As Boolean
            SyncLock StoreLock
                Return FindEntry(LoadStore(), targetName, type) IsNot Nothing
            End SyncLock
        End Function

        Public Shared Sub Delete(ByVal targetName As String, ByVal type As StoredCredentialType)
            SyncLock StoreLock
                Dim store As XDocument = LoadStore()
                Dim entry As XElement = FindEntry(store, targetName, type)
                If entry Is Nothing Then Throw New InvalidOperationException("No stored credential " & targetName)
                entry.Remove()
                SaveStore(store)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads the stored user name, password and description; throws when there is none.
        ''' </summary>
        Public Sub Load()
            SyncLock StoreLock
                Dim entry As XElement = FindEntry(LoadStore(), TargetName, Type)
                If entry Is Nothing Then Throw New InvalidOperationException("No stored credential " & TargetName)
                ReadEntry(entry)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes this credential, replacing one of the same target name and type.
        ''' </summary>
        Public Sub Save()
            Dim plain As String = String.Empty
            If Password IsNot Nothing Then
                Dim bstr As IntPtr = Marshal.SecureStringToBSTR(Password)
                Try
                    plain = Marshal.PtrToStringBSTR(bstr)
                Finally
                    Marshal.ZeroFreeBSTR(bstr)
                End Try
            End If
            Dim secret As String = Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.UTF8.GetBytes(plain), Nothing, DataProtectionScope.CurrentUser))
            SyncLock StoreLock
                Dim store As XDocument = LoadStore()
                Dim old As XElement = FindEntry(store, TargetName, Type)
                If old IsNot Nothing Then old.Remove()
                store.Root.Add(New XElement("Credential", _
                    New XAttribute("TargetName", TargetName), _
                    New XAttribute("Type", CInt(Type)), _
                    New XAttribute("Persistence", CInt(Persistence)), _
                    New XElement("UserName", If(UserName, String.Empty)), _
                    New XElement("Description", If(Description, String.Empty)), _
                    New XElement("Password", secret)))
                SaveStore(store)
            End SyncLock
        End Sub

        Friend Sub ReadEntry(ByVal entry As XElement)
            Type = CType(CInt(entry.Attribute("Type").Value), StoredCredentialType)
            Persistence = CType(CInt(entry.Attribute("Persistence").Value), StoredCredentialPersistence)
            UserName = entry.Element("UserName").Value
            Description = entry.Element("Description").Value
            Dim plain As String = Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(entry.Element("Password").Value), Nothing, DataProtectionScope.CurrentUser))
            Password = New SecureString()
            For Each c As Char In plain
                Password.AppendChar(c)
            Next
        End Sub

        Friend Shared Function LoadStore() As XDocument
            Dim file As String = Path.Combine(StoreFolder, STORE_FILE)
            If IO.File.Exists(file) Then Return XDocument.Load(file)
            Return New XDocument(New XElement("StoredCredentials"))
        End Function

        Private Shared Sub SaveStore(ByVal store As XDocument)
            Directory.CreateDirectory(StoreFolder)
            store.Save(Path.Combine(StoreFolder, STORE_FILE))
        End Sub

        Private Shared Function FindEntry(ByVal store As XDocument, ByVal targetName As String, ByVal type As StoredCredentialType) As XElement
            For Each entry As XElement In store.Root.Elements("Credential")
                If String.Equals(entry.Attribute("TargetName").Value, targetName, StringComparison.OrdinalIgnoreCase) AndAlso CInt(entry.Attribute("Type").Value) = CInt(type) Then
                    Return entry
                End If
            Next
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Password IsNot Nothing Then Password.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The stored credentials whose target name matches filter ("*" for all, or a prefix followed
    ''' by "*").
    ''' </summary>
    Public Class StoredCredentialCache
        Implements IEnumerable(Of StoredCredential)

        Private ReadOnly mFilter As String

        Public Sub New(ByVal filter As String)
            mFilter = filter
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of StoredCredential) Implements IEnumerable(Of StoredCredential).GetEnumerator
            Dim found As New List(Of StoredCredential)
            Dim prefix As String = If(mFilter, "*").TrimEnd("*"c)
            For Each entry As XElement In StoredCredential.LoadStore().Root.Elements("Credential")
                Dim name As String = entry.Attribute("TargetName").Value
                If name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso (mFilter.EndsWith("*") OrElse name.Length = prefix.Length) Then
                    Dim cred As New StoredCredential(name, StoredCredentialType.Generic)
                    cred.ReadEntry(entry)
                    found.Add(cred)
                End If
            Next
            Return found.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
