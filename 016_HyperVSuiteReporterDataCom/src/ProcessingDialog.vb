Imports Pelvera.Windows.Application.UI

''' <summary>
''' The collectors' progress dialog (they name it ProgressDlg, clsProgressDlg, ProcessCntrlDlg,
''' ProcessingDlg, ...). ShowDialog shows the window set in ProgressDialog and runs the collector's
''' PrepareReport behind it; it returns when PrepareReport has returned. Cancel raises
''' onReportCollectionCanceled, after which the collectors stop between hosts or VMs.
''' </summary>
Public Class ProcessingDialog
    Private Const CALLBACK_PROCEDURE_NAME As String = "PrepareReport"

    Public Event onReportCollectionCanceled()

    Private WithEvents objProgressDlg As frmProgressDialog
    Private objDataCollectorObject As Object
    Private blnCancelButtonEnabled As Boolean = True
    Private blnSchedule As Boolean

    Public Property ProgressDialog() As Object
        Get
            ProgressDialog = objProgressDlg
        End Get
        Set(ByVal Value As Object)
            objProgressDlg = Value
        End Set
    End Property

    Public Property DataCollectorObject() As Object
        Get
            DataCollectorObject = objDataCollectorObject
        End Get
        Set(ByVal Value As Object)
            objDataCollectorObject = Value
        End Set
    End Property

    Public Property IsScheduleMode() As Boolean
        Get
            IsScheduleMode = blnSchedule
        End Get
        Set(ByVal Value As Boolean)
            blnSchedule = Value
        End Set
    End Property

    Public Property CancelButtonEnabled() As Boolean
        Get
            CancelButtonEnabled = blnCancelButtonEnabled
        End Get
        Set(ByVal Value As Boolean)
            blnCancelButtonEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Modal: runs PrepareReport of DataCollectorObject on a worker thread while the window shows.
    ''' </summary>
    Public Sub ShowDialog()
        If objProgressDlg Is Nothing Then Exit Sub
        objProgressDlg.CanCancel = blnCancelButtonEnabled
        objProgressDlg.MarqueeStyle = True
        objProgressDlg.StartProcess(Nothing, CALLBACK_PROCEDURE_NAME, objDataCollectorObject)
    End Sub

    ''' <summary>
    ''' The window closes by itself when PrepareReport returns.
    ''' </summary>
    Public Sub CloseDialog()
    End Sub

    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If objProgressDlg Is Nothing Then Exit Sub
        objProgressDlg.CanCancel = blnShow
    End Sub

    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        blnCancelButtonEnabled = blnEnable
        ShowCancelButton(blnEnable)
    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        If objProgressDlg Is Nothing Then Exit Sub
        objProgressDlg.OnProcessStatusUpdate(strDescription)
    End Sub

    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)
        SetProgress(0, lngValue)
    End Sub

    ''' <summary>
    ''' Shows the share done as the window title ("40% Completed").
    ''' </summary>
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)
        If objProgressDlg Is Nothing Or lngTotal <= 0 Or lngCompleted < 0 Then Exit Sub
        Dim strTitle As String = Space(1) & CInt(lngCompleted * 100 / lngTotal) & "% Completed"
        Dim frmUI As Form = objProgressDlg.UpdaterUI
        If frmUI.InvokeRequired Then
            frmUI.Invoke(Sub() frmUI.Text = strTitle)
        Else
            frmUI.Text = strTitle
        End If
    End Sub

    Private Sub objProgressDlg_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objProgressDlg.ProcessStart
        CallByName(e.Argument, e.ProcessName, CallType.Method)
    End Sub

    Private Sub objProgressDlg_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles objProgressDlg.ProcessCancel
        RaiseEvent onReportCollectionCanceled()
    End Sub
End Class

''' <summary>
''' The window of ProcessingDialog: 018's status window, the work on a thread of its own.
''' </summary>
Public Class frmProgressDialog
    Inherits ProcessStatusUpdater

    Public Sub New()
        MyBase.New(False)
    End Sub
End Class
