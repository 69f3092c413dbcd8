' Collects one account entry and adds it to a tree owned by the caller, which must set
' gAcctNamesTree before the OK button is used. On OK, ValidateControls gates the add: it needs one
' domain option, one account type and a "domain\account" name that is new to the tree. The radio
' handlers share optDom0.Tag, which remembers the account type picked while the first domain
' option was checked. That choice is restored when the first domain option is checked again.
Namespace ReportSelection
Friend Class AddGroupForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Late-bound tree that receives the new node. Its Nodes collection is searched by lowercase
    ''' key, so the caller's tree must support key lookup and a selectedNode member.
    ''' </summary>
    Public gAcctNamesTree As Object

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim vAcctName As String
        Dim objTemp As TreeNode
        Dim vTag As String = ""
        If ValidateControls() = True Then
            ''Create a new node and add it to the tree
            vAcctName = Trim(Me.txtAcctName.Text)
            If optDom0.Checked = True Then
                ' The tag is the first letter of the chosen domain option's text, followed by the
                ' first letter of the chosen type's text.
                vTag = Strings.Left(optDom0.Text, 1)
            End If
            If optDom1.Checked = True Then
                vTag = Strings.Left(optDom1.Text, 1)
            End If
            If optDom0.Checked = True Then
                vTag = Strings.Left(optDom0.Text, 1)
            ElseIf optDom1.Checked = True Then
                vTag = Strings.Left(optDom1.Text, 1)
            End If

            If optAcctType0.Checked = True Then
                vTag = vTag & Strings.Left(optAcctType0.Text, 1)
            End If

            If optAcctType1.Checked = True Then
                ' The '&' is stripped so a mnemonic marker is not taken as the letter; for
                ' example, "&Abc" gives "A".
                vTag = vTag & Strings.Left(Replace(optAcctType1.Text, "&", ""), 1)
            End If

            ' The key is the lowercase full name and the text keeps the typed case, so later
            ' duplicate lookups ignore case.
            objTemp = gAcctNamesTree.Nodes.Add(LCase(vAcctName), vAcctName)
            objTemp.Tag = vTag
            gAcctNamesTree.selectedNode = objTemp
            objTemp.Checked = True

            ''Ensure that the recently added item is visisble, even if the lsit is scrolled down
            objTemp.EnsureVisible()

            ''Reset the textbox
            Me.txtAcctName.Text = ""

            ''Reset the optAcctType controls
            Me.optAcctType0.Enabled = True

            ''Reset the optdom controls
            Me.optDom0.Tag = ""

            Me.Close()
        End If

    End Sub

    Private Function ValidateControls() As Boolean
        Dim i As Short
        Dim vAcctName As String
        ValidateControls = False
        ' Here i ends as 0 when either domain option is checked, and 2 when neither is.
        If optDom0.Checked = True Then
            i = 0
        Else
            i = 1
            If optDom1.Checked = True Then
                i = 0
            Else
                i = 2
            End If
        End If

        If i > 1 Then
            MsgBox("Please select either Domain or Server option", MsgBoxStyle.Information, "ARKWE")
            Exit Function
        End If

        ''check if the account name is empty
        If Len(Trim(Me.txtAcctName.Text)) = 0 Then
            MsgBox("Account name cannot be empty", MsgBoxStyle.Exclamation, "ARKWE")
            Me.txtAcctName.Focus()
            Exit Function
        End If

        ''check if there is at least one '\' in the account name - <domain>\<account>
        If InStr(Trim(Me.txtAcctName.Text), "\") = 0 Then
            MsgBox("The account name is invalid", MsgBoxStyle.Exclamation, "ARKWE")
            Me.txtAcctName.Focus()
            Exit Function
        End If

        ''check if the account name contains more than one '\' character
        If DomainTreeBuilder.Occurs(Trim(Me.txtAcctName.Text), "\") > 1 Then
            MsgBox("The account name is invalid", MsgBoxStyle.Exclamation, "ARKWE")
            Me.txtAcctName.Focus()
            Exit Function
        End If
        ''check if the account name contains '/' charactder
        If InStr(Trim(Me.txtAcctName.Text), "/") Then
            MsgBox("The account name is invalid", MsgBoxStyle.Exclamation, "ARKWE")
            Me.txtAcctName.Focus()
            Exit Function
        End If

        If optAcctType0.Checked = True Then
            i = 0
        Else
            i = 1
            If optAcctType1.Checked = True Then
                i = 0
            Else
                i = 2
            End If
        End If

        If i > 1 Then
            MsgBox("Please select an account type", MsgBoxStyle.Information, "ARKWE")
            Exit Function
        End If

        ''check if the item selected is already present (the account name, then the full entry, is considered)
        vAcctName = Mid(Trim(Me.txtAcctName.Text), InStr(Trim(Me.txtAcctName.Text), "\") + 1)
        ' A lookup with no matching key makes the .Text read raise an error. Err.Number stays 0
        ' only when a node with that key exists.
        On Error Resume Next
        Err.Clear()
        vAcctName = gAcctNamesTree.Nodes(Trim(LCase(vAcctName))).Text
        If Err.Number = 0 Then
            MsgBox("The specified account name already exists in the list", MsgBoxStyle.Information, "ARKWE")
            Exit Function
        End If
        Err.Clear()
        vAcctName = gAcctNamesTree.Nodes(LCase(Trim(Me.txtAcctName.Text))).Text
        If Err.Number = 0 Then
            MsgBox("The specified account name already exists in the list", MsgBoxStyle.Information, "ARKWE")
            Exit Function
        End If
        ValidateControls = True
    End Function

    Private Sub optAcctType0_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optAcctType0.CheckedChanged, optAcctType1.CheckedChanged
        If eventSender.Checked Then

            Dim vIndex As Short
            ''determine which radio invoked this function
            vIndex = eventSender.TabIndex
            If Me.optDom0.Checked = True Then
                ' This stores only while the first domain option is checked: 0 or 1 for the type
                ' chosen, otherwise -1. It is read back when that domain option is checked again.
                Me.optDom0.Tag = IIf(Me.optAcctType0.Checked = True, 0, IIf(Me.optAcctType1.Checked = True, 1, -1))
            End If


        End If
    End Sub
    Private Sub optDom0_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDom0.CheckedChanged, optDom1.CheckedChanged
        If eventSender.Checked Then

            Dim vIndex As Short
            ''determine which radio invoked this function
            vIndex = eventSender.TabIndex
            Me.optAcctType0.Enabled = (vIndex = 10)

            Me.optAcctType1.Enabled = True


            If vIndex = 10 Then
                ' With no stored choice, both types are cleared so the user must choose again.
                ' Otherwise the stored 0 or 1 re-checks the matching type.
                If Trim(Me.optDom0.Tag) = "" Or Trim(CStr(Me.optDom1.Tag)) = "-1" Then
                    Me.optAcctType0.Checked = False
                    Me.optAcctType1.Checked = False
                Else
                    If Me.optDom0.Tag = 0 Then
                        Me.optAcctType0.Checked = True
                    End If
                    If Me.optDom0.Tag = 1 Then
                        Me.optAcctType1.Checked = True
                    End If
                End If
            Else
                Me.optAcctType1.Checked = True
            End If
        End If

    End Sub

End Class
End Namespace
