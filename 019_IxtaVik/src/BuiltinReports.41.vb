Imports ARKWECommon.mGlob

Partial Public Class BuiltinReports

    ''' <summary>
    ''' Values of InheritanceMode: 0 reports inherited and explicit entries, 1 only inherited ones
    ''' and 2 only explicit ones.
    ''' </summary>
    Private Enum BuiltReportInheritanceMode As Integer
        All = 0
        Inherit = 1
        NotInherit = 2
    End Enum

    ''' <summary>
    ''' True when the account with SID strUserSid is a member, directly or through nested groups, of
    ''' the group with SID strGroupSid. Both SIDs are resolved on AssignedServerName, and the group's
    ''' name is handed back in strInheritedFrom for the "Inherited from:" text.
    ''' </summary>
    Private Function IsUserBelongsToGroupUsingDictionary(ByVal strUserSid As String, ByVal strGroupSid As String, ByRef strInheritedFrom As String) As Boolean
        Dim strUserName As String = String.Empty
        Dim strGroupName As String = String.Empty
        Dim strTraversed As String = String.Empty
        Try
            TranslateAccountSidWithoutType(strUserSid, AssignedServerName, strUserName)
            TranslateAccountSidWithoutType(strGroupSid, AssignedServerName, strGroupName)
            If String.IsNullOrEmpty(strUserName) OrElse String.IsNullOrEmpty(strGroupName) Then
                Return False
            End If
            If CheckNestedGroupMemberShip(strGroupName, strUserName, strTraversed) Then
                strInheritedFrom = strGroupName
                Return True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsUserBelongsToGroupUsingDictionary")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Puts one account's rights in alphabetical order, so its rows are always written in the same
    ''' order.
    ''' </summary>
    Private Sub ArrangePermissions(ByRef strPermissions() As String)
        Try
            Array.Sort(strPermissions, StringComparer.Ordinal)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ArrangePermissions")
        End Try
    End Sub

    ''' <summary>
    ''' Gives the account in the "HOLDER\name" form the membership checks take: a name that already
    ''' names its domain or machine ("DOM\x" or "DOM/x") is kept, a bare name is put under strServer.
    ''' </summary>
    Private Sub FormatGroupandUserForNestedMembership(ByVal strAccount As String, ByVal strServer As String, ByRef strFormatted As String)
        Try
            If strAccount.Contains("\") OrElse strAccount.Contains("/") Then
                strFormatted = strAccount
            Else
                strFormatted = strServer & "\" & strAccount
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FormatGroupandUserForNestedMembership")
        End Try
    End Sub

End Class
