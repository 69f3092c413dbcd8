' Builds and maintains the checkbox tree the page uses to pick hosts and virtual machines for a
' scheduled task, and records the picks in the page's shared collections. GetSelectedHostVMS reads
' the VM names already stored for one task and host from the schedule-details table.
' FillTreeViewNodes fills the first root node of hostlists with one node per domain or host, each
' given an empty child so it can be expanded. FillVMTree later adds VM checkboxes under a chosen
' node and ticks those already picked. Ticking or clearing a VM checkbox runs the two handlers,
' which update Hostlist and HostsDomain and then call CheckOrUncheckVMs on the node that owns the
' VM.
Imports System.Windows.Media.Animation
Imports System.DirectoryServices
Imports VssLic
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Runtime.InteropServices
Imports System.Management
Imports Pelvera.Hyper_V.Common
Imports Pelvera.Hyper_V.Monitor.Analyzer
Imports Pelvera.Hyper_V.Reporter.Analyzer
Imports Pelvera.Windows.Application
Partial Public Class pgDomainSelection
    Inherits Page

    ''' <summary>
    ''' Node that FillVMTree expands after adding the "No VM found" placeholder; it has to refer to
    ''' a node by then, or that branch throws and the exception is swallowed after the placeholder
    ''' is already added.
    ''' </summary>
    Dim VMNode As TreeViewItem

    ''' <summary>
    ''' Appends to lstVMs each distinct VM name stored for the given task and host; the caller owns
    ''' the list, names already in it are skipped, and any error is swallowed, leaving whatever was
    ''' added before the failure.
    ''' </summary>
    Public Sub GetSelectedHostVMS(strDatabaseName As String, strTaskName As String, strHostName As String, ByRef lstVMs As List(Of String))
        On Error GoTo ErrHandler
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim blnIsOpen As Boolean = False
        Dim blnIsSchedulerOpen As Boolean = False
        Dim strCondition As String
        Dim strInfo As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.SQLServer Then
            strInfo = "Info"
        End If

        ' SQL Server table names carry an extra "Info" between the shared prefix and the base
        ' name, so with prefix P the name is [PInfotblScheduleTaskDetails] on SQL Server and
        ' [PtblScheduleTaskDetails] on Access.
        Dim strTableName As String = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strInfo & "tblScheduleTaskDetails]"

        ' Both values pass through mGlob.Quotes before being spliced into the WHERE text, and the
        ' filters are joined with And, so a row must match both task and host.
        strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName) & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName)

        ' Access uses a late-bound ADODB connection opened through mGloblive, while the other back
        ' end goes through mGlob.OpenDBConnectionEx; the same split repeats for opening the
        ' recordset and for every close, so each pair must stay matched to one back end.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.Access Then
            objConnection = CreateObject("ADODB.Connection")
            blnIsOpen = mGloblive.OpenConnection(objConnection, strDatabaseName)
        Else
            blnIsOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnection, strDatabaseName)
        End If

        If blnIsOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.Access Then
                objRecordset = CreateObject("ADODB.Recordset")
                ' A forward-only, read-only client cursor is enough because the rows are read
                ' once, front to back.
                blnIsSchedulerOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objRecordset, "SELECT [VM Name] FROM " & strTableName & strCondition, objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                blnIsSchedulerOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnection, objRecordset, "SELECT [VM Name] FROM " & strTableName & strCondition)
            End If

            If blnIsSchedulerOpen Then
                Do While Not objRecordset.EOF

                    ' The Contains check keeps the list free of duplicates, both among the
                    ' returned rows and against names the caller put in beforehand.
                    If Not lstVMs.Contains(objRecordset("VM Name").Value) Then
                        lstVMs.Add(objRecordset("VM Name").Value)
                    End If

                    objRecordset.MoveNext()
                Loop


                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.Access Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(objRecordset, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordset)
                End If

            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.Access Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End If

' The normal path and the error handler both end here, so these close calls run on every exit,
' including when the recordset or connection was never opened.
CleanUp:
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.Access Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(objRecordset, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordset)
        End If

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.Access Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
        End If
        Exit Sub
