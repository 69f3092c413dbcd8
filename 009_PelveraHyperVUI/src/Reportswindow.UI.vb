' Nested helper classes for the Reportswindow control. Each holds the values a later call needs as
' public fields and offers parameterless methods, so a method can be passed as an Action or used
' as a Task continuation. Most methods hand their fields to an Owner method or change Owner's
' controls. DomainListState loads domains through mGlob, sets ADConnectionManager.EnumerationMode,
' and queues the UI refresh on Owner's Dispatcher. HostColumnFilter supplies a row filter and a
' projection for DataRow queries. The caller must fill the fields before calling a method, because
' a Nothing Owner or node throws NullReferenceException.
Imports System.Windows
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Controls

Partial Public Class Reportswindow
    Inherits UserControl

    Partial Friend Class NodeClickState
        Public Tree As TreeView
        Public Owner As Reportswindow

        ''' <summary>
        ''' ReportDate and ReportStatus are read from Owner when ClickNode runs, not when the object
        ''' is filled, so later changes to them are picked up.
        ''' </summary>
        Public Sub ClickNode()
            Owner.NodeClicked(True, Owner.ReportDate, Owner.ReportStatus, True, Tree)
        End Sub
    End Class

    Friend Class hq
        Public dob As TreeView
        Public doc As Reportswindow

        Public Sub dod()
            ' Passes the captured TreeView to doc.ccl.
            doc.ccl(dob)
        End Sub
    End Class

    Friend Class ChildNodeState
        Public doe As Boolean
        Public Node As TreeViewItem
        Public dog As String
        Public doh As String
        Public doi As String
        Public Owner As Reportswindow

        ''' <summary>
        ''' RemoveAt(0) throws ArgumentOutOfRangeException if Node has no items. cdy runs only when
        ''' this removal leaves Node empty, for example going from one child to none.
        ''' </summary>
        Public Sub RemoveFirstChild()
            Node.Items.RemoveAt(0)
            If Node.Items.Count = 0 Then
                Owner.cdy(Node)
            End If
        End Sub

        Friend Class hs
            Public dol As String
            Public dom As Reportswindow.ChildNodeState

            ''' <summary>
            ''' Copies dol only, so dom is left Nothing. When other is Nothing, both fields stay
            ''' Nothing.
            ''' </summary>
            Public Sub New(ByVal other As Reportswindow.ChildNodeState.hs)
                If other IsNot Nothing Then
                    dol = other.dol
                End If
            End Sub
        End Class
    End Class

    Friend Class ADNodeState
        Public LocalCredential As Boolean
        Public Node As TreeViewItem
        Public DomainName As String
        Public Owner As Reportswindow

        Public Sub AddNodes()
            Owner.AddNodesForAD(Node, DomainName, LocalCredential)
        End Sub
    End Class

    Friend Class VMListState
        Public VMNames As List(Of String)
        Public HostName As String
        Public Owner As Reportswindow

        Public Sub ShowCollectingStatus()
            ' With HostName "HV01", this reports "Collecting VM list for 'HV01' Host...".
            Owner.objStatusUpdater.OnProcessStatusUpdate("Collecting VM list for '" & HostName & "' Host...")
        End Sub

        Public Sub AddVMNodes()
            ' Uses Owner.ExpandedNode as it stands at call time, not a node stored in this object.
            Owner.ccv(Owner.ExpandedNode, VMNames)
        End Sub
    End Class

    ''' <summary>
    ''' The rows need a string "Host Name" column, a string "VM Name" column, and a Double column
    ''' named by ColumnName.
    ''' </summary>
    Friend Class HostColumnFilter
        Public ColumnName As String
        Public HostName As String

        Public Function HasValueForHost(ByVal p As DataRow) As Boolean
            ' And evaluates both sides for every row, so the ColumnName column is read even for rows
            ' of other hosts. A row passes only when its host equals HostName and its ColumnName value is
            ' not null.
            Return p.Field(Of String)("Host Name") = HostName And p.Field(Of Double?)(ColumnName).HasValue
        End Function

        Public Function ToVMValue(ByVal p As DataRow) As Object
            ' Field(Of Double) fails on a null value, so apply this only to rows accepted by
            ' HasValueForHost.
            Return New With {.VMName = p.Field(Of String)("VM Name"), .CompareField = p.Field(Of Double)(ColumnName)}
        End Function
    End Class

    Friend Class hy
        Public dpd As TreeView
        Public dpe As Reportswindow

        Public Sub dpf()
            ' Passes the captured TreeView to dpe.q0fPZ.
            dpe.q0fPZ(dpd)
        End Sub
    End Class

    Friend Class DomainListState
        Public ADDomains As Dictionary(Of String, Boolean)
        Public BrowserDomains As List(Of String)
        Public Owner As Reportswindow

        ''' <summary>
        ''' Fills BrowserDomains in place. Its completion handler takes a Task, which suits it to
        ''' run as a task followed by OnBrowserServiceDomainsLoaded.
        ''' </summary>
        Public Sub LoadBrowserServiceDomains()
            mGlob.GetDomainsForBrowserService(BrowserDomains, "computers", False)
        End Sub

        ''' <summary>
        ''' The Task argument is ignored, so SetBrowserServiceMode runs the same way whatever the task's outcome.
        ''' </summary>
        Public Sub OnBrowserServiceDomainsLoaded(ByVal a0 As Task)
            SetBrowserServiceMode()
        End Sub

        Public Sub SetBrowserServiceMode()
            ' The mode is set first. BeginInvoke only queues the UI update and does not wait, so
            ' the controls change later on the dispatcher thread.
            ADConnectionManager.EnumerationMode = 0
            Owner.Dispatcher.BeginInvoke(New Action(AddressOf ShowBrowserServiceDomains))
        End Sub

        Public Sub ShowBrowserServiceDomains()
            ' Differs from ShowADDomains only here: eqf stays collapsed in mode 0 and is shown in mode
            ' 1.
            Owner.eqf.Visibility = Visibility.Collapsed
            ' cds receives both collections in either mode, so the list that was not loaded is
            ' still passed.
            Owner.cds(BrowserDomains, ADDomains)
            Owner.eqs.Visibility = Visibility.Visible
            Owner.eqr.Visibility = Visibility.Collapsed
        End Sub

        Public Sub LoadADDomains()
            ' Fills ADDomains in place. OnADDomainsLoaded then switches to mode 1.
            mGlob.GetDomainsAD(ADDomains, "computers", False)
        End Sub

        Public Sub OnADDomainsLoaded(ByVal a0 As Task)
            SetADMode()
        End Sub

        Public Sub SetADMode()
            ADConnectionManager.EnumerationMode = 1
            Owner.Dispatcher.BeginInvoke(New Action(AddressOf ShowADDomains))
        End Sub

        Public Sub ShowADDomains()
            Owner.eqf.Visibility = Visibility.Visible
            Owner.cds(BrowserDomains, ADDomains)
            Owner.eqs.Visibility = Visibility.Visible
            Owner.eqr.Visibility = Visibility.Collapsed
        End Sub
    End Class

    Friend Class LoadingNodeState
        Public StatusText As TextBlock
        Public ParentNode As TreeViewItem
        Public Loading As SmallLoading
        Public LoadingNode As TreeViewItem
        Public HeaderPanel As StackPanel
        Public DomainName As String

        ''' <summary>
        ''' Adds a child to ParentNode whose header shows the loading indicator, then the text naming
        ''' DomainName, side by side.
        ''' </summary>
        Public Sub AddLoadingNode()
            ' The new controls stay in this object's fields after the call. Adding to
            ' ParentNode.Items has to happen on the thread that owns ParentNode.
            StatusText = New TextBlock()
            Loading = New SmallLoading()
            HeaderPanel = New StackPanel()
            LoadingNode = New TreeViewItem()
            HeaderPanel.Orientation = Orientation.Horizontal
            StatusText.Text = "Collecting Host list for " & DomainName
            HeaderPanel.Children.Add(Loading)
            HeaderPanel.Children.Add(StatusText)
            LoadingNode.Header = HeaderPanel
            ParentNode.Items.Add(LoadingNode)
        End Sub
    End Class

    Friend Class ib
        Public dpy As TextBlock
        Public dpz As TreeViewItem
        Public dqa As SmallLoading
        Public dqb As TreeViewItem
        Public dqc As StackPanel
        Public dqd As String

        ''' <summary>
        ''' Builds the same indicator-plus-text header as AddLoadingNode, using this class's own
        ''' fields.
        ''' </summary>
        Public Sub dqe()
            dpy = New TextBlock()
            dqa = New SmallLoading()
            dqc = New StackPanel()
            dqb = New TreeViewItem()
            dqc.Orientation = Orientation.Horizontal
            dpy.Text = "Collecting Host list for " & dqd
            dqc.Children.Add(dqa)
            dqc.Children.Add(dpy)
            dqb.Header = dqc
            dpz.Items.Add(dqb)
        End Sub
    End Class

    Friend Class ic
        Public dqf As TreeViewItem
        Public dqg As String
        Public dqh As Reportswindow

        ''' <summary>
        ''' dqi and dqj pass the same node and string to cdw and cdx respectively.
        ''' </summary>
        Public Sub dqi()
            dqh.cdw(dqf, dqg)
        End Sub

        Public Sub dqj()
            dqh.cdx(dqf, dqg)
        End Sub
    End Class

    Friend Class id
        Public dqk As Boolean
        Public dql As String
        Public dqm As String
        Public dqn As String
        Public dqo As Reportswindow

        Public Sub dqp()
            ' The argument order is dql, then Owner's current ExpandedNode, then dqn before dqm,
            ' then dqk.
            dqo.ccn(dql, dqo.ExpandedNode, dqn, dqm, dqk)
        End Sub
    End Class

    Friend Class ie
        Public dqq As Dictionary(Of String, Boolean)
        Public dqr As List(Of String)
        Public dqs As String
        Public dqt As Reportswindow

        ''' <summary>
        ''' Refreshes the domain display with cds and resets the form: it enables si8aU and epn,
        ''' sets the three check states, and clears the two fields. It also closes eqg so it no
        ''' longer stays open, and hides eqn.
        ''' </summary>
        Public Sub dqu()
            dqt.cds(dqr, dqq)
            dqt.si8aU.IsEnabled = True
            dqt.epn.IsEnabled = True
            dqt.eqb.IsChecked = True
            dqt.LECeE.Clear()
            ' Fills in the current Windows account, for example domain "CORP" and user "admin"
            ' give "CORP\admin".
            dqt.wd031Z.Text = Environment.UserDomainName & "\" & Environment.UserName
            dqt.AJgGN.Clear()
            dqt.eql.IsChecked = True
            dqt.eqi.IsChecked = True
            dqt.eqg.IsOpen = False
            dqt.eqg.StaysOpen = False
            dqt.eqn.Visibility = Visibility.Collapsed
        End Sub

        Public Sub dqv()
            ' Hides eqn, shows eqm with the dqs text, and re-enables si8aU.
            dqt.eqn.Visibility = Visibility.Collapsed
            dqt.eqm.Visibility = Visibility.Visible
            dqt.eqm.Content = dqs
            dqt.si8aU.IsEnabled = True
        End Sub

        Public Sub dqw()
            ' Performs the same steps as dqv.
            dqt.eqn.Visibility = Visibility.Collapsed
            dqt.eqm.Visibility = Visibility.Visible
            dqt.eqm.Content = dqs
            dqt.si8aU.IsEnabled = True
        End Sub
    End Class

End Class
