Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security
Imports Pelvera.Windows.Management

''' <summary>
''' Stored logon profiles: a user name and its password kept in the credential store
''' (Pelvera.Windows.Management.StoredCredential) under the user name, marked as a Pelvera profile
''' so that other stored credentials are not listed. Failures are logged and answered with False,
''' Nothing or an empty value.
''' </summary>
Public Class ProfileManagment
    Private Const MODULE_NAME As String = "ARKWE-Common-ProfileManagment"
    Private Const StoredProfileDescription As String = "Pelvera Stored Profile"

    Public Shared Function IsProfileExists(ByVal ProfileName As String) As Boolean
        Try
            If StoredCredential.Exists(ProfileName, StoredCredentialType.Generic) Then
                Using cred As New StoredCredential(ProfileName, StoredCredentialType.Generic)
                    cred.Load()
                    Return String.Equals(cred.Description, StoredProfileDescription, StringComparison.InvariantCultureIgnoreCase)
                End Using
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "IsProfileExists")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Adds the profile, replacing a stored one of the same user name.
    ''' </summary>
    Public Shared Function AddProfile(ByVal UserName As String, ByVal Password As String) As Boolean
        Try
            Dim pass As New SecureString()
            For Each c As Char In If(Password, String.Empty)
                pass.AppendChar(c)
            Next
            Using cred As New StoredCredential(UserName, StoredCredentialType.Generic, UserName, pass, StoredCredentialPersistence.Enterprise, StoredProfileDescription)
                cred.Save()
            End Using
            Return True
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddProfile")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The stored credential of the profile, or Nothing when there is no such profile.
    ''' </summary>
    Public Shared Function GetNetworkCredential(ByRef ProfileName As String) As ICredentials
        Try
            If IsProfileExists(ProfileName) Then
                Using cred As New StoredCredential(ProfileName, StoredCredentialType.Generic)
                    cred.Load()
                    Dim bstr As IntPtr = Marshal.SecureStringToBSTR(cred.Password)
                    Try
                        Return New NetworkCredential(cred.UserName, Marshal.PtrToStringBSTR(bstr))
                    Finally
                        Marshal.ZeroFreeBSTR(bstr)
                    End Try
                End Using
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetNetworkCredential")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The stored password of the profile; empty when there is none.
    ''' </summary>
    Public Shared Function GetPasswordForProfile(ByVal UserName As String) As String
        Dim credential As NetworkCredential = TryCast(GetNetworkCredential(UserName), NetworkCredential)
        If credential Is Nothing Then Return String.Empty
        Return credential.Password
    End Function

    ''' <summary>
    ''' User names of all stored profiles.
    ''' </summary>
    Public Shared Function GetProfiles() As List(Of String)
        Dim profiles As New List(Of String)
        Try
            For Each cred As StoredCredential In New StoredCredentialCache("*")
                If cred.Type = StoredCredentialType.Generic AndAlso String.Equals(cred.Description, StoredProfileDescription, StringComparison.InvariantCultureIgnoreCase) Then
                    profiles.Add(cred.TargetName)
                End If
                cred.Dispose()
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetProfiles")
        End Try
        Return profiles
    End Function
End Class
