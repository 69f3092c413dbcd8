' Code-behind for a WPF control that lists CounterReport items in lstbox and lets the user reorder
' them by drag and drop, pick a chart type, and resize a chart canvas with a thumb. A left press
' records the start point and the pressed item; PreviewMouseMove starts a drag once movement
' passes the system thresholds, and the drop handler finds both indices and calls Move to reorder
' the bound collection. Thumb drags resize the canvas held in the thumb's Tag, and on completion
' that size is copied onto matching counters in a host or VM list chosen by the parent tab's
' header. Move disables pnlChart, and a list selection change re-enables it after syncing
' SelectedCbItem to the selected counter's chart flags. Most methods catch exceptions and pass
' them to WriteToLog.
Imports Hyper_V_Suite_Common
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Pelvera.Management.Performance
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class JobPanelLiveMonitor

    ''' <summary>
    ''' Window-relative point of the last left press on an item; PreviewMouseMove measures drag
    ''' distance from it, so both use GetPosition(Nothing) for the same frame of reference.
    ''' </summary>
    Private startPoint As Point
    Public lb_item = Nothing
    ''' <summary>
    ''' Item under the last left press; onDragCompleted reads its Content to learn which counter a
    ''' resize applies to, so a press on an item must come before a thumb resize.
    ''' </summary>
    Private drgStartitem As ListBoxItem
    Private rightClick As ListBoxItem

    ''' <summary>
    ''' Registered as dependency properties so the collections can be bound in XAML; the wrappers
    ''' below only call GetValue/SetValue because WPF bindings bypass them.
    ''' </summary>
    Public Shared ReadOnly _tempVMList As DependencyProperty = DependencyProperty.Register("TempVMList", GetType(ObservableCollection(Of CounterReport)), GetType(JobPanelLiveMonitor))
    Public Shared ReadOnly _vmList As DependencyProperty = DependencyProperty.Register("VMList", GetType(ObservableCollection(Of CounterReport)), GetType(JobPanelLiveMonitor))

    Public Property TempVMList() As ObservableCollection(Of CounterReport)
        Get
            Return CType(GetValue(_tempVMList), ObservableCollection(Of CounterReport))
        End Get
        Set(ByVal value As ObservableCollection(Of CounterReport))
            SetValue(_tempVMList, value)
        End Set
    End Property

    Public Property VMList() As ObservableCollection(Of CounterReport)
        Get
            Return CType(GetValue(_vmList), ObservableCollection(Of CounterReport))
        End Get
        Set(ByVal value As ObservableCollection(Of CounterReport))
            SetValue(_vmList, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Climbs the visual tree one parent at a time until it meets an ancestor of the requested
    ''' type, returning Nothing at the root; the starting element itself is never tested. The type
    ''' parameter named CounterReport is a generic placeholder here. Example: from a TextBlock
    ''' inside an item template, asking for ListBoxItem returns the enclosing ListBoxItem.
    ''' </summary>
    Private Function FindVisualParent(Of CounterReport As DependencyObject)(ByVal child As DependencyObject) As CounterReport
        Try
            Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
            If parentObject Is Nothing Then Return Nothing

            Dim parent As CounterReport = TryCast(parentObject, CounterReport)
            If parent IsNot Nothing Then
                Return parent
            Else
                Return FindVisualParent(Of CounterReport)(parentObject)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "FindVisualParent")
        End Try
    End Function

    Private Sub ListBox_PreviewMouseMove(sender As Object, e As Input.MouseEventArgs)
        Try
            ' Moves starting on the element named myThumb belong to the resize thumb, so they must
            ' not begin a reorder drag.
            If Not String.Equals(e.OriginalSource.Name.ToString(), "myThumb", StringComparison.InvariantCultureIgnoreCase) Then
                Dim currentPoint As Point = e.GetPosition(Nothing)
                Dim diff As Vector = startPoint - currentPoint

                If (e.LeftButton = MouseButtonState.Pressed) Then
                    ' The drag begins only after the pointer passes the system minimum drag
                    ' distance on either axis; if that distance were 4, a 3-pixel jitter stays a
                    ' click while a 5-pixel move starts a drag.
                    If (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance _
                        OrElse Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then
                        Dim lbox As ListBox = TryCast(sender, ListBox)
                        Dim lboxItem As ListBoxItem = FindVisualParent(Of ListBoxItem)(e.OriginalSource)
                        If lboxItem IsNot Nothing Then
                            ' The payload is the item's DataContext, which ListBoxItem_Drop reads
                            ' back by its CounterReport type.
                            DragDrop.DoDragDrop(lboxItem, lboxItem.DataContext, DragDropEffects.Move)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "ListBox_PreviewMouseMove")
        End Try
    End Sub

    Private Sub ListBoxItem_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        Try

            startPoint = e.GetPosition(Nothing)
            SelectedTabItem = Parent
            drgStartitem = sender

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "ListBoxItem_PreviewMouseLeftButtonDown")
        End Try
    End Sub
    Private Sub ListBoxItem_PreviewMouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            rightClick = sender
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "ListBoxItem_PreviewMouseRightButtonDown")
        End Try
    End Sub

    Private Sub ListBoxItem_Drop(sender As Object, e As DragEventArgs)
        Try

            If TypeOf sender Is ListBoxItem Then
                ' Source counter comes from the payload, target from the item dropped on; both
                ' must be CounterReport instances or nothing moves.
                Dim counter = TryCast(e.Data.GetData(GetType(CounterReport)), CounterReport)
                Dim counter2 = TryCast(DirectCast(sender, ListBoxItem).DataContext, CounterReport)
                If Not IsNothing(counter) And Not IsNothing(counter2) Then
                    Dim src As Integer = Me.lstbox.Items().IndexOf(counter)
                    Dim dest As Integer = Me.lstbox.Items().IndexOf(counter2)
                    Move(counter, src, dest)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "ListBoxItem_Drop")
        End Try
    End Sub


    ''' <summary>
    ''' Reorders only when ItemsSource is an IList(Of CounterReport), inserting a second reference
    ''' before removing the original.
    ''' </summary>
    Private Sub Move(counter As CounterReport, src As Integer, dest As Integer)
        Try
            ' Moving down: inserting after the target leaves the original's index unchanged.
            ' Example: [A,B,C,D] dragging A (0) onto C (2) inserts at 3 giving [A,B,C,A,D], then
            ' removing 0 gives [B,C,A,D], so the item lands just after the target.
            If src < dest Then
                Dim list As IList(Of CounterReport) = TryCast(lstbox.ItemsSource, IList(Of CounterReport))
                If list IsNot Nothing Then
                    list.Insert(dest + 1, counter)
                    list.RemoveAt(src)
                End If

            Else
                ' Moving up or onto itself: inserting at dest shifts the original one place right,
                ' hence removal at src+1. Example: [A,B,C,D] dragging D (3) onto B (1) gives
                ' [A,D,B,C,D], then removing 4 gives [A,D,B,C]; when src equals dest the list ends
                ' unchanged.
                Dim list As IList(Of CounterReport) = TryCast(lstbox.ItemsSource, IList(Of CounterReport))
                If list IsNot Nothing Then
                    Dim index As Integer = src + 1
                    If (list.Count + 1) > index Then
                        list.Insert(dest, counter)
                        list.RemoveAt(index)
                    End If
                End If
            End If
            ' The chart panel stays disabled until DeactivateMode re-enables it on the next
            ' selection change.
            pnlChart.IsEnabled = False
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "Move")
        End Try
    End Sub

    Private Sub ColumnChart_Click(sender As Object, e As RoutedEventArgs)
        Try

            If sender.Header.ToString = "Column Chart" Then
                SelectedCbItem.SelectedIndex = 0
            ElseIf sender.Header.ToString = "Bar Chart" Then
                SelectedCbItem.SelectedIndex = 1
            ElseIf sender.Header.ToString = "Line Chart" Then
                SelectedCbItem.SelectedIndex = 2
            ElseIf sender.Header.ToString = "Data View" Then
                SelectedCbItem.SelectedIndex = 3
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "ColumnChart_Click")
        End Try
    End Sub

    Private Sub ShowPosition(sender As System.Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        Dim xadjust, yAdjust As Double
        Try
            Dim thumb As Primitives.Thumb = sender
            Dim cnv As Canvas = thumb.Tag

            If Not IsNothing(thumb.Tag) Then

                If xadjust >= 0 And yAdjust >= 0 Then
                    ' New size is current size plus the drag delta; e.g. width 200 dragged by +30
                    ' becomes 230.
                    yAdjust = cnv.Height + e.VerticalChange
                    xadjust = cnv.Width + e.HorizontalChange
                    ' Below zero the width becomes 0 and above the control's ActualWidth it
                    ' becomes ActualWidth minus 45; only an in-range width moves the thumb
                    ' horizontally, so the thumb holds still at the limits.
                    If xadjust < 0 Then
                        cnv.Width = 0
                    ElseIf ActualWidth < xadjust Then
                        cnv.Width = ActualWidth - 45
                    Else
                        cnv.Width = xadjust
                        Canvas.SetLeft(thumb, Canvas.GetLeft(thumb) + e.HorizontalChange)
                    End If

                    ' Height has only a lower bound of zero, and the thumb's top follows the
                    ' vertical change in every case.
                    If yAdjust < 0 Then
                        cnv.Height = 0
                    Else
                        cnv.Height = yAdjust
                    End If
                    Canvas.SetTop(thumb, Canvas.GetTop(thumb) + e.VerticalChange)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "ShowPosition")
        End Try
    End Sub

    Private Sub Thumb_DragStarted(sender As Object, e As Primitives.DragStartedEventArgs)
    End Sub

    ''' <summary>
    ''' Copies the final canvas size onto counters matching the pressed item's name and instance, so
    ''' stored sizes follow the resize.
    ''' </summary>
    Private Sub onDragCompleted(sender As System.Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs)
        Dim thumb As Primitives.Thumb = sender
        Dim tempList, item As Object
        Try
            Dim cnv As Canvas = thumb.Tag
            If Not IsNothing(cnv) Then
                Dim selCount As CounterReport = drgStartitem.Content
                Dim tabItem As TabItem = Parent

                ' "Host" is tested first, so a header containing both words uses home.TempList.
                If tabItem.Header.ToString.Contains("Host") Then
                    tempList = home.TempList.Where(Function(counter) counter.CounterName = selCount.CounterName And counter.CounterInstance = selCount.CounterInstance)
                ElseIf tabItem.Header.ToString.Contains("VM") Then
                    tempList = vmHome.TempVMList.Where(Function(counter) counter.CounterName = selCount.CounterName And counter.CounterInstance = selCount.CounterInstance)
                End If

                For Each item In tempList
                    item.Width = cnv.Width
                    item.Height = cnv.Height
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "JobPanelLiveMonitor", "onDragCompleted")
        End Try
    End Sub

    Private Sub DeactivateMode(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            Dim selCounter As CounterReport = lstbox.SelectedItem
            If Not IsNothing(selCounter) Then
                If selCounter.ColumnChecked Then
                    SelectedCbItem.SelectedIndex = 0
                ElseIf selCounter.LineChecked Then
                    SelectedCbItem.SelectedIndex = 2
                ElseIf selCounter.BarChecked Then
                    SelectedCbItem.SelectedIndex = 1
                ElseIf selCounter.DataChecked Or selCounter.DataEnabled = False Then
                    SelectedCbItem.SelectedIndex = 3
                End If
            End If
            ' Runs on every selection change, even with nothing selected, undoing the disable in
            ' Move; exceptions here are discarded without logging.
            pnlChart.IsEnabled = True
        Catch ex As Exception
        End Try
    End Sub

End Class
