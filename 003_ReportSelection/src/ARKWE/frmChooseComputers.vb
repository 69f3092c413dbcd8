' A Windows Forms dialog for picking domains or servers from an enterprise tree (tvwEnterprise)
' into a selection tree (tvSel), with its behaviour chosen by GStr_SrcFrmName, which the caller
' sets before showing it. Load fills the source tree and seeds tvSel from the caller's data.
' Expanding a node replaces its "torch" placeholder child with computers. Clicks, or Space and
' Enter, toggle a node between "uncheckednew" and "checkednew" and add or remove a matching tvSel
' entry. OK writes the selection back to the calling form.
Option Strict Off
Option Explicit On
Imports ReportSelection
Namespace ARKWE
Public Class frmChooseComputers
	Public gstrTaskName As String
	''' <summary>
	''' Mode selector compared against literal form names in Load, OK, AfterExpand and NodeClick.
	''' </summary>
	Public GStr_SrcFrmName As String
	''' <summary>
	''' Comma-separated domain list read only in "frmSchedule" mode.
	''' </summary>
	Public GStr_DomLst As String
	Public GStrDomainName As String
	Public GBUnloadNow As Boolean
	Private gbKeyPressed As Boolean
    ''' <summary>
    ''' Number of servers currently checked, counted only in "frmComparison0" mode.
    ''' </summary>
    Private gintCounter As Short
    Private Const gcNoOfHosts As Short = 5

    Private Sub cbnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbnCancel.Click
        Me.Close()
    End Sub

    Private Sub cbnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbnOK.Click
        On Error Resume Next
        Dim Counter As Integer
        Dim objControl As Object = Nothing

        Select Case GStr_SrcFrmName
            Case "frmSelectHosts"
                If GStr_SrcFrmName = "frmSelectHosts" Then
                    objControl = SelectHostsForm.lstFavourites
                End If

                With objControl
                    .Items.Clear()
                    ' tvSel keys look like "DSALES\PC1", so Mid after the first backslash stores
                    ' "PC1". A key with no backslash makes InStr return 0, and the whole key,
                    ' including its "D", is stored.
                    For Counter = 0 To Me.tvSel.Nodes.Count - 1
                        .Items.Add(Mid(Me.tvSel.Nodes.Item(Counter).Name, InStr(Me.tvSel.Nodes.Item(Counter).Name, "\") + 1))
                    Next Counter
                End With

        End Select
        Me.Close()
    End Sub

    Private Sub frmChooseComputers_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Dim LArr() As String
        Dim LCounter As Short
        Dim objControl As Object = Nothing

        Select Case GStr_SrcFrmName
            Case "frmSchedule"
                DomainTreeBuilder.FillTreeWithDomains(tvwEnterprise, False, True, "unchecked", False)
                Me.Text = "Select Domains/Servers for " + mGlob.Quotes(gstrTaskName)

                If GStr_DomLst <> "" Then
                    LArr = Split(GStr_DomLst, ",")
                    For LCounter = 0 To UBound(LArr)
                        ' Selection keys carry a "D" prefix so that they match the tree node keys
                        ' produced by the fill helpers.
                        tvSel.Nodes.Add("D" & LArr(LCounter), "")
                        ' Entries without a backslash are bare domains, and their tree node is
                        ' looked up by the same "D" key to be shown as checked.
                        If InStr(LArr(LCounter), "\") = 0 Then tvwEnterprise.Nodes("D" & LArr(LCounter)).ImageKey = "checked"
                    Next
                End If
                LArr = Nothing

            Case "frmSelectHosts"
                tvwEnterprise.ShowRootLines = True
                tvwEnterprise.ShowLines = True
                tvwEnterprise.ShowPlusMinus = True
                DomainTreeBuilder.FillTreeWithComputers1(tvwEnterprise, Nothing, False, "uncheckednew", GStrDomainName, False)
                Me.Text = "Select Servers for " + mGlob.Quotes(GStrDomainName)

                If GStr_SrcFrmName = "frmSelectHosts" Then
                    objControl = SelectHostsForm.lstFavourites
                End If

                ' Each favourite is treated as a server of GStrDomainName and turned into a
                ' "Ddomain\server" key.
                For LCounter = 0 To objControl.Items.Count - 1
                    tvSel.Nodes.Add("D" & GStrDomainName + "\" & objControl.Items(LCounter), "")
                Next LCounter
                MarkSelectedNodes()
        End Select

        ' Expanding the first root node raises AfterExpand, which loads its computers and marks
        ' any that are already selected.
        tvwEnterprise.Nodes.Item(0).Expand()
    End Sub

    Public Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim ExpandedNode As TreeNode
        ExpandedNode = eventArgs.Node

        With ExpandedNode
            ' "net" nodes are never filled here.
            If .ImageKey = "net" Then Exit Sub

            ' A "torch" first child is a placeholder showing that the children have not been
            ' loaded, so each node is filled only once.
            If .FirstNode.ImageKey = "torch" Then
                If GStr_SrcFrmName = "frmComparison1" Then
                    DomainTreeBuilder.FillTreeWithComputers1(tvwEnterprise, ExpandedNode, False, "greencomputer", "", True)
                Else
                    DomainTreeBuilder.FillTreeWithComputers1(tvwEnterprise, ExpandedNode, False, "uncheckednew", "", True)

                End If
                ' Marking runs only when the fill really replaced the placeholder.
                If .FirstNode.ImageKey <> "torch" Then MarkSelectedNodes(ExpandedNode)
                System.Windows.Forms.Application.DoEvents()
            End If
        End With

    End Sub

    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        Select Case KeyCode
            Case System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Down
                ' Arrow navigation sets this flag so that the next NodeClick is ignored once
                ' instead of toggling a node.
                gbKeyPressed = True
            Case Else
                gbKeyPressed = False
        End Select
    End Sub

    Private Sub tvwEnterprise_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles tvwEnterprise.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        On Error Resume Next
        If KeyAscii = 32 Or KeyAscii = 13 Then
            KeyAscii = 0
            gbKeyPressed = False
            ' The flag is cleared first so that the synthetic click on the selected node really
            ' toggles it.
            tvwEnterprise_NodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
        End If

        ' Setting KeyAscii to 0 swallows Space and Enter so the tree does not act on them as well.
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub tvwEnterprise_NodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim Node As TreeNode = eventArgs.Node

        On Error Resume Next
        If gbKeyPressed Then
            gbKeyPressed = False
            Exit Sub
        End If

        Select Case Node.ImageKey
            Case "uncheckednew"
                If GStr_SrcFrmName = "frmComparison0" Then
                    ' With gcNoOfHosts at 5, a sixth check is refused when the counter already
                    ' holds 5, and the node stays unchecked.
                    If gintCounter >= gcNoOfHosts Then
                        MsgBox("Not More than " & gcNoOfHosts & " servers can be compared.", MsgBoxStyle.Information, "ARKWE")
                        Exit Sub
                    Else
                        gintCounter = gintCounter + 1
                    End If
                End If
                Node.ImageKey = "checkednew"
                Node.SelectedImageKey = "checkednew"
                ' Nodes without a Name are keyed as "D" plus their text, which is the same rule
                ' used by the removal below.
                If Node.Name = "" Then
                    tvSel.Nodes.Add("D" & Node.Text, Node.Text)
                Else
                    tvSel.Nodes.Add(Node.Name, Node.Name)
                End If

            Case "checkednew"
                Node.ImageKey = "uncheckednew"
                Node.SelectedImageKey = "uncheckednew"
                If GStr_SrcFrmName = "frmComparison0" Then
                    gintCounter = gintCounter - 1
                End If
                ' The tvSel entry is found by the same key it was added under and then removed by
                ' its index.
                tvSel.Nodes.RemoveAt(tvSel.Nodes.Item(IIf(Node.Name <> "", Node.Name, "D" & Node.Text)).Index)

        End Select

    End Sub

    ''' <summary>
    ''' Marks as checked every source-tree node whose key is in tvSel and lies under ParentNode. For
    ''' example, parent "SALES" matches "DSALES\PC1" because the key contains "SALES\".
    ''' </summary>
    Private Sub MarkSelectedNodes(Optional ByRef ParentNode As TreeNode = Nothing)
        Dim nod1 As TreeNode

        On Error Resume Next
        If tvSel.Nodes.Count = 0 Then Exit Sub
        nod1 = tvSel.Nodes.Item(0)
        Do
            If InStr(nod1.Name, ParentNode.Text & "\") Then
                ' Find with True searches all levels of the tree, so nested computer nodes are
                ' reached by their key.
                tvwEnterprise.Nodes.Find(nod1.Name, True)(0).ImageKey = "checkednew"
            End If
            nod1 = nod1.NextNode
        Loop While Not (nod1 Is Nothing)
    End Sub
End Class
End Namespace
