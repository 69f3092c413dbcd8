#Region " Imports "
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

#End Region

''' <summary>
''' User Control To Display Close Button In Live Monitor Graph
''' </summary>
Partial Public Class close
    Inherits UserControl
    ''' <summary>
    ''' Initialize Close Button
    ''' </summary>
    Sub New()
        InitializeComponent()
        'Set Width
        CLOSE_IMAGE.Width = 7
        'Fill With Red Color
        CLOSE_IMAGE.Fill = Brushes.Red
        'Set Width
        btnClose.Width = 14
        'Set Height
        btnClose.Height = 14
    End Sub
    ''' <summary>
    ''' Close Button Clicked
    ''' </summary>
    Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Variable Declaration
        Dim ReportCounterSelected As CounterReport
        ' The counter comes from the clicked button's DataContext, the row it is bound to. A
        ' value of another type throws, and only the log records it. The chart panel is
        ' disabled only when no error occurs, even if nothing was removed.
        Try
            'Get Selected Counter
            ReportCounterSelected = sender.DataContext
            'Check For Selected Counter
            If Not IsNothing(ReportCounterSelected) Then
                'Check Selected Tab
                If mGloblive.SelectedTabItem.Header.ToString().Contains("Host") Then
                    'Remove From Host Template List
                    mGloblive.home.TempList.Remove(ReportCounterSelected)
                ElseIf mGloblive.SelectedTabItem.Header.ToString().Contains("VM") Then
                    'Remove From Virtual Machine And Virtual Machine Template List
                    mGloblive.vmHome.TempVMList.Remove(ReportCounterSelected)
                    ' The VM tab holds the counter in two lists, so it is removed from both. A
                    ' header containing "Host" takes the first branch even if it also contains
                    ' "VM".
                    mGloblive.vmHome.VMList.Remove(ReportCounterSelected)
                End If
            End If
            'Reset Chart Panel
            mGloblive.pnlChart.IsEnabled = False
        Catch ex As Exception
            'Write To Log File
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Close", "btnClose_Click")
        End Try
    End Sub
End Class
