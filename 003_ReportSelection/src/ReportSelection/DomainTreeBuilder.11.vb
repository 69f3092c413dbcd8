Imports SELLETOCommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    Public Sub RefreshData1(ByRef KeyCode As Integer, Optional ByRef refreshWhat As AppConstants.SourceControl2 = AppConstants.SourceControl2.SourceControlNothing)

        Dim booResource As Boolean
        Dim strActiveControlName As String = ""
        Dim strReportDate As String = String.Empty

        ' Any key other than F5 returns without changing anything.
        If Not KeyCode = System.Windows.Forms.Keys.F5 Then
            Exit Sub
        End If

        If CObj(CommonForm).ActiveControl IsNot Nothing Then
            strActiveControlName = CStr(CObj(CommonForm).ActiveControl.Name)
        End If

        If CommonForm.Name = "frmBuiltinReport" Or CommonForm.Name = "frmPowerSearchReports" Then
            ' The back end is switched to 0 only for Domains and Users and Groups reports, and
            ' only while Collect or CollectReport runs. The old value is parked in
            ' BackEndDatabaseBackUp so it can be put back after the collect.
            If ADConnectionManager.BackEndDatabase = 1 And ((CObj(CommonForm).BRSelectionInfoObject.ReportCategory = "Domains" Or CObj(CommonForm).BRSelectionInfoObject.ReportCategory = "Users and Groups")) Then
                ADConnectionManager.BackEndDatabaseBackUp = ADConnectionManager.BackEndDatabase
                ADConnectionManager.BackEndDatabase = 0
            End If

            With CObj(CommonForm)

                'Domain Report Refresh should call Collect
                '(except for Report Type "Report18" which should call CollectReport)
                If (.BRSelectionInfoObject.ReportCategory = "Domains" Or .BRSelectionInfoObject.ReportCategory = "Users and Groups") And (Not .BRSelectionInfoObject.ReportKey = "Report18") Then
                    .Collect(True)
                Else 'Refresh would also re-collect the report list
                    .CollectReport(True)
                End If
            End With
            ' This restores the back end saved above. Resetting the backup to 0 stops a later
            ' refresh from restoring a stale value.
            If ADConnectionManager.BackEndDatabaseBackUp = 1 Then
                ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                ADConnectionManager.BackEndDatabaseBackUp = 0
            End If
        Else
            ' The tree is rebuilt when the caller asks for it or when the tree has focus. With no
            ' focused control the name stays "", so only refreshWhat can trigger the rebuild.
            If refreshWhat = AppConstants.SourceControl2.SourceControlTreeView Or strActiveControlName = "tvwEnterprise" Then
                Select Case GObj_DataHandler.GStr_Resource
                    ' This resource list is repeated in both SetNodeSel overloads. Change all of
                    ' them together, or the tree fill and the node selection will disagree on
                    ' which resources are keyed by domain.
                    Case "Domains", "NetworkConfigurations", "OSInfos", "PrinterInfos", "HardwareInfos", _
                    "IEConfigurations", "DisplayConfigurations", "ComputerStatusInfos", _
                    "EnvironmentInfos", "Inventory Summary"
                        booResource = True
                    Case Else
                        booResource = False
                End Select
                Dim Profile As String = Nothing
                ' The scan profile is read only for non-domain resources. Domain resources always
                ' take the first fill path.
                If Not booResource Then
                    Profile = CObj(CommonForm).ScanProfileName
                End If

                If ISEmpty(Profile) Then
                    ' Profile is empty 
                    FillTreeWithDomains(CObj(CommonForm).tvwEnterprise, booResource, True, "computers", True)
                Else
                    ' Profile is not empty
                    LoadDomainsForProfile(Profile, CObj(CommonForm).tvwEnterprise, booResource, True, "computers")
                End If
                ' Nodes(0) needs at least one root node after the fill and throws on an empty
                ' tree.
                CObj(CommonForm).tvwEnterprise.Nodes(0).Expand()

                ' The form's timestamp is copied from the module-level TreeLastRefreshed, so that
                ' value must already be set by this point.
                CObj(CommonForm).GDt_TreeLastRefresh = TreeLastRefreshed

                SetTabSel(CommonForm, GObj_DataHandler.GStr_Resource, True)
            End If
            ' The form's ReportDate changes only for Domains and Resources, and only when
            ' strReportDate is non-empty after the call.
            If GObj_DataHandler.GStr_Resource = "Domains" Or GObj_DataHandler.GStr_Resource = "Resources" Then
                NodeClicked1(CommonForm, True, strReportDate, True, True, "", "") 'this node should be clicked for default report
                If Not String.IsNullOrEmpty(strReportDate) Then
                    CObj(CommonForm).ReportDate = strReportDate
                End If
            Else
                NodeClicked1(CommonForm, True, strReportDate, True, True, "", "") 'this node should be clicked for default report
            End If

        End If
    End Sub

    Public Function IsValidServer(ByVal AStr_ServerName As String) As Boolean

        Dim lInt_InStr As Short
        IsValidServer = False

        '------------------------------------------------------------------------
        ' Handle null string or empty string
        '------------------------------------------------------------------------
        AStr_ServerName = Trim(AStr_ServerName)
        ' Trimming first means a name of only spaces counts as empty.
        If Len(AStr_ServerName) = 0 Then
            Exit Function
        End If

        '------------------------------------------------------------------------
        ' Check for the "\\" as first 2 characters, and make sure it is not the
        ' complete name, before calling Mid to get the domain
        '------------------------------------------------------------------------
        lInt_InStr = CShort(InStr(AStr_ServerName, "\"))

        ' Examples: "DOM\HOST" has its first "\" at 4 of 8, so it passes. "HOST" gives 0, "\\HOST"
        ' gives 1 and "DOM\" puts the backslash at the last character, so all three fail.
        If lInt_InStr = 0 Or lInt_InStr = 1 Or lInt_InStr = Len(AStr_ServerName) Then
            'User provides Host name in format: "\\Hostname"
            Exit Function
        Else
            'User provides Host name in format similar to "Domainname\Hostname"
            'Find Next occourance of "\" in the host pattern.
            If InStr(lInt_InStr + 1, AStr_ServerName, "\") > 0 Then
                'if found the double backslash, then exit
                Exit Function
            End If

        End If
        IsValidServer = True

    End Function

    Public Sub SetRowHeight(ByRef Grd As Object, ByRef RowHeight As Short)
        Dim CurRow As Integer
        ' Row 0 keeps its height. With fewer than two rows the loop does nothing.
        For CurRow = 1 To Grd.Rows - 1
            Grd.set_RowHeight(CurRow, RowHeight)
        Next CurRow
    End Sub

    Public Sub SetStatus()
        Dim strStatus As String = String.Empty
    End Sub

    Public Sub SetDataHandler1(ByRef AFrm As Object, ByVal AStr_Resource As String)

        With AFrm
            GObj_DataHandler.ParentForm = AFrm
            ' Set the global object properties for data handling
            GObj_DataHandler.GGrid = .Grd1
            GObj_DataHandler.GStr_Domain = ""
            GObj_DataHandler.GStr_Host = ""

            GObj_DataHandler.GStr_Resource = AStr_Resource
            GObj_DataHandler.Gstr_TableTimeStamp = Nothing

            ' For Reports and GroupMembers the tab and node selection are not touched, and domain
            ' and host stay cleared.
            If GObj_DataHandler.GStr_Resource <> "Reports" And GObj_DataHandler.GStr_Resource <> "GroupMembers" Then
                SetTabSel(AFrm, AStr_Resource)

                If .tvwEnterprise.SelectedNode IsNot Nothing Then
                    SetNodeSel(.tvwEnterprise.SelectedNode)
                End If
            End If

        End With

    End Sub

    Public Sub SetDataHandler(ByRef AFrm As Object, ByVal AStr_Resource As String, Optional ByVal SelectedListView As System.Windows.Controls.ListView = Nothing, Optional ByVal SelectedReport As System.Windows.Controls.ListBoxItem = Nothing)

        With AFrm
            GObj_DataHandler.ParentForm = AFrm
            ' Set the global object properties for data handling
            GObj_DataHandler.GStr_Domain = ""
            GObj_DataHandler.GStr_Host = ""
            ' For Reports the previous resource and lstView are kept, and only domain and host are
            ' cleared.
            If AStr_Resource <> "Reports" Then
                lstView = New System.Windows.Controls.ListView
                lstView = SelectedListView
                GObj_DataHandler.GStr_Resource = AStr_Resource
            End If

            GObj_DataHandler.Gstr_TableTimeStamp = Nothing
            SetTabSel(AFrm, AStr_Resource)
            If .Selected_Domain IsNot Nothing Then
                SetNodeSel(.Selected_Domain, .Selected_Host, AFrm)
            End If
        End With

    End Sub
    Public Sub SetTabSel(ByRef AFrm As Object, ByVal AStr_Resource As String, Optional ByRef ABForced As Boolean = False)
        'This procedure sets the GStr_Tab global variable.  This variable will be used
        'by the data handler to show the child records of a particular detail record.

        With AFrm

            ' A form without a ResourceName leaves GStr_Tab and the caption unchanged.
            If .ResourceName Is Nothing Then
                Exit Sub
            End If

            GObj_DataHandler.GStr_Tab = .TabName

            SetCaption(AFrm, ABForced)

        End With

    End Sub

    Public Sub SetNodeSel(ByRef ANode As Windows.Forms.TreeNode)
        'This procedure determines the domain and host names from the TreeView control
        'selected node. This identified is based on the resource selected.  The domain
        'nodes and the host nodes are treated differently for different resources.  The
        'domain name is set in the GStr_Domain global variable for all resouces.  The
        'host name is set in the GStr_Host global variable.This identified is based
        'on the resource and the host name is set into the GStr_Host global variable
        'only when the resource is one of them listed in lBool_Switch.  These global
        'variables could be used for the SQLs that could be set by the specific
        'resource's appropriate SQL.

        'For the treeview, In general the host is in the child node relative to the
        'domain, but the key for the host is coded in the name of the host and the
        'domain node is coded in the text ot the node.
        Dim lBool_Switch As Boolean

        If GObj_DataHandler.GStr_Resource = "Domains" _
           Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" _
           Or GObj_DataHandler.GStr_Resource = "OSInfos" _
           Or GObj_DataHandler.GStr_Resource = "PrinterInfos" _
           Or GObj_DataHandler.GStr_Resource = "HardwareInfos" _
           Or GObj_DataHandler.GStr_Resource = "IEConfigurations" _
           Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" _
           Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" _
           Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" _
           Or GObj_DataHandler.GStr_Resource = "Inventory Summary" Then
            lBool_Switch = True
        Else
            lBool_Switch = False
        End If

        ' Non-domain resources take the host from the node Name after the first "\", so "DOM\HOST"
        ' gives "HOST". When there is no "\" the node Text is used. GStr_Domain is not set on this
        ' path.
        If lBool_Switch = False Then
            If InStr(ANode.Name, "\") = 0 Then
                GObj_DataHandler.GStr_Host = ANode.Text
            Else
                GObj_DataHandler.GStr_Host = Mid(ANode.Name, InStr(ANode.Name, "\") + 1)
            End If
        Else
            'Set the selected node name in the global variable
            GObj_DataHandler.GStr_Domain = ANode.Text
        End If
        ' The caption is refreshed on CommonForm, not on the form that owns the node.
        SetCaption(CommonForm, False)
    End Sub
    Public Sub SetNodeSel(ByRef SelectedDomain As String, ByRef SelectedHost As String, ByRef objFrm As Object)
        'This procedure sets the selected domain and host names in the GStr_Domain
        'and GStr_Host global variables.
        Dim lBool_Switch As Boolean

        If GObj_DataHandler.GStr_Resource = "Domains" _
           Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" _
           Or GObj_DataHandler.GStr_Resource = "OSInfos" _
           Or GObj_DataHandler.GStr_Resource = "PrinterInfos" _
           Or GObj_DataHandler.GStr_Resource = "HardwareInfos" _
           Or GObj_DataHandler.GStr_Resource = "IEConfigurations" _
           Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" _
           Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" _
           Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" _
           Or GObj_DataHandler.GStr_Resource = "Inventory Summary" Then
            lBool_Switch = True
        Else
            lBool_Switch = False
        End If

        'Set the selected node name in the global variable
        GObj_DataHandler.GStr_Domain = SelectedDomain
        GObj_DataHandler.GStr_Host = SelectedHost
        SetCaption(objFrm, False)
    End Sub
    Public Sub SetImages(ByRef AFrm As Object, ByRef AImageList As Windows.Forms.ImageList)
        'This procedure sets the images for all tabs...  For the active master tab an image
        ' will be needed for each child tab. Therefore, the same images should be set for
        'the child tabs.
        Dim lInt_Index As Short

        With AFrm.tabMode
            'Assign the imagelist to the tab control
            .ImageList = AImageList

            'for each tab with a tag, use the tag as its image key...
            For lInt_Index = 0 To .TabPages.Count() - 1
                ' Tabs with an empty tag keep their current image key.
                If .Tabpages(lInt_Index).tag <> "" Then
                    .Tabpages(lInt_Index).Imagekey = .Tabpages(lInt_Index).tag
                End If
            Next lInt_Index

        End With
    End Sub

End Module
End Namespace
