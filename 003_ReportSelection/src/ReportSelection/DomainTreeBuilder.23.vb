' Fills a WinForms TreeView with the domains and computers of a named scan profile.
' LoadDomainsForProfile clears the tree and can add a root node through AddRootTreeNode, with a
' "Scan Profiles (name)" child under it. LoadProfileDomains then adds one node per domain, either
' under that child or at the top level. LoadComputersForProfile fills one domain node later
' through LoadProfileComputers, which replaces the placeholder child. The public loaders freeze
' painting and set Processing and a wait cursor, and every function uses On Error with Resume 30
' so that failures are logged and reported through the Boolean result instead of thrown.
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Compares the resource name case-insensitively through UCase and maps it to a caption, then
    ''' adds a top-level node reading "Enterprise - " plus the uppercased caption; for example
    ''' "osinfos" gives "Enterprise - OPERATING SYSTEM &amp; HOT FIXES". Any unmatched name falls
    ''' back to its own uppercased text. The function returns True only after a node is added, so a
    ''' Nothing tree view or a name for which ISEmpty holds after Trim returns False.
    ''' </summary>
    Public Function AddRootTreeNode(ByRef objTreeview As System.Windows.Forms.TreeView, ByVal strInternalResourceName As String, ByRef RootNodeReference As System.Windows.Forms.TreeNode, Optional ByVal strNodeImage As Object = "net") As Boolean
        On Error GoTo MyError
        ' Cleared first so that a caller testing RootNodeReference after a False result sees
        ' Nothing rather than a node from an earlier call.
        RootNodeReference = Nothing
        Dim blnFunctionReturn As Boolean = False '' variable set to hold the function's return value
        If Not (objTreeview Is Nothing) And Not ISEmpty(Trim(strInternalResourceName)) Then
            If UCase(strInternalResourceName) = UCase("SystemInfos") Then
                ' The empty key means the node is found by position or reference, not by key;
                ' strNodeImage serves as both the image key and the selected image key.
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("SystemInfo"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("NetworkConfigurations") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Network Configuration"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("OSInfos") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Operating System & Hot Fixes"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("PrinterInfos") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Printer Info"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("HardwareInfos") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Hardware Info"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("IEConfigurations") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Internet Explorer Configuration"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("DisplayConfigurations") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Display Configuration"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("ComputerStatusInfos") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Current Status"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("EnvironmentInfos") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Environment Info"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("Registrys") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Registry"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("Users") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Users and Groups"), strNodeImage, strNodeImage)
            ElseIf UCase(strInternalResourceName) = UCase("Resources") Then
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase("Shares and Resources"), strNodeImage, strNodeImage)
            Else
                RootNodeReference = objTreeview.Nodes.Add("", "Enterprise - " & UCase(strInternalResourceName), strNodeImage, strNodeImage)
            End If
            blnFunctionReturn = True
        End If
30:

        AddRootTreeNode = blnFunctionReturn
        Exit Function
MyError:
        ' Logs the error, then resumes at 30, so the function returns False instead of raising.
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "AddRootTreeNode")
        blnFunctionReturn = False
        Resume 30
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the whole tree for one profile. When blnAddRootNode is set, the layout is root,
    ''' then "Scan Profiles" child, then domains, and the domains are expanded into view with the
    ''' root selected; otherwise the domains sit at the top level. The result is the result of
    ''' LoadProfileDomains.
    ''' </summary>
    Public Function LoadDomainsForProfile(ByVal strProfileName As String, ByRef objTreeview As System.Windows.Forms.TreeView, ByVal blnLoadOnlyDomains As Boolean, Optional ByVal blnAddRootNode As Boolean = True, Optional ByVal strNodeImage As String = "computers") As Boolean
        On Error GoTo MyError

        Dim objSelectedDomain As System.Windows.Forms.TreeNode
        Dim blnFunctionReturn As Boolean
        objSelectedDomain = Nothing
        blnFunctionReturn = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        objTreeview.Refresh()
        Dim mView As IntPtr = objTreeview.FindForm().Handle
        ' Suspends redrawing of the owning form while the tree is cleared and rebuilt; it is
        ' released at 30 with LockWindowUpdate(False), which the error path also reaches.
        LockWindowUpdate(mView.ToInt32)
        Processing = True
        objTreeview.Nodes.Clear()
        objTreeview.ImageList = frmImageList.img16by16
        If blnAddRootNode Then
            ' The root uses the "favorites" image whatever strNodeImage holds; strNodeImage is
            ' passed on for the domain nodes instead.
            If AddRootTreeNode(objTreeview, MainModule.GObj_DataHandler.GStr_Resource, objSelectedDomain, "favorites") Then
                objSelectedDomain.ForeColor = SystemColors.Highlight
                objSelectedDomain.NodeFont = New System.Drawing.Font(System.Windows.Forms.Control.DefaultFont, System.Drawing.FontStyle.Bold)
                objSelectedDomain.Text = objSelectedDomain.Text & String.Empty
                ' LoadProfileDomains reaches this child as Nodes(0).Nodes(0), so it must stay the
                ' first child of the first root node.
                objSelectedDomain.Nodes.Add("SCPR", "Scan Profiles (" & strProfileName & ")", "favorites", "favorites")
            End If
        End If

        blnFunctionReturn = LoadProfileDomains(strProfileName, objTreeview, blnLoadOnlyDomains, blnAddRootNode, strNodeImage)
        If blnAddRootNode Then
            objSelectedDomain.Expand()
            ' Expands the "Scan Profiles" child as well as the root, so the domain list is visible
            ' straight away.
            objSelectedDomain.Nodes(0).Expand()
            objTreeview.SelectedNode = objSelectedDomain
        End If
30:
        LockWindowUpdate(False)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        LoadDomainsForProfile = blnFunctionReturn
        Processing = False
        Exit Function
MyError:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadDomainsForProfile")
        Resume 30
        Exit Function
    End Function

    ''##MOd27-Aug-2009 
    Private Function LoadProfileDomains(ByVal strProfileName As String, ByRef objTreeview As System.Windows.Forms.TreeView, ByVal blnLoadOnlyDomains As Boolean, ByVal blnAddRootNode As Boolean, ByVal strNodeImage As String) As Boolean
        On Error GoTo MyError
        Dim objNode As System.Windows.Forms.TreeNode
        Dim nItem As Integer
        Dim objDomainList As Object = Nothing
        Dim objMachineList As Object = Nothing
        Dim blnReturn As Boolean = False ''##Mod27-Aug-2009
        Dim objScanProfile As New NorbeVo.ScanProfile

        If objScanProfile.Initialize(ARKWECommon.mGlob.CurrentPath("", True), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), "9.0") = True Then
            If objScanProfile.GetProfileDomainList(strProfileName, objDomainList, objMachineList) = True Then
                If IsNothing(objDomainList) = False Then
                    ' The domain list is treated as an array indexed from 0 to UBound.
                    For nItem = 0 To UBound(objDomainList)
                        If blnAddRootNode Then
                            ' Assumes the layout that LoadDomainsForProfile built: first root
                            ' node, then its first child.
                            objNode = objTreeview.Nodes(0).Nodes(0).Nodes.Add("", objDomainList(nItem), strNodeImage, strNodeImage)
                        Else
                            objNode = objTreeview.Nodes.Add("", objDomainList(nItem), strNodeImage, strNodeImage)
                        End If
                        If blnLoadOnlyDomains = False Then
                            ' In full mode each domain gets a "Searching computers..." child,
                            ' keyed by that same text, so that the node shows an expand glyph.
                            ' LoadProfileComputers later removes this child as
                            ' DomainNode.FirstNode, and the ContainsKey check stops a second
                            ' placeholder from being added.
                            If objNode.Nodes.ContainsKey("Searching computers...") = False Then
                                objNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                            End If
                        Else
                            ' In domains-only mode no child is added, and the domain text becomes
                            ' the node key so the node can be found by name.
                            objNode.Name = objNode.Text
                        End If
                    Next
                    blnReturn = True
                End If
            End If
        End If
30:
        If IsNothing(objDomainList) = False Then
            objDomainList = Nothing
        End If
        objScanProfile = Nothing
        Return blnReturn


MyError:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadProfileDomainList")
        blnReturn = False
        Resume 30
    End Function

    ''' <summary>
    ''' Wraps LoadProfileComputers with the same cursor, Processing and LockWindowUpdate handling as
    ''' LoadDomainsForProfile. It does not clear the tree; it only fills the given domain node.
    ''' </summary>
    Public Function LoadComputersForProfile(ByVal strProfileName As String, ByRef objTreeview As System.Windows.Forms.TreeView, ByRef DomainNode As System.Windows.Forms.TreeNode, Optional ByVal blnSetSelectedNodeImage As Boolean = True, Optional ByVal strNodeImage As String = "greencomputer") As Boolean
        On Error GoTo MyError
        Dim blnFunctionReturn As Boolean = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        objTreeview.ImageList = frmImageList.img16by16
        objTreeview.Refresh()
        Dim mView As IntPtr = objTreeview.FindForm().Handle
        LockWindowUpdate(mView.ToInt32)
        Processing = True
        blnFunctionReturn = LoadProfileComputers(strProfileName, objTreeview, DomainNode, blnSetSelectedNodeImage, strNodeImage)
30:
        LoadComputersForProfile = blnFunctionReturn
        Processing = False
        LockWindowUpdate(False)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Function
MyError:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadComputersForProfile")
        Resume 30
    End Function

    ''' <summary>
    ''' Uses DomainNode.Text as the domain name for GetComputerListForScanProfile, which is expected
    ''' to fill the List(Of String) created here. When entries come back, the first child is removed
    ''' and one node is added per computer; when none come back, that child stays as an error
    ''' message.
    ''' </summary>
    Private Function LoadProfileComputers(ByVal strProfileName As String, ByRef objTreeview As System.Windows.Forms.TreeView, ByRef DomainNode As System.Windows.Forms.TreeNode, ByVal blnSetSelectedNodeImage As Object, ByVal strNodeImage As String) As Boolean
        On Error GoTo MyError
        Dim objMachineNode As System.Windows.Forms.TreeNode
        Dim objMachineList As Object = Nothing
        Dim objOtherList As Object = Nothing
        Dim objScanProfile As NorbeVo.ScanProfile
        Dim strMachineName As String = ""
        Dim strMachineEntry As String

        Dim blnFunctionReturn As Boolean = False
        If Not (DomainNode Is Nothing) Then
            strMachineName = DomainNode.Text
        End If
        objMachineList = New System.Collections.Generic.List(Of String)
        objScanProfile = New NorbeVo.ScanProfile
        If objScanProfile.Initialize(ARKWECommon.mGlob.CurrentPath("", True), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), "9.0") = True Then
            GetComputerListForScanProfile(strProfileName, strMachineName, objMachineList, objOtherList)
            If objMachineList.Count > 0 Then
                ' Removes the first child of the domain, which is the "Searching computers..."
                ' placeholder added by LoadProfileDomains, before the computer nodes are appended.
                objTreeview.Nodes.Remove(DomainNode.FirstNode)
                For Each strMachineEntry In objMachineList
                    ' The key joins "D", the domain text, a backslash and the raw entry, while the
                    ' shown text is the uppercased entry. For example, domain "CORP" with entry
                    ' "pc1" gives key "DCORP\pc1" and text "PC1".
                    objMachineNode = DomainNode.Nodes.Add("D" & DomainNode.Text & "\" & strMachineEntry, UCase(strMachineEntry), strNodeImage, strNodeImage)
                    ' blnSetSelectedNodeImage is declared as Object, so If converts it to Boolean
                    ' here.
                    If blnSetSelectedNodeImage Then
                        objMachineNode.SelectedImageKey = "greencomputersel"
                    End If
                Next
                blnFunctionReturn = True
            Else
                ' With no computers found, the placeholder child is kept but relabelled, and both
                ' it and the domain node switch to error images; the result stays False.
                DomainNode.FirstNode.Text = "No Servers/Workstations found"
                DomainNode.ImageKey = "domainerror"
                DomainNode.FirstNode.ImageKey = "computererror"
            End If
        End If
30:
        If IsNothing(objMachineList) = False Then
            objMachineList = Nothing
        End If

        LoadProfileComputers = blnFunctionReturn
        Exit Function


MyError:
        ' Logs the error under the name "LoadProfileComputerList", then resumes at 30 with a False
        ' result.
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadProfileComputerList")
        blnFunctionReturn = False
        Resume 30
        Exit Function
    End Function
End Module
End Namespace
