Imports System.DirectoryServices

Namespace Global.Pelvera.DirectoryServices
    ''' <summary>
    ''' Looks up directory objects for the mail delivery: the e-mail address of a user or group
    ''' given by account name, display name or common name, searched over LDAP in the domain the
    ''' connection manager binds to ("DOMAIN\name" names the domain), with its stored credentials.
    ''' </summary>
    Public Class ActiveDirectory
        Private ReadOnly _appName As String
        Private ReadOnly _errorLogPath As String

        Public Sub New(ByVal AppName As String, ByVal ProductCode As String, ByVal ErrorLogPath As String)
            _appName = AppName
            _errorLogPath = ErrorLogPath
        End Sub

        ''' <summary>The mail attribute of the object named strName, or "" when there is none.</summary>
        Public Sub GetEMailAddressForADObjects(ByVal strName As String, ByRef strEMailAddress As String)
            strEMailAddress = String.Empty
            Dim strDomain As String = String.Empty, strAccount As String = strName
            If strName.Contains("\") Then
                strDomain = strName.Substring(0, strName.IndexOf("\"c))
                strAccount = strName.Substring(strName.IndexOf("\"c) + 1)
            End If
            Try
                Dim strUser As String = String.Empty, strPassword As String = String.Empty, blnLocal As Boolean
                ARKWECommon.ADConnectionManager.GetBindingCredentials(strDomain, strUser, strPassword, blnLocal)
                Dim strPath As String = "LDAP://" & If(strDomain = String.Empty, "", strDomain)
                Using root As DirectoryEntry = If(strUser = String.Empty, New DirectoryEntry(strPath), New DirectoryEntry(strPath, strUser, strPassword))
                    Using searcher As New DirectorySearcher(root)
                        Dim strEscaped As String = EscapeFilterValue(strAccount)
                        searcher.Filter = "(&(|(objectClass=user)(objectClass=group))(|(sAMAccountName=" & strEscaped & ")(displayName=" & strEscaped & ")(cn=" & strEscaped & ")))"
                        searcher.PropertiesToLoad.Add("mail")
                        Dim result As SearchResult = searcher.FindOne()
                        If result IsNot Nothing AndAlso result.Properties("mail").Count > 0 Then strEMailAddress = CStr(result.Properties("mail")(0))
                    End Using
                End Using
            Catch ex As Exception
                ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _appName, "GetEMailAddressForADObjects")
            End Try
        End Sub

        ' RFC 4515 escaping of an LDAP filter value.
        Private Shared Function EscapeFilterValue(ByVal value As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In value
                Select Case c
                    Case "\"c : sb.Append("\5c")
                    Case "*"c : sb.Append("\2a")
                    Case "("c : sb.Append("\28")
                    Case ")"c : sb.Append("\29")
                    Case ChrW(0) : sb.Append("\00")
                    Case Else : sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
