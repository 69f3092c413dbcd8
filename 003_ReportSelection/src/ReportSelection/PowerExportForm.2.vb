' Constructs the export form: its five validation mail values are set to empty strings before the
' designer builds the controls, and disposal releases the component container before handing off
' to the base form.
Option Strict On
Option Explicit On

Imports Pelvera.Windows.Application.UI

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private _componentContainer As System.ComponentModel.IContainer

    Private _reportSettings As New ReportExportSettings
    Private _exportOptions As New ReportExportSettings
    Private _additionalMailSettings As New ARKWE.frmAdditionalMailSettings
    Private _backupSettings As New ARKWE.frmAdditionalMailSettings

    Private _accountsLoaded As Boolean = False

    Private _reportNameMap As New Dictionary(Of String, String)
    Private _serverNameMap As New Dictionary(Of String, String)
    Private _statusByCode As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    ''' <summary>
    ''' WithEvents lets methods declared with a Handles clause on this field receive the updater's
    ''' events.
    ''' </summary>
    Private WithEvents objStatusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(True)
    Private _attemptCount As Int32 = 0
    Private _hasCustomSettings As Boolean = False


    Sub New()
        ' These five values are set before InitializeComponent runs, so they already hold empty
        ' strings while the designer code executes.
        ValidationMailSubject = String.Empty
        ValidationFromAddress = String.Empty
        ValidationToAddress = String.Empty
        ValidationMailBody = String.Empty
        ValidationMailServer = String.Empty
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container is released only on an explicit Dispose call, when disposing is True,
            ' and is skipped when it is Nothing.
            If disposing AndAlso _componentContainer IsNot Nothing Then
                _componentContainer.Dispose()
            End If
        Finally
            ' Placed in Finally so the base form is still disposed even if releasing the container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
End Namespace
