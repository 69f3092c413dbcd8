' Builds a TreeView of saved scan profiles, each holding the scan servers found across that
' profile's domains, with an optional bold root node. Saved profile names come from
' GetSavedProfiles. For each profile, GetDomainListForScanProfile supplies its domains, and
' GetComputerListForScanProfile supplies each domain's servers. Window repainting stays locked and
' the shared Processing flag stays True from the first tree change until the cursor is restored.
Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "GSI-1103 Scan Profiles"

    Public Sub FillTreeWithScanProfileComputers(ByRef ATTreeView As TreeView, _
                                     ByRef ABOnlyDomains As Boolean, _
                                     Optional ByRef ABWithRoot As Boolean = True, _
                                     Optional ByRef AStr_SelPict As String = "computers", _
                                     Optional ByRef AB_Forced As Boolean = False)

        Dim iproot As New TreeNode
        Dim parentnode As New TreeNode
        Dim ll As Short
        ' LockWindowUpdate blocks repainting of the whole form until the matching
        ' LockWindowUpdate(0) at the end, so node additions do not flicker.
        Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Dim lo_scanroot = Nothing
        Processing = True
        ' Without AB_Forced, existing nodes are kept, and the ContainsKey checks below stop a
        ' repeated call from duplicating them.
        If AB_Forced Then ATTreeView.Nodes.Clear()

        If ABWithRoot Then
            ' The root is styled only when AddRootTreeNode reports success.
            If AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, iproot, "net") Then
                If ATTreeView.FindForm.Name = "frmChooseComputers" Then iproot.Text = "Enterprise"
                iproot.ForeColor = SystemColors.Highlight
                iproot.NodeFont = New Font(Control.DefaultFont, FontStyle.Bold)
                iproot.Text &= String.Empty
            End If
        End If

        Dim lo_scanservers = Nothing
        Dim lo_scancomputers = Nothing
        Dim lo_scandomains = Nothing
        Dim lo_domainservers = Nothing
        Dim ls_scanprofile As String
        Dim li_domain As Integer
        Dim li_scanserver As Integer

        ' The shared DomainProfileName is cleared before any profile is read.
        DomainProfileName = String.Empty
        If GetSavedProfiles(lo_scanroot) Then
            For ll = 0 To UBound(lo_scanroot)
                ' Each output variable is reset per profile, so a lookup that assigns nothing
                ' cannot reuse the previous profile's arrays.
                lo_scanservers = Nothing
                lo_scandomains = Nothing
                lo_domainservers = Nothing
                lo_scancomputers = Nothing

                ls_scanprofile = String.Empty
                ls_scanprofile = lo_scanroot(ll)

                ' A profile is skipped when the lookup fails or returns no domain array.
                If GetDomainListForScanProfile(ls_scanprofile, lo_scandomains, lo_domainservers) AndAlso Not IsNothing(lo_scandomains) Then
                    For li_domain = 0 To UBound(lo_scandomains)

                        If GetComputerListForScanProfile(ls_scanprofile, _
                                                            lo_scandomains(li_domain), _
                                                            lo_scanservers, _
                                                            lo_scancomputers) _
                            AndAlso Not IsNothing(lo_scanservers) Then

                            For li_scanserver = 0 To UBound(lo_scanservers)

                                ' Profile and server nodes are added only when ABWithRoot is
                                ' False, so a call with the root shows the root alone.
                                If Not ABWithRoot Then
                                    If Not ATTreeView.Nodes.ContainsKey(SCANPROFILE_ROOT) Then
                                        ATTreeView.Nodes.Add(SCANPROFILE_ROOT, "Scan Profile (Computers)")
                                    End If

                                    If Not ATTreeView.Nodes.Item(SCANPROFILE_ROOT).Nodes.ContainsKey(lo_scanroot(ll)) Then
                                        parentnode = ATTreeView.Nodes.Item(SCANPROFILE_ROOT).Nodes.Add(lo_scanroot(ll), lo_scanroot(ll), AStr_SelPict, AStr_SelPict)
                                    End If

                                    ' Servers are keyed by name under their profile, so a server
                                    ' returned for two domains of one profile, say two domains
                                    ' that both list "SRV1", appears once.
                                    If Not ATTreeView.Nodes.Item(SCANPROFILE_ROOT).Nodes.Item(lo_scanroot(ll)).Nodes.ContainsKey(lo_scanservers(li_scanserver)) Then
                                        Dim ltn_Server As TreeNode = New TreeNode
                                        ltn_Server = ATTreeView.Nodes.Item(SCANPROFILE_ROOT).Nodes.Item(lo_scanroot(ll)).Nodes.Add(lo_scanservers(li_scanserver), lo_scanservers(li_scanserver))

                                        ltn_Server.Tag = "scanserver"
                                        ' The SHARE_TAG placeholder child makes the server node
                                        ' expandable, and the "scanserver" tag identifies the
                                        ' node's kind.
                                        ltn_Server.Nodes.Add(SHARE_TAG, "Searching for shares.....")
                                    End If


                                End If
                            Next li_scanserver
                        End If
                    Next li_domain
                End If
            Next ll
        End If

        If ABWithRoot Then
            If Not iproot Is Nothing Then
                iproot.Expand()
                ATTreeView.SelectedNode = iproot
            End If
        End If
        ' Processing is reset and repainting is unlocked only on this normal exit path.
        Processing = False
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default

    End Sub

#End Region

End Module
End Namespace
