' Nested helper classes hold per-counter state for the live performance view of MointorReport and
' publish chart data into the shared report lists on mGloblive.vmHome. Storage and memory counter
' states hold one sample and a reference to the owning control. Their nested chart-state classes
' either build a new CounterReport and add it to VMList, and also to TempVMList when the selected
' tab's Tag equals the host/VM name, or find existing reports and point their CounterData at the
' chart's queue. An update finds nothing to change until a matching add has run. The filter
' classes hold host, counter and instance values that act as predicates over PerfCounter.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Threading
Partial Public Class MointorReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' One storage counter sample, keyed by host/VM name, counter name and instance. Owner lets the
    ''' nested chart state read the control's tabLivePerformance.
    ''' </summary>
    Friend Class StorageCounterState
        Public CounterName As String
        Public CounterValue As Double
        Public InstanceName As String
        Public TimeStamp As Date
        Public HostVMName As String
        Public Owner As MointorReport

        ''' <summary>
        ''' Pairs a chart collection with its counter state. The chart's queue is what gets assigned
        ''' to CounterData on reports.
        ''' </summary>
        Friend Class StorageChartState
            Public Chart As mGloblive.ChartCollection(Of PerfCounter)
            Public CounterState As StorageCounterState

            ''' <summary>
            ''' Never creates reports; it only reassigns CounterData on reports that already match,
            ''' so with no earlier AddStorageChartReport call this does nothing.
            ''' </summary>
            Public Sub UpdateStorageChartData()
                Dim matches As Object
                ' Requires a selected tab with a non-Nothing Tag, because Tag.ToString() is called
                ' on it below.
                Dim selectedTab As TabItem = Me.CounterState.Owner.tabLivePerformance.SelectedItem
                ' Matches on all four keys, with Counter fixed to "Storage", so a memory report
                ' with the same host, name and instance is left untouched.
                matches = From state In mGloblive.vmHome.VMList Where (state.HostVMName = Me.CounterState.HostVMName And state.Counter = ("Storage") And state.CounterName = Me.CounterState.CounterName And state.InstanceName = Me.CounterState.InstanceName)
                For Each item As Object In matches
                    item.CounterData = Me.Chart.queue
                Next
                ' TempVMList is only touched when this host/VM's tab is selected. This mirrors
                ' AddStorageChartReport, which only puts reports there in that case. The
                ' comparison is ordinal and case-sensitive.
                If String.Equals(selectedTab.Tag.ToString(), Me.CounterState.HostVMName) Then
                    Dim tempMatches As Object
                    tempMatches = From state In mGloblive.vmHome.TempVMList Where (state.HostVMName = Me.CounterState.HostVMName And state.Counter = ("Storage") And state.CounterName = Me.CounterState.CounterName And state.InstanceName = Me.CounterState.InstanceName)
                    For Each tempItem As Object In tempMatches
                        tempItem.CounterData = Me.Chart.queue
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Builds a new report on every call with no duplicate check. Calling it twice for the
            ''' same key adds two reports, and UpdateStorageChartData then updates both.
            ''' </summary>
            Public Sub AddStorageChartReport()
                Dim report As CounterReport
                Dim selectedTab As TabItem = Me.CounterState.Owner.tabLivePerformance.SelectedItem
                report = New CounterReport()
                report.HostVMName = Me.CounterState.HostVMName
                report.Counter = ("Storage")
                ' Label example: CounterName "Reads" with InstanceName "disk0" gives
                ' "Reads(disk0)". An instance that ISEmpty accepts gives just "Reads".
                If Not Hyper_V_Suite_Common.mGlob.ISEmpty(Me.CounterState.InstanceName) Then
                    report.CounterInstance = Me.CounterState.CounterName & "(" & Me.CounterState.InstanceName & ")"
                Else
                    report.CounterInstance = Me.CounterState.CounterName
                End If
                report.CounterData = Me.Chart.queue
                report.InstanceName = Me.CounterState.InstanceName
                report.CounterName = Me.CounterState.CounterName
                report.TimeStamp = Me.CounterState.TimeStamp
                report.CounterValue = Me.CounterState.CounterValue
                ' The report starts as a column chart: column is visible and checked, and its
                ' toggle is disabled. Bar, line and data stay enabled so the user can switch away.
                report.BarVisibility = "Collapsed"
                report.ColumnVisibility = "Visible"
                report.LineVisibility = "Collapsed"
                report.DataVisibility = "Collapsed"
                report.ColumnChecked = True
                report.BarChecked = False
                report.LineChecked = False
                report.DataChecked = False
                report.ColumnEnabled = False
                report.BarEnabled = True
                report.LineEnabled = True
                report.DataEnabled = True
                report.Width = 250
                report.Height = 200
                ' When the tab matches, the same report object goes into both lists. The update
                ' methods then find it in each list.
                If String.Equals(selectedTab.Tag.ToString(), Me.CounterState.HostVMName) Then
                    mGloblive.vmHome.TempVMList.Add(report)
                    mGloblive.vmHome.VMList.Add(report)
                Else
                    mGloblive.vmHome.VMList.Add(report)
                End If
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Each IsMatch method returns True only when HostName, Counter and InstanceName all equal the
    ''' filter's values; the four variants apply the same test.
    ''' </summary>
    Friend Class CounterFilter
        Public Counter As String
        Public HostName As String
        Public InstanceName As String

        Public Function IsMatch1(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch2(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch3(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch4(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

    End Class

    ''' <summary>
    ''' Same three-field predicate as CounterFilter, in five identical IsMatch variants.
    ''' </summary>
    Friend Class InstanceFilter
        Public Counter As String
        Public InstanceName As String
        Public HostName As String

        Public Function IsMatch1(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch2(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch3(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch4(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

        Public Function IsMatch5(ByVal state As PerfCounter) As Boolean
            Return state.HostName = Me.HostName And state.Counter = Me.Counter And state.InstanceName = Me.InstanceName
        End Function

    End Class

    ''' <summary>
    ''' Memory counterpart of StorageCounterState, with the same keys and the same Owner
    ''' back-reference.
    ''' </summary>
    Friend Class MemoryCounterState
        Public CounterName As String
        Public CounterValue As Double
        Public InstanceName As String
        Public TimeStamp As Date
        Public HostVMName As String
        Public Owner As MointorReport

        ''' <summary>
        ''' Like StorageChartState, but also holds a Sample that AddMemoryChartReport clears.
        ''' </summary>
        Friend Class MemoryChartState
            Public Sample As PerfCounter
            Public Chart As mGloblive.ChartCollection(Of PerfCounter)
            Public CounterState As MemoryCounterState

            ''' <summary>
            ''' Same flow as UpdateStorageChartData: it only updates existing reports, and updates
            ''' TempVMList only when this host/VM's tab is selected.
            ''' </summary>
            Public Sub UpdateMemoryChartData()
                Dim matches As Object
                Dim selectedTab As TabItem = Me.CounterState.Owner.tabLivePerformance.SelectedItem
                ' Counter is fixed to "Memory", so storage reports with matching names are never
                ' repointed here.
                matches = From state In mGloblive.vmHome.VMList Where (state.HostVMName = Me.CounterState.HostVMName And state.Counter = ("Memory") And state.CounterName = Me.CounterState.CounterName And state.InstanceName = Me.CounterState.InstanceName)
                For Each item As Object In matches
                    item.CounterData = Me.Chart.queue
                Next
                If String.Equals(selectedTab.Tag.ToString(), Me.CounterState.HostVMName) Then
                    Dim tempMatches As Object
                    tempMatches = From state In mGloblive.vmHome.TempVMList Where (state.HostVMName = Me.CounterState.HostVMName And state.Counter = ("Memory") And state.CounterName = Me.CounterState.CounterName And state.InstanceName = Me.CounterState.InstanceName)
                    For Each tempItem As Object In tempMatches
                        tempItem.CounterData = Me.Chart.queue
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Same defaults and list placement as AddStorageChartReport, but the CounterInstance
            ''' label is built differently.
            ''' </summary>
            Public Sub AddMemoryChartReport()
                Dim report As CounterReport
                Dim selectedTab As TabItem = Me.CounterState.Owner.tabLivePerformance.SelectedItem
                report = New CounterReport()
                report.HostVMName = Me.CounterState.HostVMName
                report.Counter = ("Memory")
                report.CounterData = Me.Chart.queue
                report.InstanceName = Me.CounterState.InstanceName
                ' The label always gets parentheses. "Available" with instance "vm1" gives
                ' "Available(vm1)", and an empty instance gives "Available()".
                report.CounterInstance = Me.CounterState.CounterName & "(" & Me.CounterState.InstanceName & ")"
                report.CounterName = Me.CounterState.CounterName
                report.TimeStamp = Me.CounterState.TimeStamp
                report.CounterValue = Me.CounterState.CounterValue
                report.BarVisibility = "Collapsed"
                report.ColumnVisibility = "Visible"
                report.LineVisibility = "Collapsed"
                report.DataVisibility = "Collapsed"
                report.ColumnChecked = True
                report.BarChecked = False
                report.LineChecked = False
                report.DataChecked = False
                report.Width = 250
                report.Height = 200
                report.ColumnEnabled = False
                report.BarEnabled = True
                report.LineEnabled = True
                report.DataEnabled = True
                If String.Equals(selectedTab.Tag.ToString(), Me.CounterState.HostVMName) Then
                    mGloblive.vmHome.TempVMList.Add(report)
                    mGloblive.vmHome.VMList.Add(report)
                Else
                    mGloblive.vmHome.VMList.Add(report)
                End If
                ' Clearing the local variables does not remove the report, because VMList (and
                ' possibly TempVMList) still holds it.
                report = Nothing
                ' Sample is Nothing after each add, so any later use of this state must set it
                ' again first.
                Me.Sample = Nothing
                selectedTab = Nothing
            End Sub

        End Class

    End Class

    Partial Friend Class ListBoxState
        ''' <summary>
        ''' Pairs a list box with the MointorReport control that owns it.
        ''' </summary>
        Public TargetListBox As System.Windows.Controls.ListBox
        Public Owner As MointorReport
    End Class

End Class
