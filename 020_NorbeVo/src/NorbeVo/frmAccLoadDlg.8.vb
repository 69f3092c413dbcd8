' Builds tree view root nodes captioned "Enterprise - " plus an uppercase label, and runs a user
' and group enumeration for one server of a domain. AddRootTreeNode maps a few internal resource
' names to bundle strings and otherwise uses the name itself. Collect first checks a status table
' in the configured backend for an existing "Enumeration-UserGroups" report for the server. Only
' when none is found does it fetch domain credentials and pass the server to the enumerator. Both
' methods write failures to the log under the module name.
#Region "   All imports used in this file  "
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SELLETOCommon
#End Region


Namespace NorbeVo
Partial Public Class frmAccLoadDlg 
    Inherits System.Windows.Forms.Form

#Region " Variable Declarations / Code Section Begins Here "

    ' Help variable    

#End Region

    ''' <summary>
    ''' Callback shape for adding a child under a reference node, given a value, a type and a
    ''' profile flag.
    ''' </summary>
    Public Delegate Sub AddNodeToTree(ByVal RefeNode As System.Windows.Forms.TreeNode, ByVal values As String, ByVal Type As String, ByVal isProfile As Boolean)

#Region "Add the root node using resource name"

    ''' <summary>
    ''' Returns True only when a tree view is given and the trimmed resource name is not blank.
    ''' RootNodeReference is reset to Nothing first, so callers see Nothing when nothing was added.
    ''' </summary>
    Public Function AddRootTreeNode(ByRef objTreeview As System.Windows.Forms.TreeView, ByVal strInternalResourceName As String, ByRef RootNodeReference As System.Windows.Forms.TreeNode, Optional ByVal strNodeImage As String = "net") As Boolean
        On Error GoTo Err_Handler
        RootNodeReference = Nothing
        Dim blnReturn As Boolean = False
        If objTreeview Is Nothing = False And ISEmpty(Trim(strInternalResourceName)) = False Then
            ' Matching ignores case because both sides are uppercased. For example, "users"
            ' matches "Users", and its node text becomes "Enterprise - " followed by the
            ' uppercased "Users And Groups" bundle string.
            If UCase(strInternalResourceName) = UCase("SystemInfos") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(DomainManager.MainBundle.GetString("SystemInfo")), strNodeImage, strNodeImage)

            ElseIf UCase(strInternalResourceName) = UCase("Registrys") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(DomainManager.MainBundle.GetString("Registry")), strNodeImage, strNodeImage)

            ElseIf UCase(strInternalResourceName) = UCase("Users") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(DomainManager.MainBundle.GetString("Users And Groups")), strNodeImage, strNodeImage)

            ElseIf UCase(strInternalResourceName) = UCase("Resources") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(DomainManager.MainBundle.GetString("Shares and Resources")), strNodeImage, strNodeImage)
            Else
                ' Unrecognised names are shown as given, so "disks" becomes "Enterprise - DISKS".
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(strInternalResourceName), strNodeImage, strNodeImage)
            End If
            blnReturn = True
        End If
Res_Handler:
        Return blnReturn
Err_Handler:
        WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "AddRootTreeNode")
        blnReturn = False
        Resume Res_Handler
    End Function

#End Region

#Region " Enumerate objects in a domain "

    ''' <summary>
    ''' The result is set to True at the start and is not changed anywhere afterwards.
    ''' </summary>
    Public Function Collect(ByRef varServers As String, ByRef strDomainName As String, _
                            ByVal AppDatapath As String, _
                            ByVal ErrorLogFilePath As String, _
                            Optional ByVal blnIsDC As Boolean = False) As Boolean

        Dim TotalSrvCount As Short
        Dim mEnumD As WelraTor.Enumerator
        Dim theFinalArr() As String = Nothing
        Dim theArrlgn() As String = Nothing
        Dim theArrpwd() As String = Nothing
        Dim theArrflg() As Boolean = Nothing
        Dim FSO As Object = Nothing
        Dim strValue As Object = Nothing
        Dim ts As Object = Nothing
        Dim srcExcel As Object = Nothing
        Dim SrcWord As Object = Nothing
        Dim strValue1 As Object = Nothing
        Dim tblStatus As String = String.Empty
        Try
            Collect = True
            ' -1 means no server is queued. At most one increment follows, so each array holds a
            ' single slot at index 0.
            TotalSrvCount = -1
            ' On the SQL backend the bracketed table name is prefixed with the configured table
            ' prefix; other backends use "[tblstatus]".
            If ADConnectionManager.BackEndDatabase = BackEnd.SQLBE Then
                tblStatus = "[" & ADConnectionManager.GetSQLTablesName & "Enumerationtblstatus]"
            Else
                tblStatus = "[tblstatus]"
            End If
            ' The lookup matches Src against "\\" plus the server name. The database argument is a
            ' path from CurrentPath under DAO_JET and the SQL database name otherwise.
            If HasData("Select [ReportStatus] from " & tblStatus & " where [Src] = " & Quotes("\\" & varServers) & " And [ReportName] = " & Quotes("Enumeration-UserGroups"), IIf(ADConnectionManager.BackEndDatabase = BackEnd.DAO_JET, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName())) = False Then
                TotalSrvCount = TotalSrvCount + 1
                ReDim theFinalArr(TotalSrvCount)
                ReDim theArrlgn(TotalSrvCount)
                ReDim theArrpwd(TotalSrvCount)
                ReDim theArrflg(TotalSrvCount)
                theFinalArr(TotalSrvCount) = varServers
                Dim theLogname As String = String.Empty
                Dim thePwd As String = String.Empty
                ' Without binding options for the domain, the method exits before any enumeration
                ' runs.
                If ADConnectionManager.GetBindingOptions(strDomainName) Then
                    ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, theLogname, thePwd)
                    theArrlgn(TotalSrvCount) = theLogname
                    theArrpwd(TotalSrvCount) = thePwd
                Else
                    GoTo Res_Handler
                End If
            End If
            ' When a status row already exists the count is still -1, so the server is not
            ' enumerated again.
            If TotalSrvCount = -1 Then GoTo Res_Handler
            mEnumD = New WelraTor.Enumerator
            Dim c As Short
            ' UBound is 0 here, so exactly one enumeration call runs, using the credentials stored
            ' at the same index.
            For c = 0 To UBound(theFinalArr)
                Call mEnumD.EnumerateObjects(theFinalArr(c), "Enumeration-UserGroups", IIf(ADConnectionManager.BackEndDatabase = BackEnd.DAO_JET, CurrentPath(ENUMERATION, True), ADConnectionManager.GetSQLDBName()), theArrlgn(c), theArrpwd(c), blnIsDC)
            Next
        Catch ex As Exception
            ' The exception is logged and swallowed, so the caller still receives True.
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "Collect")
        Finally
            ' The Finally block also runs on the GoTo exits above, which releases the enumerator
            ' and server array on every path.
            mEnumD = Nothing
            Erase theFinalArr
        End Try
Res_Handler:
    End Function

#End Region

End Class
End Namespace