ErrHandler:
        ' Resume CleanUp clears the error and jumps to the cleanup block; the error is neither
        ' logged nor passed back to the caller.
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Replaces the children of the first hostlists node with one expandable node per entry, taking
    ''' names from dtVMTable in Domain mode and from lstDomains in Forest mode.
    ''' </summary>
    Private Sub FillTreeViewNodes(ByVal dtVMTable As List(Of String), ByVal lstDomains As Dictionary(Of String, Boolean))
        Dim blnCheck As Boolean
        Dim tvItem As TreeViewItem = Nothing
        Dim tvStack As TreeViewItem = Nothing
        ' The first item of hostlists must already be a TreeViewItem; this cast runs before the
        ' Try, so a failure here reaches the caller rather than the log.
        Dim objVMNode As TreeViewItem = DirectCast(hostlists.Items(0), TreeViewItem)
        Try

            ' In either mode an empty source leaves the root's existing children untouched and
            ' attaches no handler.
            If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.ADConnectionManager.EnumerationModeType.Domain Then
                If dtVMTable.Count <> 0 Then
                    ' Expanded is a routed event, so one handler on hostlists hears every node
                    ' that expands beneath it.
                    hostlists.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                    objVMNode.Items.Clear()
                    For Each drVM As String In dtVMTable

                        Dim pnlElement As New StackPanel()
                        pnlElement.Orientation = Orientation.Horizontal
                        pnlElement.Height = 15
                        pnlElement.Width = 150

                        Dim nameLabel As New TextBlock()
                        Dim bi3 As New System.Windows.Media.Imaging.BitmapImage()

                        bi3.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                        Dim imgTreeview As New Image()
                        imgTreeview.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        imgTreeview.Height = 15
                        pnlElement.Children.Add(imgTreeview)

                        nameLabel.Text = drVM
                        pnlElement.Children.Add(nameLabel)

                        ' tvStack is an empty child that makes the node show an expander arrow
                        ' before it has real children; the Tag "Domain" marks the node's kind, as
                        ' "HOST", "VM" and "NoVM" do elsewhere.
                        tvItem = New TreeviewItem()
                        tvStack = New TreeviewItem()
                        tvItem.Header = pnlElement
                        tvItem.Visibility = Visibility.Visible
                        tvItem.Tag = "Domain"
                        tvItem.Items.Add(tvStack)
                        tvItem.Margin = New Thickness(4)
                        objVMNode.Items.Add(tvItem)
                        pnlElement = Nothing
                    Next
                    Exit Sub
                End If
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.ADConnectionManager.EnumerationModeType.Forest Then
                If lstDomains.Count <> 0 Then

                    hostlists.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                    objVMNode.Items.Clear()
                    For Each xPair As KeyValuePair(Of String, Boolean) In lstDomains


                        ' The Boolean picks the node style: True gives a checkbox node tagged
                        ' "HOST" whose Content and Tag are the key, False gives the same
                        ' icon-and-label node as Domain mode; for example {"a": True, "b": False}
                        ' yields checkbox node "a" and domain node "b".
                        blnCheck = xPair.Value
                        Dim pnlElement As New StackPanel()
                        If blnCheck = True Then
                            Dim chk As New CheckBox
                            AddHandler chk.Checked, AddressOf Host_Checked
                            AddHandler chk.Unchecked, AddressOf Host_Unchecked
                            chk.Height = 15
                            chk.Content = xPair.Key
                            chk.Margin = New Thickness(5, 0, 0, 0)
                            ' FillVMTree copies this key into each VM checkbox's Tag, and the VM
                            ' handlers read it back from this header.
                            chk.Tag = xPair.Key
                            pnlElement.Children.Add(chk)
                            tvItem = New TreeviewItem()
                            tvStack = New TreeviewItem()

                            tvItem.Header = pnlElement
                            tvItem.Tag = "HOST"
                            tvItem.Items.Add(tvStack)
                            tvItem.Margin = New Thickness(4)
                            objVMNode.Items.Add(tvItem)

                        Else
                            pnlElement.Orientation = Orientation.Horizontal
                            pnlElement.Height = 15
                            pnlElement.Width = 150

                            Dim nameLabel As New TextBlock()
                            Dim bi3 As New System.Windows.Media.Imaging.BitmapImage()

                            bi3.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                            Dim imgTreeview As New Image()
                            imgTreeview.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            imgTreeview.Height = 15
                            pnlElement.Children.Add(imgTreeview)

                            nameLabel.Text = xPair.Key
                            pnlElement.Children.Add(nameLabel)

                            tvItem = New TreeviewItem()
                            tvStack = New TreeviewItem()
                            tvItem.Header = pnlElement
                            tvItem.Visibility = Visibility.Visible
                            tvItem.Tag = "Domain"
                            tvItem.Items.Add(tvStack)
                            tvItem.Margin = New Thickness(4)
                            objVMNode.Items.Add(tvItem)

                        End If
                        pnlElement = Nothing
                    Next xPair
                End If
            End If

        Catch Exp As Exception
            ' Failures are logged and not rethrown, so a partly built tree stays as it is.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Exp.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try

    End Sub

    ''' <summary>
    ''' Adds one checkbox node tagged "VM" per non-blank name under tvItem, or a single "NoVM"
    ''' placeholder when the list is empty; blnwithParsing ticks every VM, otherwise only names
    ''' found in VMlist are ticked. A list holding only blank names adds nothing.
    ''' </summary>
    Private Sub FillVMTree(ByVal tvItem As TreeViewItem, ByVal lstvmwithdomain As List(Of String), Optional ByVal blnwithParsing As Boolean = False)

        Dim tvVMItem As New TreeviewItem()
        Dim Stacked As New StackPanel
        Dim HeaderStacked As New StackPanel
        Try

            If lstvmwithdomain.Count > 0 Then
                For Each xvm As String In lstvmwithdomain
                    If Not String.IsNullOrWhiteSpace(xvm) Then
                        Stacked = New StackPanel()
                        Stacked.Orientation = Orientation.Horizontal
                        Dim vmCheck As New CheckBox
                        AddHandler vmCheck.Checked, AddressOf VMCheckbox_Checked
                        AddHandler vmCheck.Unchecked, AddressOf VMCheckbox_Unchecked
                        vmCheck.Height = 15
                        vmCheck.Content = xvm
                        vmCheck.Margin = New Thickness(5, 0, 0, 0)

                        ' tvItem's Header must be a StackPanel; the VM checkbox's Tag takes the
                        ' Content of the last CheckBox in that header, so under a host node it
                        ' holds the host key and under a domain-style node it stays Nothing.
                        HeaderStacked = DirectCast(tvItem.Header, StackPanel)

                        For Each sChild As Object In HeaderStacked.Children


                            Dim OType As String = sChild.GetType().ToString()
                            If sChild.GetType().ToString() = "System.Windows.Controls.CheckBox" Then

                                vmCheck.Tag = DirectCast(sChild, System.Windows.Controls.CheckBox).Content

                            End If
                        Next

                        Stacked.Children.Add(vmCheck)
                        tvVMItem = New TreeviewItem()

                        tvVMItem.Header = Stacked
                        tvVMItem.Tag = "VM"

                        tvVMItem.Margin = New Thickness(4)
                        ' The node is attached before IsChecked is set because setting it raises
                        ' Checked, and VMCheckbox_Checked walks Parent links from the checkbox up
                        ' to tvItem; in the other order that chain would stop at an unattached
                        ' node.
                        tvItem.Items.Add(tvVMItem)

                        If blnwithParsing Then
                            vmCheck.IsChecked = True
                        Else
                            If VMlist.Contains(xvm) Then
                                vmCheck.IsChecked = True
                            End If
                        End If


                    End If


                Next
            Else

                Stacked = New StackPanel()
                Stacked.Orientation = Orientation.Horizontal
                Dim nameLabel As New TextBlock()

                Dim imgRoot As New Image()
                imgRoot.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgRoot.Height = 15
                Stacked.Children.Add(imgRoot)
                nameLabel.Text = "No VM found"
                Stacked.Children.Add(nameLabel)


                tvVMItem = New TreeviewItem()
                tvVMItem.Header = Stacked
                tvVMItem.Tag = "NoVM"
                tvVMItem.Margin = New Thickness(4)

                tvItem.Items.Add(tvVMItem)
                VMNode.IsExpanded = True
            End If


        Catch Exp As Exception
            ' Any failure is swallowed, and items added before it stay in tvItem.
            tvVMItem = Nothing
            Stacked = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' On a tick, records the VM in Hostlist (VM name to its own Tag) and the host in HostsDomain
    ''' (that Tag to the Tag of the checkbox in the owning node's header), keeping the first value
    ''' for an existing key. Under a host node built by FillVMTree both come from the same key, so
    ''' VM "vm1" under host "h1" stores vm1→h1 and h1→h1.
    ''' </summary>
    Private Sub VMCheckbox_Checked(ByVal sender As [Object], ByVal e As RoutedEventArgs)
        Dim selectedCheckBox As New CheckBox()
        Dim parentItem As New StackPanel()
        Dim headerItem As New StackPanel()
        Dim stTag As String = String.Empty
        Dim stDomainTag As String = String.Empty

        selectedCheckBox = DirectCast(e.OriginalSource, CheckBox)

        parentItem = DirectCast(selectedCheckBox.Parent, StackPanel)

        For Each child As [Object] In parentItem.Children
            If child.GetType().ToString() = "System.Windows.Controls.CheckBox" Then
                stTag = child.Tag
            End If
        Next


        ' Late-bound walk from the checkbox to its StackPanel, to the VM TreeViewItem, to the node
        ' it sits under; the layout FillVMTree builds is what makes three Parent steps land on
        ' that node, whose Header panel is read here.
        headerItem = e.OriginalSource.Parent.Parent.Parent.Header

        For Each child As [Object] In headerItem.Children
            Dim type As String = child.GetType().ToString()
            If child.GetType().ToString() = "System.Windows.Controls.CheckBox" Then
                stDomainTag = child.Tag
            End If
        Next

        ' IsChecked is a nullable Boolean, and only a definite True records anything.
        If selectedCheckBox.IsChecked Then

            If Not Hostlist.ContainsKey(selectedCheckBox.Content) Then
                Hostlist.Add(selectedCheckBox.Content, stTag)
            End If
            If Not HostsDomain.ContainsKey(stTag) Then
                HostsDomain.Add(stTag, stDomainTag)
            End If

            Try

                ' Errors from CheckOrUncheckVMs are swallowed, so the Hostlist and HostsDomain
                ' entries added above stay in place.
                CheckOrUncheckVMs(e.OriginalSource.Parent.Parent.Parent, False, True)
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' On an untick, removes the VM's Hostlist entry by its Content and then calls
    ''' CheckOrUncheckVMs with the same arguments as the tick handler; the host's HostsDomain entry
    ''' is left in place.
    ''' </summary>
    Private Sub VMCheckbox_Unchecked(ByVal sender As [Object], ByVal e As RoutedEventArgs)
        Dim selectedCheckBox As New CheckBox()
        Dim hostName As [Object]
        Dim parentItem As New StackPanel()
        Dim headerItem As New StackPanel()
        Dim stTag As String = String.Empty
        Dim stDomainTag As String = String.Empty

        selectedCheckBox = DirectCast(e.OriginalSource, CheckBox)

        parentItem = DirectCast(selectedCheckBox.Parent, StackPanel)

        For Each child As [Object] In parentItem.Children
            If child.GetType().ToString() = "System.Windows.Controls.CheckBox" Then
                stTag = child.Tag
            End If
        Next


        headerItem = e.OriginalSource.Parent.Parent.Parent.Header
        hostName = e.OriginalSource.Parent.Parent.Parent

        For Each child As [Object] In headerItem.Children
            Dim type As String = child.GetType().ToString()
            If child.GetType().ToString() = "System.Windows.Controls.CheckBox" Then
                stDomainTag = child.Tag
            End If
        Next


        ' Only a definite False removes anything; a VM name absent from Hostlist is ignored.
        If selectedCheckBox.IsChecked = False Then

            If Hostlist.ContainsKey(selectedCheckBox.Content) Then
                Hostlist.Remove(selectedCheckBox.Content)

            End If

            Try

                CheckOrUncheckVMs(e.OriginalSource.Parent.Parent.Parent, False, True)
            Catch ex As Exception

            End Try

        End If
    End Sub


End Class
