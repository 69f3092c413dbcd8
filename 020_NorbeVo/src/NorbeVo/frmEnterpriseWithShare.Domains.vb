Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finds the domain node named strDomainName in tvwEnterprise and loads its computers when they
    ''' are not loaded yet (a "torch" placeholder), so that saved hosts can be found by their
    ''' "D" &amp; domain &amp; "\" &amp; host keys. With blnSelect the domain itself is checked, as
    ''' a click on it would. A domain that is not in the tree is left alone.
    ''' </summary>
    Private Sub FindOrAddDomainAndSelectNodeinTree(ByVal strDomainName As String, ByVal blnSelect As Boolean)
        Dim objDomain As TreeNode = FindDomainNode(tvwEnterprise.Nodes, strDomainName)
        Dim blnIsWorkGroup As Boolean = False
        If objDomain Is Nothing Then Exit Sub
        If objDomain.Nodes.Count > 0 AndAlso objDomain.FirstNode.ImageKey = "torch" Then
            FillTreeWithComputersEXForShares(tvwEnterprise, objDomain, blnIsWorkGroup, False, "unchecked", String.Empty, True)
        End If
        If blnSelect Then
            objDomain.Checked = True
            tvwEnterprise_NodeMouseClick(tvwEnterprise, New TreeNodeMouseClickEventArgs(objDomain, MouseButtons.None, 0, 0, 0))
        End If
    End Sub

    ' A domain node carries the domain name as its text and a "Searching computers..." or group child.
    Private Function FindDomainNode(ByVal objNodes As TreeNodeCollection, ByVal strDomainName As String) As TreeNode
        For Each objNode As TreeNode In objNodes
            If String.Equals(objNode.Text, strDomainName, StringComparison.OrdinalIgnoreCase) AndAlso objNode.Nodes.Count > 0 AndAlso CStr(objNode.Tag) <> "server" Then Return objNode
            Dim objFound As TreeNode = FindDomainNode(objNode.Nodes, strDomainName)
            If objFound IsNot Nothing Then Return objFound
        Next
        Return Nothing
    End Function

End Class
End Namespace
