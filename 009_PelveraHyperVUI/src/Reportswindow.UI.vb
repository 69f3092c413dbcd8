Imports System.Windows
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Controls

Partial Public Class Reportswindow
    Inherits UserControl

    Partial Friend Class hp
        Public dny As TreeView
        Public dnz As Reportswindow

        Public Sub doa()
            dnz.NodeClicked(True, dnz.ReportDate, dnz.ReportStatus, True, dny)
        End Sub
    End Class

    Friend Class hq
        Public dob As TreeView
        Public doc As Reportswindow

        Public Sub dod()
            doc.ccl(dob)
        End Sub
    End Class

    Friend Class hr
        Public doe As Boolean
        Public dof As TreeViewItem
        Public dog As String
        Public doh As String
        Public doi As String
        Public doj As Reportswindow

        Public Sub dok()
            ' Drops the first child node; RemoveAt(0) throws when the node has no items, so
            ' this must run only while one is present. Once none remain, cdy handles the
            ' emptied node.
            dof.Items.RemoveAt(0)
            If dof.Items.Count = 0 Then
                doj.cdy(dof)
            End If
        End Sub

        Friend Class hs
            Public dol As String
            Public dom As Reportswindow.hr

            ''' <summary>
            ''' Copies only dol and leaves dom as Nothing. A null source leaves both fields
            ''' empty.
            ''' </summary>
            Public Sub New(ByVal other As Reportswindow.hr.hs)
                If other IsNot Nothing Then
                    dol = other.dol
                End If
            End Sub
        End Class
    End Class

    Friend Class ht
        Public doo As Boolean
        Public dop As TreeViewItem
        Public doq As String
        Public dor As Reportswindow

        Public Sub dos()
            dor.AddNodesForAD(dop, doq, doo)
        End Sub
    End Class

    Friend Class hu
        Public dot As List(Of String)
        Public dou As String
        Public dov As Reportswindow

        Public Sub dow()
            ' The host name appears in quotes, e.g. Collecting VM list for 'H1' Host...
            dov.objStatusUpdater.OnProcessStatusUpdate("Collecting VM list for '" & dou & "' Host...")
        End Sub

        Public Sub dox()
            dov.ccv(dov.bzk, dot)
        End Sub
    End Class

    Friend Class hx
        Public doz As String
        Public dpa As String

        Public Function dpb(ByVal p As DataRow) As Boolean
            ' And evaluates both sides for every row, so the doz column is read even for rows
            ' of other hosts. A row passes only when its host equals dpa and its doz value is
            ' not null.
            Return p.Field(Of String)("Host Name") = dpa And p.Field(Of Double?)(doz).HasValue
        End Function

        Public Function dpc(ByVal p As DataRow) As Object
            ' Field(Of Double) fails on a null value, so apply this only to rows accepted by
            ' dpb.
            Return New With {.VMName = p.Field(Of String)("VM Name"), .CompareField = p.Field(Of Double)(doz)}
        End Function
    End Class

    Friend Class hy
        Public dpd As TreeView
        Public dpe As Reportswindow

        Public Sub dpf()
            dpe.q0fPZ(dpd)
        End Sub
    End Class

    Friend Class hz
        Public dpg As Dictionary(Of String, Boolean)
        Public dph As List(Of String)
        Public dpi As Reportswindow

        Public Sub dpj()
            mGlob.GetDomainsForBrowserService(dph, "computers", False)
        End Sub

        ''' <summary>
        ''' The Task argument is ignored, so dpl runs the same way whatever the task's outcome.
        ''' </summary>
        Public Sub dpk(ByVal a0 As Task)
            dpl()
        End Sub

        Public Sub dpl()
            ADConnectionManager.EnumerationMode = 0
            ' BeginInvoke queues the control changes on the dispatcher thread, since WPF
            ' elements may only be touched there, and returns without waiting.
            dpi.Dispatcher.BeginInvoke(New Action(AddressOf dpm))
        End Sub

        Public Sub dpm()
            ' Differs from dpq only here: eqf stays collapsed in mode 0 and is shown in mode
            ' 1.
            dpi.eqf.Visibility = Visibility.Collapsed
            dpi.cds(dph, dpg)
            dpi.eqs.Visibility = Visibility.Visible
            dpi.eqr.Visibility = Visibility.Collapsed
        End Sub

        Public Sub dpn()
            mGlob.GetDomainsAD(dpg, "computers", False)
        End Sub

        Public Sub dpo(ByVal a0 As Task)
            dpp()
        End Sub

        Public Sub dpp()
            ADConnectionManager.EnumerationMode = 1
            dpi.Dispatcher.BeginInvoke(New Action(AddressOf dpq))
        End Sub

        Public Sub dpq()
            dpi.eqf.Visibility = Visibility.Visible
            dpi.cds(dph, dpg)
            dpi.eqs.Visibility = Visibility.Visible
            dpi.eqr.Visibility = Visibility.Collapsed
        End Sub
    End Class

    Friend Class ia
        Public dpr As TextBlock
        Public dps As TreeViewItem
        Public dpt As SmallLoading
        Public dpu As TreeViewItem
        Public dpv As StackPanel
        Public dpw As String

        ''' <summary>
        ''' Adds a child to dps whose header shows the loading indicator, then the text naming
        ''' dpw, side by side.
        ''' </summary>
        Public Sub dpx()
            dpr = New TextBlock()
            dpt = New SmallLoading()
            dpv = New StackPanel()
            dpu = New TreeViewItem()
            dpv.Orientation = Orientation.Horizontal
            dpr.Text = "Collecting Host list for " & dpw
            dpv.Children.Add(dpt)
            dpv.Children.Add(dpr)
            dpu.Header = dpv
            dps.Items.Add(dpu)
        End Sub
    End Class

    Friend Class ib
        Public dpy As TextBlock
        Public dpz As TreeViewItem
        Public dqa As SmallLoading
        Public dqb As TreeViewItem
        Public dqc As StackPanel
        Public dqd As String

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
            dqo.ccn(dql, dqo.bzk, dqn, dqm, dqk)
        End Sub
    End Class

    Friend Class ie
        Public dqq As Dictionary(Of String, Boolean)
        Public dqr As List(Of String)
        Public dqs As String
        Public dqt As Reportswindow

        Public Sub dqu()
            dqt.cds(dqr, dqq)
            dqt.si8aU.IsEnabled = True
            dqt.epn.IsEnabled = True
            dqt.eqb.IsChecked = True
            dqt.LECeE.Clear()
            ' Prefills the current process user in the form Domain\User.
            dqt.wd031Z.Text = Environment.UserDomainName & "\" & Environment.UserName
            dqt.AJgGN.Clear()
            dqt.eql.IsChecked = True
            dqt.eqi.IsChecked = True
            ' With StaysOpen False, eqg closes on its own when focus moves outside it.
            dqt.eqg.IsOpen = False
            dqt.eqg.StaysOpen = False
            dqt.eqn.Visibility = Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' Shows message dqs in place of eqn and re-enables si8aU; dqw does exactly the same.
        ''' </summary>
        Public Sub dqv()
            dqt.eqn.Visibility = Visibility.Collapsed
            dqt.eqm.Visibility = Visibility.Visible
            dqt.eqm.Content = dqs
            dqt.si8aU.IsEnabled = True
        End Sub

        Public Sub dqw()
            dqt.eqn.Visibility = Visibility.Collapsed
            dqt.eqm.Visibility = Visibility.Visible
            dqt.eqm.Content = dqs
            dqt.si8aU.IsEnabled = True
        End Sub
    End Class

End Class
