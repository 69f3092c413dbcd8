' Code-behind for a WPF user control that shows counter reports and virtual machines in list boxes
' on the tabs of tabLivePerformance. The constructor gives home a fresh TempList. ShowListbox
' binds the selected tab's list box either to that list or to a per-host VM list filtered from
' vmHome.VMList, then hands the list box and grid to ValidateListBoxItems. The refresh button
' shows or hides items of the same TempList by instance.
Imports Hyper_V_Suite_Common
Imports SELLETO_Hyper_V.Controls
Imports Pelvera.Hyper_V.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Partial Public Class MointorReport
    Inherits System.Windows.Controls.UserControl

    Dim CounsolidatedReport As Boolean = False
    Dim UpdateTimer As Integer = 5
    Public lstSelectedVM As New List(Of String)
    Public lstVM As New List(Of String)
    Public lstCounter As New List(Of String)
    Dim actual As Double

    Private Sub ShowListbox(ByVal tabitem As TabItem, isShow As Boolean)
        Dim lb As ListBox
        Dim mygrid As Grid
        Dim str As String = ""
        Try
            If isShow = True Then
                ' The content chain is late bound, so a tab without these members throws into the
                ' Catch below. Children match only by exact full type name, so subclasses of
                ' ListBox or Grid are skipped, and if several match, the last one found is used.
                For Each itemx As Object In tabLivePerformance.SelectedItem.content.content.children
                    If itemx.GetType().ToString() = "System.Windows.Controls.ListBox" Then
                        lb = itemx
                        lb.ItemsSource = home.TempList
                        lb.SelectedIndex = 0
                    End If
                    If itemx.GetType().ToString() = "System.Windows.Controls.Grid" Then
                        mygrid = itemx
                    End If
                Next
                ValidateListBoxItems(lb, mygrid)
            Else
                For Each itemx As Object In tabLivePerformance.SelectedItem.content.content.children
                    If itemx.GetType().ToString() = "System.Windows.Controls.ListBox" Then
                        lb = itemx
                        ' Only VMs whose HostVMName equals the header of the tab passed in are
                        ' kept, while the list box and grid still come from the selected tab.
                        Dim result = vmHome.VMList.Where(Function(state) state.HostVMName = tabitem.Header)
                        ' Clearing first keeps VMs of the previously shown host out of the list.
                        vmHome.TempVMList.Clear()
                        For Each item As Object In result
                            vmHome.TempVMList.Add(item)
                        Next
                        lb.ItemsSource = vmHome.TempVMList
                        lb.SelectedIndex = 0
                    End If
                    If itemx.GetType().ToString() = "System.Windows.Controls.Grid" Then
                        mygrid = itemx
                    End If
                Next
                ValidateListBoxItems(lb, mygrid)
            End If
        Catch ex As Exception
            ' A failure is logged with the error number and message, and the method ends without
            ' validating.
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "FillCountertIntoTabControlListView")
        End Try
    End Sub

    ''' <summary>
    ''' Each new control replaces home.TempList with an empty collection, so reports an earlier
    ''' instance put there are no longer reached through it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        home.TempList = New ObservableCollection(Of CounterReport)
    End Sub

    Private Sub btnRefreshInstance_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshInstance.Click
        Dim objInstanceS As List(Of Hyper_V_Suite_Common.CounterInstance)
        Dim CounterCategory As String = ""
        objInstanceS = New List(Of CounterInstance)
        ' Any exception is swallowed, leaving the visibilities already set in place.
        Try
            ' Only instances whose chkSelected compares as True or False are processed, and
            ' reports of any others keep their current visibility.
            objInstanceS = (From Instance In objInstance
                          Where (Instance.chkSelected = "True" Or Instance.chkSelected = "False")).ToList

            For Each ins As CounterInstance In objInstanceS
                ' The reports of this instance, matched by name without regard to case, are shown
                ' when it is ticked and collapsed when it is not.
                Dim ReportLists = From state In home.TempList
                                  Where String.Equals(state.InstanceName, ins.InstanceName, StringComparison.InvariantCultureIgnoreCase)
                For Each item As Object In ReportLists
                    ' A report whose instance ISEmpty reports as empty stays visible even when
                    ' unticked.
                    If ins.chkSelected = True Or ISEmpty(ins.InstanceName) Then
                        item.ListBoxItemVisibility = "Visible"
                    Else
                        item.ListBoxItemVisibility = "Collapsed"
                    End If
                Next
            Next

            objInstanceS.Clear()
            objInstanceS = Nothing
        Catch ex As Exception

        End Try
    End Sub

End Class
