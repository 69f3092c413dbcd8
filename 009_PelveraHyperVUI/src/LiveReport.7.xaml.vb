' Code-behind for a live performance view that groups collected counter rows by host or by virtual
' machine in two list controls, and looks up virtual machine states on a Hyper-V host over WMI.
' The fill methods bind TempItem or TempReportItem to a list control and add grouping to that
' list's default view. GetVMStatus gets stored credentials for the host, calls GetVMState and
' leaves the state text in strVMStaus. Expander_Loaded sets the margins of the group headers by
' their Tag.
Option Strict Off
Imports System
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Timers
Imports Pelvera.Hyper_V
Imports System.Linq
Imports System.Threading
Imports System.Management
Imports System.Windows.Threading
Imports Pelvera.Hyper_V.Monitoranalyzer
Imports System.Collections.Concurrent
Imports System.Windows.Data
Imports System.Windows.Controls
Imports Pelvera.Hyper_V.VSSWrapper
Imports System.Windows
Imports Hyper_V_Suite_Common

Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl
    Dim intTimerInerval As Double



    ''' <summary>
    ''' Binds TempItem only when it has rows, so an empty list leaves the previous source on screen;
    ''' rows group first by HostName, then by Counter inside each host.
    ''' </summary>
    Private Sub FillGridIntoHost()
        Try
            If TempItem.Count > 0 Then
                lstDisplay.ItemsSource = TempItem
                Dim view As CollectionView = DirectCast(CollectionViewSource.GetDefaultView(lstDisplay.ItemsSource), CollectionView)
                Dim groupDescription As New PropertyGroupDescription("HostName")
                Dim groupDescription1 As New PropertyGroupDescription("Counter")
                ' Clearing first stops a repeated call from stacking a second copy of the same two
                ' groupings on the shared default view.
                view.GroupDescriptions.Clear()
                view.GroupDescriptions.Add(groupDescription)
                view.GroupDescriptions.Add(groupDescription1)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "FillGridIntoHost")
        End Try
    End Sub
    ''' <summary>
    ''' Same as the host fill but over TempReportItem and lstReportView, grouping by VMName and then
    ''' Counter.
    ''' </summary>
    Private Sub FillGridIntoVM()
        Try
            If TempReportItem.Count > 0 Then
                lstReportView.ItemsSource = TempReportItem
                Dim view As CollectionView = DirectCast(CollectionViewSource.GetDefaultView(lstReportView.ItemsSource), CollectionView)
                Dim groupDescription As New PropertyGroupDescription("VMName")
                Dim groupDescription1 As New PropertyGroupDescription("Counter")
                view.GroupDescriptions.Clear()
                view.GroupDescriptions.Add(groupDescription)
                view.GroupDescriptions.Add(groupDescription1)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "FillGridIntoVM")

        End Try

    End Sub


    ''' <summary>
    ''' Backing list of rows for the host view; it starts as an empty list, so FillGridIntoHost
    ''' binds nothing until rows are added.
    ''' </summary>
    Public Property TempItem As New List(Of GenReport)


    Private Sub GetVMStatus(ByVal strHost As String, ByVal strUser As String, ByVal VMName As String)
        Dim strPassword As String = ""
        Dim strDomain As String = ""
        Try
            ' The XML back end reads credentials from the schedule list file, any other back end
            ' from the MonitorSchedule database; the user and password are filled in through the
            ' call.
            mGloblive.GetCredentialsForHost(IIf(ADConnectionManager.BackEndDatabase = BackEnd.XML, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, strHost, strUser, strPassword)
            ' The empty version argument does not matter, because GetVMState replaces it with the
            ' version read from the host.
            Dim DVMStatus = GetVMState(strHost, strUser, strPassword, "", VMName, Nothing)
            If DVMStatus.Count > 0 Then
                ' Each pass overwrites strVMStaus, so the state of the last entry wins; with no
                ' matching machine the previous value stays.
                For Each Itm In DVMStatus

                    strVMStaus = Itm.Value

                Next
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "GetVMStatus")
        End Try
    End Sub

    ''' <summary>
    ''' Last VM state text written by GetVMStatus, such as "Running" or "Saved".
    ''' </summary>
    Dim strVMStaus As String
    ''' <summary>
    ''' Returns a map from each virtual machine's ElementName to readable state text; it is empty
    ''' when the connection fails or an error comes before any entry is added.
    ''' </summary>
    Public Function GetVMState(ByVal strComp As String, ByVal strUser As String, ByVal strPwd As String, ByVal strVersion As String, Optional ByVal VMName As String = "", Optional ByVal lstScheduleVMCollection As List(Of String) = Nothing) As Dictionary(Of String, String)
        Dim scope As System.Management.ManagementScope = Nothing
        Dim path As ManagementPath = Nothing
        Dim connect As Boolean
        Dim VMStatus As String
        Dim dicVMState As New Dictionary(Of String, String)
        Try
            Try
                ' Version strings starting with 6.0 or 6.1 take EstablishVirtualConnection, and
                ' any other version takes the V2 connection; both fill scope.
                strVersion = Hyper_V_Suite_Common.mGlob.GetWindowsVersion(strComp, strUser, strPwd)
                If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                    connect = mGloblive.EstablishVirtualConnection(strComp, strUser, strPwd, scope)
                Else
                    connect = mGloblive.EstablishVirtualV2Connection(strComp, strUser, strPwd, scope)
                End If
                dicVMState = New Dictionary(Of String, String)
                If connect = True Then
                    Dim query As ObjectQuery
                    If Not String.IsNullOrEmpty(VMName) Then
                        ' Backslashes are doubled and single quotes escaped so the name stays one
                        ' WQL string literal, e.g. O'Brien becomes O\'Brien.
                        query = New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & VMName.Replace("\", "\\").Replace("'", "\'") & "'")
                    Else
                        query = New ObjectQuery("SELECT * FROM Msvm_ComputerSystem")
                    End If

                    Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher(scope, query)
                    Dim queryCollection As ManagementObjectCollection = searcher.Get()
                    For Each m As ManagementObject In queryCollection
                        ' EnabledState codes map to text, e.g. "32769" gives "Saved"; any code not
                        ' listed gives an empty string.
                        Select Case m("EnabledState").ToString()
                            Case "2"
                                VMStatus = "Running"
                            Case "3"
                                VMStatus = "Turned off"
                            Case "4"
                                VMStatus = "Shutting Down"
                            Case "32768"
                                VMStatus = "Paused"
                            Case "32769"
                                VMStatus = "Saved"
                            Case "32770"
                                VMStatus = "Starting"
                            Case "32773"
                                VMStatus = "Saving"
                            Case "32774"
                                VMStatus = "Stopping"
                            Case "32776"
                                VMStatus = "Pausing"
                            Case "32777"
                                VMStatus = "Resuming"
                            Case Else
                                VMStatus = ""
                        End Select
                        ' A list of Nothing or an empty list keeps every machine; a non-empty list
                        ' keeps only names it holds, compared with the list's default
                        ' case-sensitive match.
                        If Not IsNothing(lstScheduleVMCollection) Then
                            If lstScheduleVMCollection.Count <> 0 Then
                                If lstScheduleVMCollection.Contains(m("ElementName").ToString()) Then
                                    ' Add throws on a repeated ElementName; the inner Catch logs
                                    ' it and the entries added so far are returned.
                                    dicVMState.Add(m("ElementName").ToString(), VMStatus)
                                End If
                            Else
                                dicVMState.Add(m("ElementName").ToString(), VMStatus)
                            End If
                        Else
                            dicVMState.Add(m("ElementName").ToString(), VMStatus)
                        End If

                    Next

                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, strComp + Space(3) + ex.Message, "Live Performance Data-Window", "GetVMState")
            End Try
        Finally

        End Try

        Return dicVMState

    End Function

    ''' <summary>
    ''' Category headers get a 10-unit left and bottom margin, VMName headers none, and other tags
    ''' keep their margin; every expander raising this needs a Tag set, since ToString is called on
    ''' it.
    ''' </summary>
    Private Sub Expander_Loaded(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim mdlyExpander As Expander = DirectCast(e.OriginalSource, Expander)
        If mdlyExpander.Tag.ToString = "VMName" Then
            mdlyExpander.Margin = New Thickness(0, 0, 0, 0)
        ElseIf mdlyExpander.Tag.ToString = "Storage" Or mdlyExpander.Tag.ToString = "Network" Or mdlyExpander.Tag.ToString = "Memory" Or mdlyExpander.Tag.ToString = "Processor" Or mdlyExpander.Tag.ToString = "VM Summary" Then
            mdlyExpander.Margin = New Thickness(10, 0, 0, 10)
        End If

    End Sub


End Class
''' <summary>
''' One counter sample row; HostName, VMName and Counter are the property names the two list views
''' group by.
''' </summary>
Public Class GenReport
    Public Property InstanceName As String
    Public Property CounterName As String
    Public Property Visibility As String
    Public Property Counter As String
    Public Property TimeStamp As Date
    Public Property CounterValue As Double
    Public Property VMName As String
    Public Property HostName As String

End Class
